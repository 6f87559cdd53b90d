' Provides operator tests for a device's crystal frequency: measuring the frequency offset,
' setting load capacitance and frequency trim, and writing a crystal offset persistent-store key.
' Each class works out in its constructor whether the connected device supports it and stores that
' in mSupported, which GetExecuteValidity returns, so constructing these tests already queries the
' engine or device. In PerformTest each engine call runs only while the previous one returned 1.
' The last result code is returned, and 1 means success.
Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Estimate the frequency offset of the device
''' </summary>
Public Class GetFreqOffsetTest
    Inherits Test

    ''' <summary>
    ''' Set once in the constructor and never changed afterwards, so support is judged against the
    ''' device connected at construction time.
    ''' </summary>
    Private ReadOnly mSupported As Boolean

    Public Sub New()
        MyBase.New("Get Freq. Offset")

        'Frequency of the dut
        Parameters.Add(New TestParameter("Nominal Freq. (MHz)", 2441, TestParameter.eDataType.Decimal))

        'Check for RSSI support
        Dim lRssDbm As Double

        ' AndAlso means the RSSI probe at 2441 MHz is only sent to BERMUDA-family chips. The probe
        ' has to succeed for the test to be offered, and the RSSI value it reads is discarded.
        mSupported = TestEngine.ChipFamily = TestEngine.eChipFamily.CHIP_FAMILY_BERMUDA AndAlso TestEngine.refEpGetRssiDbm(TestEngine.TestEngineHandle, 2441, 50.0, lRssDbm) = 1

    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lResult As Integer
        Dim lFreqOffsetPpm As Double
        Dim lFrequency As UInt16

        ' For the estimation of the frequency offset we use RXDATA1 (FM0 encoded)
        lFrequency = CUShort(Parameters(0).Value)
        ' RXDATA1 must be started successfully on the chosen channel before get_freq_offset is
        ' called; a failure skips the measurement and returns that code.
        lResult = TestEngine.radiotestRxdata1(TestEngine.TestEngineHandle, lFrequency, 0, 0)

        If lResult <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, "RXDATA1 failed")
        Else
            mReporter.Report(IReporter.ReportWindows.LOG, "RXDATA1 successful")

            ' Fills lFreqOffsetPpm in ppm. The offset is only converted and logged when this call
            ' returns 1.
            lResult = TestEngine.get_freq_offset(TestEngine.TestEngineHandle, lFreqOffsetPpm, 100)

            If lResult = 1 Then
                ' The channel in MHz times 1000 gives kHz. For example, 2441 MHz with a 10 ppm
                ' offset gives 2441000 * 10 / 1000000 = 24.41 kHz.
                Dim lFreqOffsetKhz As Double = PpmToKhzOffset(CUInt(lFrequency * 1000), lFreqOffsetPpm)

                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Approx. frequency offset (kHz): {0:f3}", lFreqOffsetKhz))
            End If
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Scales a frequency in kHz by a ppm value, so the result is also in kHz.
    ''' </summary>
    Private Function PpmToKhzOffset(aFreqKhz As UInt32, aPpm As Double) As Double
        Return aFreqKhz * aPpm / 1000000
    End Function
End Class

