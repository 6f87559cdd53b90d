Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' GET power table NVM data (number of active power levels from NVM tag id 0x0604, table entries from NVM tag id 0x0603)
''' </summary>
Public Class RadPowerTableGetTest
    Inherits QHciRadioNvmTest

    Public Sub New()
        MyBase.New("POWER TABLE GET")

        'No parameters
    End Sub

    ''' <summary>
    ''' Reads the active level count from tag 1540 (0x0604) and then the table from tag 1539
    ''' (0x0603). It returns 1 only when both reads and length checks pass; otherwise it returns
    ''' 0 or the failing call's code.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        ' Call the get power table method
        Dim lOutput(255) As Byte
        Dim lLength As Byte
        Dim lNumLevels As Byte
        Dim lNumBytes As Byte = 1
        Dim lResult As Integer

        ' Read the number of power levels
        lResult = teNvmTagRead(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY, lNumBytes, lOutput, lLength)

        ' 1 is the success code from the test engine; any other value skips the table read
        ' below.
        If lResult = 1 Then
            'Check to see whether length of returned parameter is correct
            If lLength <> lNumBytes Then
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM read data length error for tag ID {0}. Expected {1}, got {2}", NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY, lNumBytes, lLength))
                lResult = 0
            Else
                ' The tag holds a single byte, which is the number of active levels.
                lNumLevels = lOutput(0)

                ' 12 levels is the most a 240-byte table can hold at 20 bytes per entry.
                If lNumLevels > MAX_POWER_TABLE_ENTRIES Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Number of active power levels ({0}) exceeds max ({1})", lNumLevels, MAX_POWER_TABLE_ENTRIES))
                    lResult = 0
                Else
                    ' Stays empty for zero levels, so the count line then has no entry range.
                    Dim lEntriesText As String = String.Empty

                    ' Just to improve the presentation below
                    If lNumLevels = 1 Then
                        lEntriesText = " (table entry 0)"
                    ElseIf lNumLevels > 1 Then
                        lEntriesText = String.Format(" (table entries 0 - {0})", lNumLevels - 1)
                    End If

                    mReporter.Report(IReporter.ReportWindows.LOG, "----------------------------------------------------------------------")
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Number of active power levels = {0}{1}", lNumLevels, lEntriesText))
                    mReporter.Report(IReporter.ReportWindows.LOG, "----------------------------------------------------------------------")
                End If
            End If
        End If

        ' The entries printed below come from the returned table length, not from lNumLevels.
        If lResult = 1 Then
            ' Read the power table entries
            lNumBytes = &HF0 ' 240 power table bytes

            ' lOutput is reused here; the count byte read above is overwritten.
            lResult = teNvmTagRead(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, lNumBytes, lOutput, lLength)

            If lResult = 1 Then
                'Check to see whether length of returned parameter is correct
                If lLength = 0 Or lLength Mod POWER_TABLE_ENTRY_BYTES <> 0 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM read data length error for tag ID {0}. Expected non-zero multiple of {1}, got {2}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, POWER_TABLE_ENTRY_BYTES, lLength))
                    lResult = 0
                Else
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Adjustable power settings:    Atten  Mag    Exp"))
                    mReporter.Report(IReporter.ReportWindows.LOG, "----------------------------------------------------------------------")


                    ' The length is a Byte and a multiple of 20, so the division is exact and
                    ' the top value is at most 11, e.g. 240 bytes gives entries 0 To 11.
                    For lMode As Byte = 0 To CByte(lLength / POWER_TABLE_ENTRY_BYTES - 1)
                        Dim lEntry As Integer = lMode * POWER_TABLE_ENTRY_BYTES ' 20 bytes per power table entry set

                        For lDataIndex As Integer = 0 To 3
                            ' Each entry has four 5-byte subsets, and only the first three
                            ' bytes of each are shown, e.g. entry 2, subset 3 starts at 40 +
                            ' 15 = 55.
                            Dim lByteIndex As Integer = lEntry + lDataIndex * NUM_SUBSET_ELEMENTS ' 5 bytes per data subset

                            Dim lText As String = String.Format("{0,6}: 0x{1:X2}   0x{2:X2}   0x{3:X2}", CType(lDataIndex, PowerTableEntrySubset), lOutput(lByteIndex), lOutput(lByteIndex + 1), lOutput(lByteIndex + 2))

                            If lDataIndex = 0 Then
                                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("Power table entry {0}:  {1}", lMode, lText))
                            Else
                                ' Pads continuation lines to width 48 so their columns line up
                                ' under the first line of the entry.
                                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("{0,48}", lText))
                            End If
                        Next

                        mReporter.Report(IReporter.ReportWindows.LOG, "----------------------------------------------------------------------")
                    Next
                End If
            End If
        End If

        Return lResult

    End Function
End Class

''' <summary>
''' Write to power table NVM data using NVM tag id 0x0603
''' Setting the Radio Tx NVM calibration Power Table in the device
''' This test sends the changed table straight away to the NVM.
''' </summary>
Public Class RadPowerTableSetTest
    Inherits QHciRadioNvmTest

    'Radio calibration power table PSKEY specific info
    Private Const MAX_PA_ATTEN As Byte = &HE
    Private Const DEFAULT_PA_ATTEN As Byte = 4       'PA attenuation value
    Private Const MAX_MAG As Byte = &HFF
    Private Const DEFAULT_MAG As Byte = 175          'In the linear domain
    Private Const MAX_EXP As Byte = 7
    Private Const DEFAULT_EXP As Byte = 3            'Also in the linear domain

    Private Const NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS As UShort = 1586    ' AKA PSKEY_RADIOTTEMP_COMP_POWERTABLE_N_ROWS

    ''' <summary>
    ''' Set once tag 1586 has been written with 0, so later runs skip that write until Reset
    ''' clears it.
    ''' </summary>
    Private mTempCompDisabled As Boolean = False

    ''' <summary>
    ''' PerformTest reads these parameters by position 0-4, so their order must not change.
    ''' </summary>
    Public Sub New()
        MyBase.New("POWER TABLE SET")

        'Table entry index
        Parameters.Add(New TestParameter(String.Format("Table entry (0-{0})", 11), 6, TestParameter.eDataType.DT_Int))

        'Subset: Attenuation, Magnitude or Exponent
        Parameters.Add(New TestParameter("Subset", 0, TestParameter.eDataType.DT_Int, GetType(PowerTableEntrySubset)))

        'Atten.
        Parameters.Add(New TestParameter(String.Format("Atten. (hex, 0-{0:X2})", MAX_PA_ATTEN), DEFAULT_PA_ATTEN, TestParameter.eDataType.DT_hex8))

        'Mag.
        Parameters.Add(New TestParameter(String.Format("Mag. (hex, 0-{0:X2})", MAX_MAG), DEFAULT_MAG, TestParameter.eDataType.DT_hex8))

        'Exp.
        Parameters.Add(New TestParameter(String.Format("Exp. (hex, 0-{0:X2})", MAX_EXP), DEFAULT_EXP, TestParameter.eDataType.DT_hex8))
    End Sub

    Public Overrides Sub Reset()
        MyBase.Reset()

        mTempCompDisabled = False
    End Sub

    ''' <summary>
    ''' Validates every input and reports each bad one before failing. It then does a
    ''' read-modify-write of the whole table and resets or restarts the radio.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim lResult As Integer = 1

        ' Check the validity of the input params
        Dim lEntryIndex As Byte = CByte(Parameters(0).Value)
        Dim lSubsetIndex As Byte = CByte(Parameters(1).Value)
        Dim lAttenValue As Byte = CByte(Parameters(2).Value)
        Dim lMagValue As Byte = CByte(Parameters(3).Value)
        Dim lExpValue As Byte = CByte(Parameters(4).Value)

        ' 11 is the fixed upper bound; the bound for the table actually stored is checked
        ' after the read.
        If lEntryIndex > 11 Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Table entry must be <= {0}", 11))
            lResult = 0
        End If

        If lAttenValue > MAX_PA_ATTEN Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Atten value must be <= 0x{0:X2}", MAX_PA_ATTEN))
            lResult = 0
        End If

        If lMagValue > MAX_MAG Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Mag value must be <= 0x{0:X2}", MAX_MAG))
            lResult = 0
        End If

        If lExpValue > MAX_EXP Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Exp value must be <= 0x{0:X2}", MAX_EXP))
            lResult = 0
        End If

        If lResult = 1 Then
            Dim lData(255) As Byte
            Dim lNumBytes As Byte = &HF0 ' value is 240 bytes
            Dim lLength As Byte

            ' Read the power table NVM value
            lResult = teNvmTagRead(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, lNumBytes, lData, lLength)

            If lResult <> 1 Then
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM read failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
                'Check to see whether length of returned parameter is correct
            ElseIf lLength = 0 Or lLength Mod POWER_TABLE_ENTRY_BYTES <> 0 Then
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM read data length error for tag ID {0}. Expected non-zero multiple of {1}, got {2}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, POWER_TABLE_ENTRY_BYTES, lLength))
                lResult = 0
            Else
                ' e.g. a 160-byte table gives 8 levels, valid entries 0-7.
                Dim lNumLevels As Byte = CByte(lLength / POWER_TABLE_ENTRY_BYTES)

                ' Byte minus an Integer literal is an Integer, and lNumLevels is at least 1
                ' here, so this cannot underflow.
                If lEntryIndex > lNumLevels - 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Table entry must be <= {0}", lNumLevels - 1))
                    lResult = 0
                Else
                    ' Update the relevant value in the data array
                    Dim lDataIndex As Integer = POWER_TABLE_ENTRY_BYTES * lEntryIndex + NUM_SUBSET_ELEMENTS * lSubsetIndex ' 20 bytes per set of params x lEntryIndex sets + 5 bytes per data subset x lSubsetIndex subset

                    ' e.g. entry 6, subset 2 gives 120 + 10 = 130; bytes 130-133 change and
                    ' the fifth byte of the subset keeps its read value.
                    lData(lDataIndex) = lAttenValue
                    lData(lDataIndex + 1) = lMagValue
                    lData(lDataIndex + 2) = lExpValue
                    lData(lDataIndex + 3) = 0 ' override value

                    ' Write the modified NVM value back
                    lNumBytes = lLength
                    ' Writes back the same length that was read, so the table size is kept and
                    ' other entries keep their values.
                    lResult = teNvmTagWrite(TestEngine.TestEngineHandle, NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE, lNumBytes, lData)

                    If lResult <> 1 Then
                        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE))
                    End If
                End If
            End If

            ' Runs only after a successful table write, and only once per Reset.
            If lResult = 1 AndAlso Not mTempCompDisabled Then
                lNumBytes = 1
                ' lData is reused as a one-byte payload of 0 for tag 1586.
                lData(0) = 0

                lResult = teNvmTagWrite(TestEngine.TestEngineHandle, NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS, lNumBytes, lData)

                If lResult <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: NVM write failed for tag ID {0}", NVM_TAG_ID_RADIO_TEMP_COMP_POWER_TABLE_N_ROWS))
                Else
                    ' Set only on success, so a failed write is tried again on the next run.
                    mTempCompDisabled = True
                End If
            End If
        End If

        If lResult = 1 Then
            ' If a continuous unmodulated TX test is running, restart it
            If mRunningTxTest Is Nothing Then
                lResult = hciReset(TestEngine.TestEngineHandle)

                If lResult <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, "ERROR: HCI reset failed")
                End If
            Else
                ' Rerunning the recorded TX test takes the place of the HCI reset.
                lResult = mRunningTxTest.PerformTest()

                If lResult = 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("{0} restarted", mRunningTxTest.Name))
                Else
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to restart {0}", mRunningTxTest.Name))
                    ' Cleared so that later runs fall back to an HCI reset.
                    mRunningTxTest = Nothing
                End If
            End If
        End If

        Return lResult
    End Function
End Class
