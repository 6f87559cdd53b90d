' Builds the radio tests, each of which converts its Parameters to fixed-width integers and passes
' them to one TestEngine radiotest call, returning its status. RadioTest chooses a power-control
' layout from the chip type and adds a matching power parameter. It then packs that parameter into
' two 16-bit words through Power1 and Power2, clamping each field first and logging a warning when
' it does. CtsRadioTest marks tests as continuous, and BerTest's PerformContinuousTest polls the
' bit-error counters and prints them either as a labelled block or as a rolling table. The CFG
' tests derive directly from RadioTest and only send configuration values.
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.XapHelperClr

Public MustInherit Class RadioTest
    Inherits Test
    ' Blue Test layer defaults
    Protected Const DEFAULT_LO_FREQ As Integer = 2441

    ' Local string formatting constants
    Protected Const HQ_TIMEOUT_MS As Integer = 3000
    ''' <summary>
    ''' These short labels appear both in the power parameter names and in the clamp warnings, so a
    ''' warning names the same field the user edited.
    ''' </summary>
    Protected Const INTPA_DISP_STRING As String = "Int"
    Protected Const EXTPA_DISP_STRING As String = "Ext"
    Protected Const ATTEN_DISP_STRING As String = "Atn"
    Protected Const EXP_DISP_STRING As String = "Exp"
    Protected Const MAG_DISP_STRING As String = "Mag"
    Protected Const CWMAG_DISP_STRING As String = "Magnitude"

    ''' <summary>
    ''' LEGACY packs an ExtPA and an IntPA byte; ATTEN_MAG_EXP packs attenuation, magnitude and
    ''' exponent fields.
    ''' </summary>
    Protected Enum PowerControlMode
        LEGACY
        ATTEN_MAG_EXP
    End Enum
    ''' <summary>
    ''' Re-evaluated from TestEngine.ChipType on every call: Atlas48 and Atlas49 give ATTEN_MAG_EXP,
    ''' and every other chip gives LEGACY. AddPowerParamsPktTx runs in a constructor, while Power1
    ''' and Power2 run at test time. The chip type must therefore be the same at both points, or the
    ''' array indices they read will not match the parameter's layout.
    ''' </summary>
    Protected Function GetPowerControlMode() As PowerControlMode
        Dim Mode As PowerControlMode
        Mode = PowerControlMode.LEGACY
        If TestEngine.ChipType = XapHelper.ChipTypes.Atlas48 OrElse
           TestEngine.ChipType = XapHelper.ChipTypes.Atlas49 Then
            Mode = PowerControlMode.ATTEN_MAG_EXP
        End If

        Return Mode
    End Function
    ''' <summary>
    ''' Clamps aValue into aMin..aMax inclusive and logs a warning to LOG only when it changes the
    ''' value. For example, Exp 5 with range 0-3 logs and returns 3, while Mag -8 with range -8..7
    ''' is returned unchanged.
    ''' </summary>
    Protected Function CheckValueRangeAndCorrect(ByVal aLabel As String, ByVal aValue As Long,
                                                 ByVal aMin As Long, ByVal aMax As Long) As Long
        If aValue > aMax Then
            mReporter.Report(IReporter.ReportWindows.LOG,
                             String.Format("Warning: ""{0}"" value ({1}) is out of range ({2} - {3}). " &
                                           "Value sent will be set to maximum.", aLabel, aValue, aMin, aMax))
            Return aMax
        ElseIf aValue < aMin Then
            mReporter.Report(IReporter.ReportWindows.LOG,
                             String.Format("Warning: ""{0}"" value ({1}) is out of range ({2} - {3}). " &
                                           "Value sent will be set to minimum.", aLabel, aValue, aMin, aMax))
            Return aMin
        Else
            Return aValue
        End If
    End Function
    ''' <summary>
    ''' Builds the first power word from the power parameter's array. In ATTEN_MAG_EXP mode the
    ''' exponent (element 2, clamped 0-3) goes into bits 5-4, so exp 2 gives 0x20. In legacy mode
    ''' IntPA (element 1, clamped 0-255) is returned as is, so the default 50 stays 50. A parameter
    ''' that is Nothing or not a NumberList yields 0.
    ''' </summary>
    Protected Function Power1(aParamIndex As Integer) As UInt16
        Dim power As UInt16 = 0
        If Not Parameters(aParamIndex) Is Nothing AndAlso
           Parameters(aParamIndex).Type = TestParameter.eDataType.NumberList Then
            Dim exp As Long
            Dim pa As Long

            If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
                exp = CheckValueRangeAndCorrect(EXP_DISP_STRING, Parameters(aParamIndex).ValueArray(2), 0, 3)
                power = (exp And &H3) << 4
            Else
                pa = CheckValueRangeAndCorrect(INTPA_DISP_STRING, Parameters(aParamIndex).ValueArray(1), 0, 255)
                power = pa
            End If
        End If
        Return power
    End Function
    ''' <summary>
    ''' Builds the second power word. In ATTEN_MAG_EXP mode, attenuation (element 0, 0-15) fills
    ''' bits 7-4 and magnitude (element 1, -8..7) fills bits 3-0 as 4-bit two's complement. The
    ''' defaults 2 and 5 give 0x25, while magnitude -3 masks to 0xD, giving 0x2D. In legacy mode
    ''' ExtPA (element 0, 0-255) becomes the low byte, so the default 255 gives 0xFF.
    ''' </summary>
    Protected Function Power2(aParamIndex As Integer) As UInt16
        Dim power As UInt16 = 0
        If Not Parameters(aParamIndex) Is Nothing AndAlso
           Parameters(aParamIndex).Type = TestParameter.eDataType.NumberList Then
            Dim lna As Long
            Dim mag As Long
            Dim atn As Long

            If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
                atn = CheckValueRangeAndCorrect(ATTEN_DISP_STRING, Parameters(aParamIndex).ValueArray(0), 0, 15)
                mag = CheckValueRangeAndCorrect(MAG_DISP_STRING, Parameters(aParamIndex).ValueArray(1), -8, 7)
                power = ((atn And &HF) << 4) Or (mag And &HF)
            Else
                lna = CheckValueRangeAndCorrect(EXTPA_DISP_STRING, Parameters(aParamIndex).ValueArray(0), 0, 255)
                power = lna And &HFF
            End If
        End If
        Return power
    End Function
    ''' <summary>
    ''' Adds a single power parameter whose array order matches the indices that Power1 and Power2
    ''' read. It is (Atn, Mag, Exp) with defaults 2, 5, 0, or (ExtPA, IntPA) with defaults 255, 50.
    ''' Callers pass its position in Parameters to Power1 and Power2.
    ''' </summary>
    Protected Sub AddPowerParamsPktTx()
        If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
            Parameters.Add(New TestParameter(String.Format("Power ({0},{1},{2})", ATTEN_DISP_STRING, MAG_DISP_STRING, EXP_DISP_STRING),
                                             New Long() {2, 5, 0}))
        Else
            Parameters.Add(New TestParameter(String.Format("Power ({0},{1})", EXTPA_DISP_STRING, INTPA_DISP_STRING),
                                             New Long() {255, 50}))
        End If
    End Sub

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub
    Protected Overrides Function GetReport() As String
        ' For example, "Radio Test BIT ERR1 {0}", where {0} stays a literal placeholder.
        Return "Radio Test " + MyBase.Name + " {0}"
    End Function

