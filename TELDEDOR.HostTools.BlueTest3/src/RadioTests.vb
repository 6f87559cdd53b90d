' Each class is one classic radio test command. Its constructor declares the parameters shown to
' the user, and PerformTest converts them and passes them in order to the matching radiotest call
' on the shared test engine handle. Tests marked mRequiresHq also read results back over the HQ
' channel, either right away (radio status) or from PerformContinuousTest on each period (RX data
' and RSSI). Some tests check or reshape their inputs before sending: packet size against a
' per-type limit, power values by control mode, and RX attenuation fields by chip name. The
' crystal trim test probes a persistent-store key once at construction to decide whether it can
' run at all.
Imports TELDEDOR.HostTools.Common.TestControl

Public Class CfgPktTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG PKT")
        ' The default packet size is read from mMaxPacketSizeDict, so it starts at the DH1 maximum
        ' of 27. The shared table is initialised before any instance constructor runs.
        Parameters.Add(New TestParameter("Packet Type", CUShort(PacketType.DH1), TestParameter.eDataType.Decimal16, GetType(PacketType)))
        Parameters.Add(New TestParameter("Packet Size", CUShort(mMaxPacketSizeDict(PacketType.DH1)), TestParameter.eDataType.Decimal16))
    End Sub

    ''' <summary>
    ''' The numeric values are the codes passed to radiotestCfgPkt. The Description strings are what
    ''' the parameter displays.
    ''' </summary>
    Private Enum PacketType As UInt16
        <System.ComponentModel.Description("DM1")>
        DM1 = 3
        <System.ComponentModel.Description("DH1")>
        DH1 = 4
        <System.ComponentModel.Description("HV1")>
        HV1 = 5
        <System.ComponentModel.Description("HV2")>
        HV2 = 6
        <System.ComponentModel.Description("HV3")>
        HV3 = 7
        <System.ComponentModel.Description("DV")>
        DV = 8
        <System.ComponentModel.Description("AUX1")>
        AUX1 = 9
        <System.ComponentModel.Description("DM3")>
        DM3 = 10
        <System.ComponentModel.Description("DH3")>
        DH3 = 11
        <System.ComponentModel.Description("EV4")>
        EV4 = 12
        <System.ComponentModel.Description("EV5")>
        EV5 = 13
        <System.ComponentModel.Description("DM5")>
        DM5 = 14
        <System.ComponentModel.Description("DH5")>
        DH5 = 15
        <System.ComponentModel.Description("2-DH1")>
        TWO_DH1 = 20
        <System.ComponentModel.Description("2-EV3")>
        TWO_EV3 = 22
        <System.ComponentModel.Description("3-EV3")>
        THREE_EV3 = 23
        <System.ComponentModel.Description("3-DH1")>
        THREE_DH1 = 24
        <System.ComponentModel.Description("2-DH3")>
        TWO_DH3 = 26
        <System.ComponentModel.Description("3-DH3")>
        THREE_DH3 = 27
        <System.ComponentModel.Description("2-EV5")>
        TWO_EV5 = 28
        <System.ComponentModel.Description("3-EV5")>
        THREE_EV5 = 29
        <System.ComponentModel.Description("2-DH5")>
        TWO_DH5 = 30
        <System.ComponentModel.Description("3-DH5")>
        THREE_DH5 = 31
    End Enum

    ''' <summary>
    ''' Upper size limit for each packet type, one entry per PacketType member. PerformTest rejects
    ''' any size above the entry for the selected type.
    ''' </summary>
    Private Shared ReadOnly mMaxPacketSizeDict As New Dictionary(Of PacketType, UInt16) From {
        {PacketType.DM1, 17},
        {PacketType.DH1, 27},
        {PacketType.HV1, 10},
        {PacketType.HV2, 20},
        {PacketType.HV3, 30},
        {PacketType.DV, 19},
        {PacketType.AUX1, 29},
        {PacketType.DM3, 121},
        {PacketType.DH3, 183},
        {PacketType.EV4, 120},
        {PacketType.EV5, 180},
        {PacketType.DM5, 224},
        {PacketType.DH5, 339},
        {PacketType.TWO_DH1, 54},
        {PacketType.TWO_EV3, 60},
        {PacketType.THREE_EV3, 90},
        {PacketType.THREE_DH1, 83},
        {PacketType.TWO_DH3, 367},
        {PacketType.THREE_DH3, 552},
        {PacketType.TWO_EV5, 360},
        {PacketType.THREE_EV5, 540},
        {PacketType.TWO_DH5, 679},
        {PacketType.THREE_DH5, 1021}
   }
    Public Overrides Function PerformTest() As Integer
        Dim lReturn As Integer = c_host_Clean_Exit
        Dim lPacketType As PacketType = CType(Parameters(0).Value, UInt16)
        Dim lPacketSize As UInt16 = CUShort(Parameters(1).Value)
        ' The lookup expects the parameter to hold one of the PacketType values, each of which has
        ' an entry here.
        Dim lMaxPacketSize As UInt16 = mMaxPacketSizeDict(lPacketType)

        ' Example: DH3 with size 200 exceeds its limit of 183. An error is logged, 0 is returned,
        ' and nothing is sent to the radio. A size of exactly 183 passes.
        If lPacketSize > lMaxPacketSize Then
            ' Names the packet type using the parameter's first display form, so the log matches
            ' what the user selected.
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Packet Size for {0} must be <= {1}", Parameters(0).DisplayForm()(0), lMaxPacketSize))
            lReturn = 0
        Else
            lReturn = radiotestCfgPkt(TestEngine.TestEngineHandle, lPacketType, lPacketSize)
        End If
        Return lReturn
    End Function