''' <summary>
''' Set xtal load cap and freq. trim
''' </summary>
Public Class SetHcFreqTrimsTest
    Inherits Test

    Private ReadOnly mSupported As Boolean

    ''' <summary>
    ''' &amp;HFFF0S is the Int16 literal -16, so the accepted trim range is -16 to 15.
    ''' </summary>
    Private Const MIN_TRIM_VALUE As Int16 = &HFFF0S
    Private Const MAX_TRIM_VALUE As Int16 = &HF
    Private Const MAX_LOAD_CAP_VALUE As UInt16 = &H1F

    Public Sub New()
        MyBase.New("Set Freq. Trims")

        'Load Cap
        Parameters.Add(New TestParameter(String.Format("Load Cap. (0...{0})", MAX_LOAD_CAP_VALUE), &H10, TestParameter.eDataType.Decimal))

        'Freq. trim
        Parameters.Add(New TestParameter(String.Format("Freq. Trim ({0}...{1})", MIN_TRIM_VALUE, MAX_TRIM_VALUE), 0, TestParameter.eDataType.DT_Short))

        mSupported = TestEngine.ChipFamily = TestEngine.eChipFamily.CHIP_FAMILY_ATLAS
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lResult As Integer = 1
        Dim lLoadCap As UInt16 = CUShort(Parameters(0).Value)
        Dim lFreqTrim As Int16 = CShort(Parameters(1).Value)

        ' The load capacitance is unsigned, so only the upper limit of 31 needs checking.
        If lLoadCap > MAX_LOAD_CAP_VALUE Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Load Capacitance must be between 0 and {0}", MAX_LOAD_CAP_VALUE))
            lResult = 0
        End If

        ' The trim is only validated if the load capacitance passed, so at most one range error is
        ' logged per run.
        If lResult = 1 Then
            If lFreqTrim < MIN_TRIM_VALUE OrElse lFreqTrim > MAX_TRIM_VALUE Then
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Freq. Trim must be between {0} and {1}", MIN_TRIM_VALUE, MAX_TRIM_VALUE))
                lResult = 0
            End If
        End If

        If lResult = 1 Then
            ' Load capacitance is applied before the trim. If the trim call fails afterwards, the
            ' new load capacitance stays set on the device.
            lResult = TestEngine.teMcSetXtalLoadCapacitance(TestEngine.TestEngineHandle, lLoadCap)

            If lResult <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "ERROR: Failed to set Load Capacitance")
            End If
        End If

        If lResult = 1 Then
            ' Reinterprets the signed trim as its 16-bit two's-complement pattern for the unsigned
            ' engine argument. For example, -16 becomes 0xFFF0 (65520) and 5 stays 5.
            Dim lTrim As UInt16 = BitConverter.ToUInt16(BitConverter.GetBytes(lFreqTrim), 0)
            Dim lRetValue As Int16

            lResult = TestEngine.teMcSetXtalFreqTrim(TestEngine.TestEngineHandle, lTrim, lRetValue)

            If lResult <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "ERROR: Failed to set Freq. Trim")
            End If
        End If

        Return lResult
    End Function
End Class

''' <summary>
''' Sends a raw 16-bit trim to the same engine call as SetHcFreqTrimsTest, with no range check, and
''' logs the value the engine returns.
''' </summary>
Public Class SetHcFreqTrimTestReg
    Inherits Test

    Private ReadOnly mSupported As Boolean
    Public Sub New()
        MyBase.New("Set Freq. trim")
        ' The default of 50 is decimal, so the hex field shows it as 0x32.
        Parameters.Add(New TestParameter("Freq. Trim (hex)", 50, TestParameter.eDataType.DT_hex16))
        mSupported = TestEngine.ChipFamily = TestEngine.eChipFamily.CHIP_FAMILY_ATLAS
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lFreqTrim As UInt16
        Dim lRetFreqTrim As Int16
        Dim lResult As Integer

        lFreqTrim = CUShort(Parameters(0).Value)

        'Call setFreqTrim() function 
        lResult = TestEngine.teMcSetXtalFreqTrim(TestEngine.TestEngineHandle, lFreqTrim, lRetFreqTrim)

        If lResult = 1 Then
            ' Each value is logged in hex (padded to at least two digits) and in decimal. This is
            ' only logged when the engine call succeeds.
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    XtalFreqTrim MIB value for trim value 0x{0:X2} ({1}) = 0x{2:X2} ({3})", lFreqTrim, lFreqTrim, lRetFreqTrim, lRetFreqTrim))  'Write to the log file             
        End If

        Return lResult
    End Function
End Class