End Class
Public MustInherit Class CtsRadioTest
    Inherits RadioTest

    Protected Const DATA_ARRAY_SIZE As Integer = 64
    ''' <summary>
    ''' VB array declarations give the upper index, so each buffer holds DATA_ARRAY_SIZE + 1 = 65
    ''' elements. BerTest fills mDataArrayUI through hqGetBer and reads indices 0-8.
    ''' </summary>
    Protected mDataArrayUI(DATA_ARRAY_SIZE) As UInteger
    Protected mDataArrayUS(DATA_ARRAY_SIZE) As UInt16

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        ' Marks the test as continuous; GetContinuousTestPeriod below returns 500 as its period
        ' value.
        ContinuousEnabled = True
    End Sub
    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return 500
    End Function
End Class

Public MustInherit Class BerTest
    Inherits CtsRadioTest

    ''' <summary>
    ''' Counts the table rows printed since the last header. It persists between polls so the
    ''' TEST_SPECIFIC table grows across calls.
    ''' </summary>
    Private mBerCount As Integer

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        mRequiresHq = True
    End Sub

    ''' <summary>
    ''' Polls the BER counters once per continuous call. If the status is not 1, nothing is reported
    ''' and that status is returned. When RESULTS is the active window, all nine counters are
    ''' printed as labelled lines; otherwise one row is appended to the TEST_SPECIFIC table.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Dim retVal As Integer
        retVal = TestEngine.hqGetBer(TestEngine.TestEngineHandle,
                                     1000, mDataArrayUI)
        If retVal = 1 Then
            If mReporter.ActiveReportWindow = IReporter.ReportWindows.RESULTS Then
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Bits received:            " & Format(mDataArrayUI(0), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Bits in error:            " & Format(mDataArrayUI(1), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Access code bit errors:   " & Format(mDataArrayUI(2), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Packets received:         " & Format(mDataArrayUI(3), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Packets expected:         " & Format(mDataArrayUI(4), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Packets w/ header error:  " & Format(mDataArrayUI(5), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Packets w/ CRC error:     " & Format(mDataArrayUI(6), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Packets w/ uncorr errors: " & Format(mDataArrayUI(7), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "Sync timeouts:            " & Format(mDataArrayUI(8), "D"))
                mReporter.Report(IReporter.ReportWindows.RESULTS, "==================================")
            Else 'Lower window
                ' Percentage of bits in error: the count at index 1 over the bits received at
                ' index 0, so 25 of 10000 gives 0.25. Multiplying a UInteger by the Integer 100
                ' widens to Long, so the product cannot overflow UInteger, and / yields a Double.
                Dim ber As Double = ((mDataArrayUI(1) * 100) / mDataArrayUI(0)) 'Calculate BER

                ' The window is cleared and given a header when the count is 0, so the table never
                ' shows more than 14 data rows.
                If mBerCount = 0 Then
                    mReporter.Clear(IReporter.ReportWindows.TEST_SPECIFIC)
                    mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "%BER  #Bit    #ACErr  #RPkt   #EPkt   #Hdr    #CRC    #Uncorr #Sync")
                End If

                Dim reportLine As String
                ' The columns are left-aligned: the BER column is six wide with two decimals, e.g.
                ' "0.25  ", and each count column is eight wide. Bits in error (index 1) appears
                ' only through the BER column.
                reportLine = String.Format("{0,-6:f}", ber)
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(0))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(2))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(3))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(4))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(5))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(6))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(7))
                reportLine = reportLine & String.Format("{0,-8:d}", mDataArrayUI(8))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, reportLine)
                mBerCount += 1
                ' After 14 rows the counter wraps, so the next poll clears the window and starts a
                ' new header.
                If mBerCount = 14 Then mBerCount = 0
            End If

        End If
        Return retVal
    End Function