End Class

Public Class CfgTxPowerTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG TX POWER")
        Parameters.Add(New TestParameter("Power target (dBm)", 0, TestParameter.eDataType.HexadecimalSigned))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The signed parameter is narrowed to Short, so negative targets pass through as negative
        ' values.
        Return radiotestCfgTxPower(TestEngine.TestEngineHandle, CShort(Parameters(0).Value))
    End Function

End Class

Public Class CfgTxTrimTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG TX TRIM")
        Parameters.Add(New TestParameter("Trim (0-7)", 7, TestParameter.eDataType.Decimal))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The default of 7 is the top of the range given in the label. No range check is made
        ' here.
        Return radiotestCfgTxTrim(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value))
    End Function

End Class

Public Class CfgTxIfTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG TX IF")
        Parameters.Add(New TestParameter("IF Offset", 0, TestParameter.eDataType.HexadecimalSigned))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestCfgTxIf(TestEngine.TestEngineHandle, CShort(Parameters(0).Value))
    End Function

End Class

Public Class CfgTxPaAttenTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG TX PA ATTEN")
        Parameters.Add(New TestParameter("TX PA Atten", 0, TestParameter.eDataType.Decimal16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestCfgTxPaAtten(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value))
    End Function

End Class

Public Class CfgUapLapTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("CFG UAP/LAP")
        Parameters.Add(New TestParameter("UAP (hex)", 107, TestParameter.eDataType.Hexadecimal))
        Parameters.Add(New TestParameter("LAP (hex)", 13014654, TestParameter.eDataType.Hexadecimal))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' UAP and LAP are entered as hex. UAP is sent as a 16-bit value and LAP as a 32-bit value.
        Return radiotestCfgUapLap(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CUInt(Parameters(1).Value))
    End Function

End Class

Public Class CfgXtalFtrimTest
    Inherits RadioTest

    ''' <summary>
    ''' Store selector and key ID used only for the probe read in the constructor.
    ''' </summary>
    Private Const PS_STORES_R As UInt16 = 4
    Private Const PSKEY_ANA_FTRIM As UInt32 = &H1F6

    ''' <summary>
    ''' Set once at construction and never re-evaluated. The test's executability reflects the
    ''' engine state at the time the object was built.
    ''' </summary>
    Private ReadOnly mSupported As Boolean

    Public Sub New()
        MyBase.New("CFG XTAL FTRIM")
        Parameters.Add(New TestParameter("Crystal Trim (hex)", &H20, TestParameter.eDataType.Hexadecimal))
        Dim lReadBuf(1) As UInt16
        Dim lStatus As UInt16
        ' Reads one word of the trim key only to see whether the call succeeds. The value read
        ' into lReadBuf is discarded, and the parameter keeps its fixed default of &H20.
        If psRead(TestEngine.TestEngineHandle, PSKEY_ANA_FTRIM, PS_STORES_R, 1, lReadBuf, lStatus) = c_host_Clean_Exit Then
            mSupported = True
        Else
            mSupported = False
        End If
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        ' The framework uses this to decide whether the test can be executed. It is false when the
        ' probe read failed.
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        Return radiotestCfgXtalFtrim(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value))
    End Function

End Class

Public Class LoopBackTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("LOOP BACK")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Sends the LO frequency together with the values returned by Power1(1) and Power2(1).
        Return radiotestLoopback(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), Power1(1), Power2(1))
    End Function

End Class

Public Class PauseTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("PAUSE")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestPause(TestEngine.TestEngineHandle)
    End Function

End Class

Public Class RadioStatusTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("RADIO STATUS")
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim lStatus(7) As UInt16
        ' Two steps: the first call asks the chip for a status report, and the second waits up to
        ' HQ_TIMEOUT_MS for the report to arrive. The second step runs only if the first
        ' succeeded.
        Dim lReturn As Integer = radiotestRadioStatus(TestEngine.TestEngineHandle)
        If lReturn = Test.c_host_Clean_Exit Then
            lReturn = hqGetRadioStatus(TestEngine.TestEngineHandle, lStatus, HQ_TIMEOUT_MS)
        End If
        ' Nothing is reported unless both steps succeeded. The buffer holds eight words, and the
        ' first seven are shown, with the IQ trim as four hex digits.
        If lReturn = Test.c_host_Clean_Exit Then
            mReporter.Report(IReporter.ReportWindows.RESULTS, "Radio Status Report:")
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal transmission level:       {0}", lStatus(0)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    External transmission level:       {0}", lStatus(1)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal receiver gain:            {0}", lStatus(2)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal receiver attenuation:     {0}", lStatus(3)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Local oscillator level:            {0}", lStatus(4)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    IQ trim:                      0x{0:X4}", lStatus(5)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Signal/image ratio for IQ trim:    {0}", lStatus(6)))
        End If
        Return lReturn
    End Function
End Class

Public Class RadioStatusFullTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("RADIO STATUS FULL")
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Eleven-word buffer, of which the first ten entries are reported.
        Dim lStatus(10) As UInt16
        Dim lReturn As Integer = radiotestRadioStatusArray(TestEngine.TestEngineHandle)
        If lReturn = Test.c_host_Clean_Exit Then
            lReturn = hqGetRadioStatusArray(TestEngine.TestEngineHandle, lStatus, HQ_TIMEOUT_MS)
        End If
        ' The order of the full array differs from the basic report. Here the LO level is at index
        ' 3, the IQ trim at 4 and the attenuation at 6. The displayed labels must follow these
        ' indices.
        If lReturn = Test.c_host_Clean_Exit Then
            mReporter.Report(IReporter.ReportWindows.RESULTS, "Radio Status Full Report:")
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal transmission level:       {0}", lStatus(0)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    External transmission level:       {0}", lStatus(1)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal receiver gain:            {0}", lStatus(2)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Local oscillator level:            {0}", lStatus(3)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    IQ trim:                      0x{0:X4}", lStatus(4)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Signal/image ratio for IQ trim:    {0}", lStatus(5)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Internal receiver attenuation:     {0}", lStatus(6)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Local Oscillator Amplitude:        {0}", lStatus(7)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Frequency Error:              0x{0:X4}", lStatus(8)))
            mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("    Receive Frequency Error:           {0}", lStatus(9)))
        End If
        Return lReturn
    End Function
End Class

Public Class TxStartTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXSTART")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        ' The power control mode decides the shape of Parameters(1). It is a single magnitude
        ' (0–4095, default 4095) in ATTEN_MAG_EXP mode, and otherwise an external/internal PA pair
        ' (defaults 255 and 50).
        If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
            Parameters.Add(New TestParameter(String.Format("Power ({0})", CWMAG_DISP_STRING), 4095, TestParameter.eDataType.Decimal))
        Else
            Parameters.Add(New TestParameter(String.Format("Power ({0},{1})", EXTPA_DISP_STRING, INTPA_DISP_STRING), New Long() {255, 50}))
        End If
        Parameters.Add(New TestParameter("Modulat'n Freq.", 0, TestParameter.eDataType.HexadecimalSigned))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim lExtPA As UInt16
        Dim lIntPA As UInt16
        ' The mode is queried again here and must agree with the one seen at construction. It
        ' decides whether Parameters(1) is read as a single Value or as a ValueArray pair.
        If GetPowerControlMode() = PowerControlMode.ATTEN_MAG_EXP Then
            ' Bounds are checked against 0 to 4095, the range that fits the 12 bits split below.
            Dim lCwMag As Int64 = CheckValueRangeAndCorrect(RadioTest.CWMAG_DISP_STRING, Parameters(1).Value, 0, 4095)
            ' The low 8 bits become the internal PA value and bits 8 to 11 the external one. For
            ' example, 4095 (&HFFF) gives internal 255 and external 15, and &H5A3 gives internal
            ' &HA3 and external 5.
            lIntPA = lCwMag And 255
            lExtPA = (lCwMag And 3840) >> 8
        Else
            Dim lExtPaParam As Int64 = CheckValueRangeAndCorrect(RadioTest.EXTPA_DISP_STRING, Parameters(1).ValueArray(0), 0, 255)
            Dim lIntPaParam As Int64 = CheckValueRangeAndCorrect(RadioTest.INTPA_DISP_STRING, Parameters(1).ValueArray(1), 0, 255)
            ' In pair mode, each value is checked against 0 to 255 and masked to a byte
            ' separately.
            lIntPA = lIntPaParam And 255
            lExtPA = lExtPaParam And 255
        End If
        ' The modulation frequency is signed and narrowed to Short. The argument order is internal
        ' PA before external PA.
        Return radiotestTxstart(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), lIntPA, lExtPA, CShort(Parameters(2).Value))
    End Function

End Class

Public MustInherit Class RxDataTest
    Inherits CtsRadioTest

    Public Sub New(aName As String)
        MyBase.New(aName)
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformContinuousTest() As Integer
        ' Polls the packet statistics with a 1000 ms timeout into mDataArrayUS, reusing the buffer
        ' on every period.
        Dim lReturn As Integer = hqGetRxdata(TestEngine.TestEngineHandle, 1000, mDataArrayUS)
        If lReturn = c_host_Clean_Exit Then
            Dim lReport As String
            ' Reports the first five words: NP, NGP and NCP, then the two RSSI words joined with a
            ' comma.
            lReport = String.Format("RXPKTSTATS: NP: {0}, NGP: {1}, NCP: {2}, RSSI: {3},{4}.", mDataArrayUS(0), mDataArrayUS(1), mDataArrayUS(2), mDataArrayUS(3), mDataArrayUS(4))
            mReporter.Report(IReporter.ReportWindows.RESULTS, lReport)
        End If
        Return lReturn
    End Function
End Class

Public Class RxData1Test
    Inherits RxDataTest

    Public Sub New()
        MyBase.New("RXDATA1")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        ' The hi-side flag is converted to a Byte for the call. The three parameters are passed in
        ' declared order.
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.eDataType.Decimal))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestRxdata1(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CByte(Parameters(1).Value), CUShort(Parameters(2).Value))
    End Function
End Class

Public Class RxData2Test
    Inherits RxDataTest

    Public Sub New()
        MyBase.New("RXDATA2")
        ' Same as RXDATA1 except the first argument is a country code rather than an LO frequency.
        Parameters.Add(New TestParameter("Country Code", 0, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.eDataType.Decimal))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestRxdata2(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CByte(Parameters(1).Value), CUShort(Parameters(2).Value))
    End Function

End Class

Public MustInherit Class RxStartTest
    Inherits CtsRadioTest

    Public Sub New(aName As String)
        MyBase.New(aName)
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("hi-side", False))
        Parameters.Add(New TestParameter("RX Attenuation", 0, TestParameter.eDataType.Decimal))
        ' RX Mix Attn and I2I level affect the call only on BC5, through getRxAttenuation.
        Parameters.Add(New TestParameter("RX Mix Attn", 0, TestParameter.eDataType.Decimal))
        Parameters.Add(New TestParameter("I2I level", 0, TestParameter.eDataType.Decimal))
    End Sub

    ''' <summary>
    ''' Builds the attenuation argument. On BC5 it packs three fields: RX Attenuation in bits 0–3,
    ''' RX Mix Attn in bits 4–5 and I2I level in bits 8–9. Bits 6–7 stay zero, and out-of-range
    ''' input is masked off rather than rejected.
    ''' </summary>
    Public Function getRxAttenuation() As Int64
        If TestEngine.ChipName = "BC5" Then
            ' Example: attenuation 5, mix 2 and I2I 1 give 5 + (2 << 4) + (1 << 8) = 5 + 32 + 256
            ' = 293 (&H125).
            Return (Parameters(2).Value And &HF) + ((Parameters(3).Value And &H3) << 4) + ((Parameters(4).Value And &H3) << 8)
        Else
            ' On any other chip name, the raw RX Attenuation value is passed and the two extra
            ' fields are ignored.
            Return Parameters(2).Value
        End If
    End Function

End Class

Public Class RxStart1Test
    Inherits RxStartTest

    Public Sub New()
        MyBase.New("RXSTART1")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestRxstart1(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CByte(Parameters(1).Value), getRxAttenuation())
    End Function

End Class

Public Class RxStart2Test
    Inherits RxStartTest

    ''' <summary>
    ''' The same count is passed when starting and when reading. The continuous read relies on the
    ''' two matching.
    ''' </summary>
    Private Const RSSI_SAMPLES As UInt16 = 10

    Public Sub New()
        MyBase.New("RXSTART2")
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestRxstart2(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CByte(Parameters(1).Value), getRxAttenuation(), RSSI_SAMPLES)
    End Function

    Public Overrides Function PerformContinuousTest() As Integer

        ' Each period waits up to 1000 ms for RSSI_SAMPLES readings in mDataArrayUS and reports
        ' each one on its own line. Nothing is reported if the read fails.
        Dim lReturn As Integer = hqGetRssi(TestEngine.TestEngineHandle, 1000, RSSI_SAMPLES, mDataArrayUS)
        If lReturn = c_host_Clean_Exit Then
            For lRssiIdx As UInt16 = 0 To RSSI_SAMPLES - 1
                mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("RSSI: {0}.", mDataArrayUS(lRssiIdx)))
            Next

        End If
        Return lReturn
    End Function