''' <summary>
''' Set and write to the xtal offset PSKEY.
''' </summary>
Public Class SetXtalOffsetTest
    Inherits Test

    Private ReadOnly mSupported As Boolean

    Private Const PS_STORES_R As UInt16 = 4
    Private Const PSKEY_ANA_FTRIM_OFFSET As UInt32 = 9619

    Public Sub New()
        MyBase.New("Set Xtal Offset")

        'Nominal frequency of the dut in MHz
        Parameters.Add(New TestParameter("Nominal Freq. (MHz)", 2441.0, TestParameter.eDataType.DT_Double))

        'Actual frequency of the dut in MHz
        Parameters.Add(New TestParameter("Actual Freq. (MHz)", 2441.0, TestParameter.eDataType.DT_Double))


        'Check whether the device has the PSKEY_ANA_FTRIM_OFFSET key
        Dim lResult As Integer
        Dim lData(1) As UInt16
        Dim lNumFound As UInt16

        ' Reads one word of the key from the store given by PS_STORES_R. Only the success of the
        ' read decides support, and the data read is ignored.
        lResult = TestEngine.psRead(TestEngine.TestEngineHandle, PSKEY_ANA_FTRIM_OFFSET, PS_STORES_R, 1, lData, lNumFound)

        mSupported = lResult = 1
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Protected Overrides Function GetReport() As String
        ' Returns no report text for this test.
        Return (String.Empty)
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim lOffset As Int16 = 0
        Dim lResult As Integer = 0
        Dim lEnableTest As Boolean = True

        mReporter.Report(IReporter.ReportWindows.LOG, "Setting the XTAL offset...")

        'Check whether the offset PSKEY can be read
        lResult = TestEngine.psReadXtalOffset(TestEngine.TestEngineHandle, lOffset)

        ' Logged before the result is checked, so after a failed read this shows whatever value
        ' lOffset holds, which starts as 0.
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Current offset (read from PSKEY): {0}", lOffset))

        'PSKEY read failed?
        If lResult <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, "Unable to read the current offset PSKEY value")
        'PSKEY previously modified?
        ElseIf lOffset <> 0 Then
            ' Refuses to overwrite an offset that is already set. The modal message box blocks
            ' until the operator dismisses it.
            MsgBox("The current offset is non-zero. Reset it to zero with PSTool / PSCli before trying again.", MsgBoxStyle.Exclamation, "Current offset non-zero")
            ' The abort is returned as a failure. No final success or failure line is logged.
            lResult = 0
            ' Clearing lEnableTest suppresses the final success/failure summary for this abort
            ' path only.
            lEnableTest = False
            mReporter.Report(IReporter.ReportWindows.LOG, "Operation aborted")
        Else
            Dim lNominalFreq, lActualFreq As Double

            lNominalFreq = Parameters(0).ValueDouble
            lActualFreq = Parameters(1).ValueDouble

            ' Computes the signed offset from the nominal and actual frequencies into lOffset. As
            ' the log message below says, a result other than 1 covers zero inputs or an invalid
            ' calculation.
            lResult = TestEngine.radiotestCalcXtalOffset(lNominalFreq, lActualFreq, lOffset)

            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Nominal frequency (MHz): {0}", lNominalFreq))
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Actual frequency (MHz): {0}", lActualFreq))

            If lResult <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "Either the input frequencies were zero or the resulting offset calculation was invalid")
            Else
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("    Calculated offset: {0}", lOffset))

                'Attempt to write the offset PSKEY
                lResult = TestEngine.psWriteXtalOffset(TestEngine.TestEngineHandle, lOffset)

                ' PSKEY write failed?
                If lResult <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, "Unable to write the offset value PSKEY")
                Else
                    Dim lTimeout As Integer = 2000

                    mReporter.Report(IReporter.ReportWindows.LOG, "Performing a warm reset...")
                    ' The warm reset only runs after the key write succeeds. 2000 is passed as the
                    ' timeout argument.
                    lResult = TestEngine.bccmdSetWarmReset(TestEngine.TestEngineHandle, lTimeout)

                    If lResult <> 1 Then
                        mReporter.Report(IReporter.ReportWindows.LOG, "Warm reset failed")
                    End If
                End If
            End If
        End If

        ' Every path except the non-zero-offset abort ends with one summary line based on the
        ' final result code.
        If lEnableTest Then
            If lResult = 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, "The operation was successful")
            Else
                mReporter.Report(IReporter.ReportWindows.LOG, "The operation failed")
            End If
        End If

        Return lResult
    End Function
End Class