End Class

Public Class Ber1Test
    Inherits BerTest
    Public Sub New()
        MyBase.New("BIT ERR1")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Sample Size", 10000, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        ' Parameter values are narrowed to the widths radiotestBer1 takes: 16-bit frequency, a
        ' byte for the hi-side flag, 16-bit attenuation and a 32-bit unsigned sample size.
        Dim sFreq As UInt16 = Parameters(0).Value
        Dim lHiDds As Byte = Parameters(1).Value
        Dim lRxAtn As UInt16 = Parameters(2).Value
        Dim lSampleSz As UInteger = Parameters(3).Value

        retVal = TestEngine.radiotestBer1(TestEngine.TestEngineHandle, sFreq, lHiDds, lRxAtn, lSampleSz)
        Return retVal
    End Function
End Class

Public Class Ber2Test
    Inherits BerTest
    Public Sub New()
        MyBase.New("BIT ERR2")
        Parameters.Add(New TestParameter("Country Code", 0, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Sample Size", 10000, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        ' Same conversions as Ber1Test, except that the first parameter is a country code instead
        ' of an LO frequency.
        Dim lCc As UInt16 = Parameters(0).Value
        Dim lHiDds As Byte = Parameters(1).Value
        Dim lRxAtn As UInt16 = Parameters(2).Value
        Dim lSampleSz As UInteger = Parameters(3).Value

        retVal = TestEngine.radiotestBer2(TestEngine.TestEngineHandle, lCc, lHiDds, lRxAtn, lSampleSz)
        Return retVal
    End Function
End Class

Public Class BerLoopBackTest
    Inherits BerTest
    Public Sub New()
        MyBase.New("BER LOOP BACK")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        ' Parameter order matters: frequency at 0, the power array at 1 (read by Power1(1) and
        ' Power2(1)), and sample size at 2.
        AddPowerParamsPktTx()
        Parameters.Add(New TestParameter("Sample Size", 10000, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim sFreq As UInt16 = Parameters(0).Value
        ' With legacy defaults this sends 50 and 255; with ATTEN_MAG_EXP defaults it sends 0x00
        ' and 0x25.
        Dim sPwr1 As UInt16 = Power1(1)
        Dim sPwr2 As UInt16 = Power2(1)
        Dim lSampleSz As UInteger = Parameters(2).Value

        retVal = TestEngine.radiotestBerLoopback(TestEngine.TestEngineHandle, sFreq, sPwr1, sPwr2, lSampleSz)
        Return retVal
    End Function
End Class

''' <summary>
''' Derives from RadioTest rather than CtsRadioTest, so it is not marked continuous and only sends
''' the sample size and reset flag.
''' </summary>
Public Class CfgBerTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG BIT ERR")
        Parameters.Add(New TestParameter("Sample Size", 1600000, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Reset", False))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim lSampleSize As UInteger = Parameters(0).Value
        Dim lReset As Byte = Parameters(1).Value
        retVal = TestEngine.radiotestCfgBitError(TestEngine.TestEngineHandle, lSampleSize, lReset)
        Return retVal
    End Function
End Class

Public Class CfgFreqTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG FREQ")
        Parameters.Add(New TestParameter("TX/RX Int (us)", 1250, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Loopback (us)", 1875, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Report Int (s)", 1, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        ' All three intervals are narrowed to 16 bits before radiotestCfgFreq; the report interval
        ' here is entered in seconds.
        Dim sTx As UInt16 = Parameters(0).Value      'Tx/Rx Interval
        Dim sLoop As UInt16 = Parameters(1).Value    'Loopback time
        Dim sReport As UInt16 = Parameters(2).Value  'Report interval
        retVal = TestEngine.radiotestCfgFreq(TestEngine.TestEngineHandle, sTx, sLoop, sReport)
        Return retVal
    End Function
End Class

Public Class CfgFreqMsTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG FREQ MS")
        Parameters.Add(New TestParameter("TX/RX Int (us)", 1250, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("Loopback (us)", 1875, TestParameter.eDataType.Decimal))
        ' Same as CfgFreqTest, except that the report interval is entered in milliseconds and sent
        ' through radiotestCfgFreqMs. The default of 1000 matches the 1 s default there.
        Parameters.Add(New TestParameter("Report Int (ms)", 1000, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim sTx As UInt16 = Parameters(0).Value      'Tx/Rx Interval
        Dim sLoop As UInt16 = Parameters(1).Value    'Loopback time
        Dim sReport As UInt16 = Parameters(2).Value  'Report interval
        retVal = TestEngine.radiotestCfgFreqMs(TestEngine.TestEngineHandle, sTx, sLoop, sReport)
        Return retVal
    End Function
End Class

Public Class CfgHoppingSeqTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG HOPPING SEQ")
        ' Each value is a 16-bit channel mask, lowest channels first. The last default, 0x7FFF,
        ' sets 15 bits for channels 64-78, so the defaults enable 79 channels in all.
        Parameters.Add(New TestParameter("Channels 15-0", &HFFFF, TestParameter.eDataType.HEX))
        Parameters.Add(New TestParameter("Channels 31-16", &HFFFF, TestParameter.eDataType.HEX))
        Parameters.Add(New TestParameter("Channels 47-32", &HFFFF, TestParameter.eDataType.HEX))
        Parameters.Add(New TestParameter("Channels 63-48", &HFFFF, TestParameter.eDataType.HEX))
        Parameters.Add(New TestParameter("Channels 78-64", &H7FFF, TestParameter.eDataType.HEX))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        ' Array order follows parameter order, so element 0 carries channels 15-0.
        Dim seq() As UInt16 = {Parameters(0).Value, Parameters(1).Value, Parameters(2).Value, Parameters(3).Value, Parameters(4).Value}
        retVal = TestEngine.radiotestCfgHoppingSeq(TestEngine.TestEngineHandle, seq)
        Return retVal
    End Function
End Class

Public Class CfgIqTrimTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG IQ TRIM")
        ' The default 329 is a decimal literal, so this hex field shows it as 0x149.
        Parameters.Add(New TestParameter("IQ Trim (hex)", 329, TestParameter.eDataType.Hexadecimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim sTrim As UInt16 = Parameters(0).Value
        retVal = TestEngine.radiotestCfgIqTrim(TestEngine.TestEngineHandle, sTrim)
        Return retVal
    End Function
End Class

Public Class CfgLoLvlTest
    Inherits RadioTest
    Public Sub New()
        MyBase.New("CFG LO LVL")
        Parameters.Add(New TestParameter("LO level (0-15)", 13, TestParameter.eDataType.Decimal))
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        ' The 0-15 range in the label is not enforced here; the value is only narrowed to 16 bits
        ' and passed on.
        Dim sLoLvl As UInt16 = Parameters(0).Value
        retVal = TestEngine.radiotestCfgLoLvl(TestEngine.TestEngineHandle, sLoLvl)
        Return retVal
    End Function
End Class