End Class

Public Class SettleTest
    Inherits RadioTest

    Public Sub New()
        MyBase.New("SETTLE")
        Parameters.Add(New TestParameter("Start Channel", 0, TestParameter.eDataType.Decimal))
        ' The defaults span channel 0 to 78. The two values are sent unchecked, in
        ' start-then-finish order.
        Parameters.Add(New TestParameter("Finish Channel", 78, TestParameter.eDataType.Decimal))
        mRequiresHq = True
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return radiotestSettle(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), CUShort(Parameters(1).Value))
    End Function

End Class

Public Class TxData1Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA1")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' TXDATA1, TXDATA3 and TXDATA4 share this shape: an LO frequency plus the values from
        ' Power1(1) and Power2(1). Only the radiotest call differs.
        Return radiotestTxdata1(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), Power1(1), Power2(1))
    End Function

End Class

Public Class TxData2Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA2")
        Parameters.Add(New TestParameter("Country Code", 0, TestParameter.eDataType.Decimal))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Like TXDATA1 but with a country code in place of the LO frequency.
        Return radiotestTxdata2(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), Power1(1), Power2(1))
    End Function

End Class

Public Class TxData3Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA3")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Same arguments as TXDATA1, sent through the third TX data command.
        Return radiotestTxdata3(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), Power1(1), Power2(1))
    End Function

End Class

Public Class TxData4Test
    Inherits RadioTest

    Public Sub New()
        MyBase.New("TXDATA4")
        Parameters.Add(New TestParameter("LO Freq. (MHz)", DEFAULT_LO_FREQ, TestParameter.eDataType.Decimal))
        AddPowerParamsPktTx()
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Same arguments as TXDATA1, sent through the fourth TX data command.
        Return radiotestTxdata4(TestEngine.TestEngineHandle, CUShort(Parameters(0).Value), Power1(1), Power2(1))
    End Function

End Class
