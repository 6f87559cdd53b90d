' Defines the radio test cases for continuous RX, continuous TX, packet TX, packet RX and QHS.
' Each one adds its TestParameter entries in the constructor and reads them back by index in
' PerformTest. PerformTest first calls StopIfRequired, then checks ranges, then calls one
' Global.TestEngine start function with TestEngine.TestEngineHandle. Status 1 means success
' throughout, and any other value skips the remaining steps. After a start succeeds, each test
' sets the inherited mRadStopRequired flag, and TX tests record themselves in mRunningTxTest. The
' RX tests keep ContinuousEnabled on so PerformContinuousTest polls RSSI or RX statistics every
' report interval, and they clear the flag on failure.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl


''' <summary>
''' Continuous receive test for BR/EDR or LE on one channel that reports an RSSI reading on each
''' continuous step.
''' </summary>
Public Class RadRxContStartTest
    Inherits QHciRadioTest

    '*****************************************************************************************************************************************************************'
#Region "Constants/Enums/Variables"
    ''' <summary>
    ''' PHY codes passed as a raw byte to teRadRxContStart; the Description text is what the
    ''' parameter shows.
    ''' </summary>
    Protected Enum LePhy As Byte
        <Description("1M")> LE_1M = 0
        <Description("2M")> LE_2M = 1
        <Description("Coded S=8")> LE_CODED_S8 = 2
        <Description("Coded S=2")> LE_CODED_S2 = 3
    End Enum
    Protected Enum TechType As Byte
        <Description("BREDR")> BREDR = 0
        <Description("LE")> LE = 1
    End Enum
    ''' <summary>
    ''' Software gain codes sent unchanged to the engine; the numeric order does not follow the gain
    ''' order, so use the named members rather than comparing values.
    ''' </summary>
    Protected Enum SwGain As Byte
        <Description("High")> HIGH = 0
        <Description("Normal")> NORMAL = 1
        <Description("Low")> LOW = 2
        <Description("Low-Minus")> LOW_MINUS = 3
        <Description("High-Plus")> HIGH_PLUS = 4
    End Enum

    ''' <summary>
    ''' Fields kept from PerformTest so that the later continuous calls reuse the same tech type,
    ''' channel, sample count and interval.
    ''' </summary>
    Private mReportIntervalSecs As Byte
    Private mTechType As TechType
    Private mChannel As Byte
    Private mNumSamples As Byte

#End Region

    '*****************************************************************************************************************************************************************'
#Region "Constructor"

    ''' <summary>
    ''' Parameters must stay in this order, because PerformTest reads them as indices 0 to 5.
    ''' </summary>
    Public Sub New()
        MyBase.New("CONTINUOUS RX")
        ' The continuous step is turned on from construction, and PerformTest sets it again after
        ' each successful start.
        ContinuousEnabled = True
        Parameters.Add(New TestParameter("Tech. Type", RadRxContStartTest.TechType.BREDR, TestParameter.eDataType.typeUInt8, GetType(RadRxContStartTest.TechType)))
        ' The label shows the BR/EDR range for both tech types; the lower LE limit is enforced
        ' only in PerformTest.
        Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("SW Gain", SwGain.NORMAL, TestParameter.eDataType.typeUInt8, GetType(SwGain)))
        Parameters.Add(New TestParameter("LE PHY", LePhy.LE_1M, TestParameter.eDataType.typeUInt8, GetType(LePhy)))
        Parameters.Add(New TestParameter("Num. Samples", 10L, TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Report interval (s)", 1L, TestParameter.eDataType.typeUInt8))
    End Sub

#End Region

    '*****************************************************************************************************************************************************************'
    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer

        ' StopIfRequired runs before any validation, so a radio test that is already running is
        ' stopped even if the new parameters are then rejected.
        Status = StopIfRequired() ' try new test
        ' Parameters are read whatever status StopIfRequired returned; they are used only if that
        ' status is 1.
        mTechType = Parameters(0).Value
        mChannel = Parameters(1).Value()
        Dim SwGain As Byte = Parameters(2).Value()
        Dim LePhy As Byte = Parameters(3).Value()
        mNumSamples = Parameters(4).Value()
        mReportIntervalSecs = Parameters(5).Value()
        If Status = 1 Then
            ' The LE limit is checked first, and the BR/EDR limit then applies to every tech type
            ' that passed it. For example, an LE channel above MAX_LE_CHANNEL fails with the LE
            ' message.
            If (mTechType = RadRxContStartTest.TechType.LE) AndAlso (mChannel > MAX_LE_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Channel must be <= {MAX_LE_CHANNEL} for LE RX")
                Status = 0
            ElseIf mChannel > MAX_BREDR_CHANNEL Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Channel must be <= {MAX_BREDR_CHANNEL} for BR/EDR RX")
                Status = 0
            End If
        End If

        If Status = 1 Then
            ' SwGain and LePhy are passed as raw bytes; the LE PHY value is passed even when the
            ' tech type is BREDR.
            Status = Global.TestEngine.teRadRxContStart(TestEngine.TestEngineHandle, mTechType, mChannel, SwGain, LePhy)
            If Status = 1 Then
                ' The frequency report follows the tech type because LE and BR/EDR channel numbers
                ' map to different frequencies.
                If mTechType = RadRxContStartTest.TechType.LE Then
                    ReportLeChannelFrequency(mChannel)
                Else
                    ReportBrEdrChannelFrequency(mChannel)
                End If
                ' Set only after a successful start, so the next StopIfRequired knows a radio test
                ' is active.
                QHciRadioTest.mRadStopRequired = True
                ContinuousEnabled = True
            End If
        End If

        Return Status
    End Function

    Public Overrides Function GetContinuousTestPeriod() As Integer
        ' Converts seconds to milliseconds; for example, 1 gives 1000 and the Byte maximum 255
        ' gives 255000. A value of 0 gives a period of 0.
        Return (mReportIntervalSecs * 1000)
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        Dim Status As Integer
        Dim Rssi As SByte
        ' Uses the tech type, channel and sample count saved by PerformTest, and logs the Rssi
        ' value left after the call.
        Status = Global.TestEngine.teRadRxGetRssi(TestEngine.TestEngineHandle, mTechType, mChannel, mNumSamples, Rssi)
        If Status = 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, $"RSSI (dBm): {Rssi.ToString()}")
        Else
            mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Failed to get RSSI")
            ' Stops further polling after the first failed RSSI read; a new PerformTest is needed
            ' to turn it back on.
            ContinuousEnabled = False
        End If
        Return Status
    End Function
End Class


''**********************************************************************************************************************************************'
''**********************************************************************************************************************************************'
Public Class RadTxContStartTest
    Inherits QHciRadioTest
#Region "Constructor"
    ''' <summary>
    ''' Parameters are read by index in PerformTest in this exact order: channel, power, type,
    ''' pattern bit count, pattern.
    ''' </summary>
    Public Sub New()
        MyBase.New("CONTINUOUS TX")

        Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter($"Power (0-{MAX_POWER_LEVEL})", CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.typeUInt8))
        ' The default type is BREDR_1_PRBS9, which has value 5.
        Parameters.Add(New TestParameter("Type", RadTxContStartTest.TransmitType.BREDR_1_PRBS9, TestParameter.eDataType.typeUInt8, GetType(RadTxContStartTest.TransmitType)))
        Parameters.Add(New TestParameter("Pattern bits (1-32)", 2L, TestParameter.eDataType.typeUInt8))
        ' The pattern value is passed through as a 32-bit word, together with the bit count that
        ' is checked to be 1 to 32.
        Parameters.Add(New TestParameter("Pattern (hex)", 1L, TestParameter.eDataType.Hex32))
    End Sub
#End Region

    '*****************************************************************************************************************************************************************'

    Protected Enum TransmitType As Byte
        ''' <summary>
        ''' BR/EDR members count up from 4, so BREDR_1_PRBS9 is 5 and BREDR_3_PATTERN is 13; LE_CW
        ''' restarts at 36. PerformTest tells LE apart from the others by value range, so inserting
        ''' members changes that split.
        ''' </summary>
        <Description("BREDR CW")> BREDR_CW = &H4
        <Description("BREDR 1-PR9")> BREDR_1_PRBS9
        <Description("BREDR 1-PR15")> BREDR_1_PRBS15
        <Description("BREDR 1-Patt")> BREDR_1_PATTERN
        <Description("BREDR 2-PR9")> BREDR_2_PRBS9
        <Description("BREDR 2-PR15")> BREDR_2_PRBS15
        <Description("BREDR 2-Patt")> BREDR_2_PATTERN
        <Description("BREDR 3-PR9")> BREDR_3_PRBS9
        <Description("BREDR 3-PR15")> BREDR_3_PRBS15
        <Description("BREDR 3-Patt")> BREDR_3_PATTERN
        <Description("LE CW")> LE_CW = &H24 ' 36
        <Description("LE1M PR9")> LE1M_PRBS9  ' 37
        <Description("LE1M PR15")> LE1M_PRBS15 ' 38
        <Description("LE1M Patt")> LE1M_PATTERN ' 39
        <Description("LE2M PR9")> LE2M_PRBS9 ' 40
        <Description("LE2M PR15")> LE2M_PRBS15 ' 41
        <Description("LE2M Patt")> LE2M_PATTERN ' 42
        <Description("QHS-P2 PR9")> QHS_P2_PRBS9 ' 43
        <Description("QHS-P2 PR15")> QHS_P2_PRBS15 ' 44
        <Description("QHS-P2 Patt")> QHS_P2_PATTERN ' 45
        <Description("QHS-P3 PR9")> QHS_P3_PRBS9 ' 46
        <Description("QHS-P3 PR15")> QHS_P3_PRBS15 ' 47
        <Description("QHS-P3 Patt")> QHS_P3_PATTERN ' 48
        <Description("QHS-P4 PR9")> QHS_P4_PRBS9 ' 49
        <Description("QHS-P4 PR15")> QHS_P4_PRBS15 ' 50
        <Description("QHS-P4 Patt")> QHS_P4_PATTERN ' 51
        <Description("QHS-P5 PR9")> QHS_P5_PRBS9 ' 52
        <Description("QHS-P5 PR15")> QHS_P5_PRBS15 ' 53
        <Description("QHS-P5 Patt")> QHS_P5_PATTERN ' 54
        <Description("QHS-P6 PR9")> QHS_P6_PRBS9 ' 55
        <Description("QHS-P6 PR15")> QHS_P6_PRBS15 ' 56
        <Description("QHS-P6 Patt")> QHS_P6_PATTERN ' 57
    End Enum

    '*****************************************************************************************************************************************************************'


    '*****************************************************************************************************************************************************************'
    Public Overrides Function PerformTest() As Integer
        ' Continuous transmit with one of the TransmitType waveforms on a single channel; it has
        ' no continuous polling step.
        Dim Status As Integer
        Dim LeTx As Boolean

        Status = StopIfRequired() ' try new test
        Dim Channel As Byte = Parameters(0).Value
        Dim Power As Byte = Parameters(1).Value
        Dim Type As TransmitType = Parameters(2).Value
        Dim PatternBits As Byte = Parameters(3).Value
        Dim Pattern As UInt32 = Parameters(4).Value

        ' Only LE_CW to LE2M_PATTERN (36 to 42) count as LE. For example, LE1M_PRBS9 (37) is LE,
        ' while QHS_P2_PRBS9 (43) is not and so uses the BR/EDR channel limit and frequency
        ' report.
        LeTx = (Type >= RadTxContStartTest.TransmitType.LE_CW) AndAlso (Type <= RadTxContStartTest.TransmitType.LE2M_PATTERN)
        If Status = 1 Then
            ' Checks stop at the first failure, so only one error is logged per run, in the order
            ' channel, power, pattern bits.
            If (LeTx) AndAlso (Channel > MAX_LE_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Channel must be <= {MAX_LE_CHANNEL} for LE TX")
                Status = 0
            ElseIf (Channel > MAX_BREDR_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Channel must be <= {MAX_BREDR_CHANNEL} for BR/EDR/QHS TX")
                Status = 0
            ElseIf Power > MAX_POWER_LEVEL Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Power must be <= {MAX_POWER_LEVEL}")
                Status = 0
            ElseIf (PatternBits < 1) OrElse (PatternBits > &H20) Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Packet length must be 1 - 32")
                Status = 0
            End If
        End If

        If Status = 1 Then
            ' The TransmitType value is passed as its numeric code.
            Status = Global.TestEngine.teRadTxContStart(TestEngine.TestEngineHandle, Channel, Power, Type, PatternBits, Pattern)
            If Status = 1 Then
                If LeTx Then
                    ReportLeChannelFrequency(Channel)
                Else
                    ReportBrEdrChannelFrequency(Channel)
                End If
                mRadStopRequired = True
                ' Records this instance as the running TX test only after the engine confirms the
                ' start.
                mRunningTxTest = Me
            End If
        End If

        Return Status
    End Function

    '*****************************************************************************************************************************************************************'


End Class


''**********************************************************************************************************************************************'
''**********************************************************************************************************************************************'
Public Class RadTxPktStartTest
    Inherits QHciRadioTest

    ''*****************************************************************************************************************************************************************'

    Public Sub New()
        ' Parameters are read by index in PerformTest: channels 1 to 5 are 0 to 4, then payload,
        ' packet type, power, address, hop mode, length and LT address are 5 to 11.
        MyBase.New("PACKET TX")

        Parameters.Add(New TestParameter(String.Format("Channel 1 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 2 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 3 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 4 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 5 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Payload", 4L, TestParameter.eDataType.typeUInt8, GetType(PayloadBitPattern)))
        Parameters.Add(New TestParameter("Packet Type", 15L, TestParameter.eDataType.typeUInt8, GetType(PacketType)))
        Parameters.Add(New TestParameter(String.Format("Power (0-{0})", MAX_POWER_LEVEL), CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("BT Address", &H25B00FF01UL, TestParameter.eDataType.typeBdAddr))
        Parameters.Add(New TestParameter("Hop Channels", 0L, TestParameter.eDataType.typeUInt8, GetType(HopMode)))
        Parameters.Add(New TestParameter("Packet length (bytes)", 339L, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter(String.Format("LT Address (0-{0})", MAX_LTADDR), CLng(DEFAULT_LTADDR), TestParameter.eDataType.typeUInt8))
    End Sub

    '*****************************************************************************************************************************************************************'


    '*****************************************************************************************************************************************************************'
    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer
        ' Channels(4) declares five elements, 0 to 4, one for each channel parameter.
        Dim Channels(4) As Byte
        Dim Power As Byte
        Dim PayloadLen As UInt16
        Dim LtAddress As Byte
        Dim PktType As PacketType
        Dim Payload As Byte
        Dim HopMode As Byte
        Dim BrEdrAddress As String
        Dim ReportFreq As Boolean

        Status = StopIfRequired() ' try new test
        ' ReportFreq starts True and is passed to Validate5ChannelParams together with Channels. A
        ' failed validation only sets Status to 0, so the parameters are still read.
        ReportFreq = True
        If Not Me.Validate5ChannelParams(Channels, ReportFreq) Then Status = 0
        Payload = Parameters(5).Value
        PktType = Parameters(6).Value
        Power = Parameters(7).Value
        ' The address is sent as the first string of its display form rather than as its numeric
        ' value.
        BrEdrAddress = Parameters(8).DisplayForm()(0)
        HopMode = Parameters(9).Value
        PayloadLen = Parameters(10).Value
        LtAddress = Parameters(11).Value

        ' With hop mode 1 no single frequency is reported, even if the validation left ReportFreq
        ' set.
        If HopMode = 1 Then
            ReportFreq = False
        End If

        If Status = 1 Then
            If Power > MAX_POWER_LEVEL Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Power must be <= {MAX_POWER_LEVEL}")
                Status = 0
            ElseIf Not ValidatePktPayloadLen(Parameters(6).DisplayForm()(0), PktType, PayloadLen) Then
                Status = 0
            ElseIf LtAddress > MAX_LTADDR Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: LT Address must be <= {MAX_LTADDR}")
                Status = 0
            End If
        End If


        If Status = 1 Then
            ' The trailing 0 is a fixed last argument to teRadTxPktStart.
            Status = Global.TestEngine.teRadTxPktStart(TestEngine.TestEngineHandle, Channels, Payload, PktType, Power, BrEdrAddress, HopMode, PayloadLen, LtAddress, 0)
            If Status = 1 Then
                mRadStopRequired = True
                If ReportFreq Then
                    ' Only the first channel's frequency is reported.
                    ReportBrEdrChannelFrequency(Channels(0))
                End If
                mRunningTxTest = Me
            End If
        End If

        Return Status
    End Function
End Class

''**********************************************************************************************************************************************'
''**********************************************************************************************************************************************'
Public Class RadRxPktStartTest
    Inherits QHciRadioTest

    ''' <summary>
    ''' Fields kept from PerformTest for the periodic statistics calls.
    ''' </summary>
    Private mReportIntervalSecs As Byte
    Private mHopMode As HopMode
    ''' <summary>
    ''' Set through Validate5ChannelParams and forced False for all-channel hopping;
    ''' PerformContinuousTest uses it to pick the statistics mode.
    ''' </summary>
    Private mSameChannel As Boolean
    ''' <summary>
    ''' A value of 0 means no packet limit: the test then runs until it is stopped from outside. Any
    ''' other value stops the radio once that many packets have been received.
    ''' </summary>
    Private mPacketLimit As UInt16

    Public Sub New()
        MyBase.New("PACKET RX")

        ' Parameters are read by index: channels are 0 to 4, then payload, packet type, address,
        ' hop mode, length, LT address, packet count and interval are 5 to 12. This class has no
        ' power parameter, so its indices differ from the packet TX test.
        ContinuousEnabled = True
        Parameters.Add(New TestParameter(String.Format("Channel 1 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 2 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 3 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 4 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter(String.Format("Channel 5 (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Payload", 4L, TestParameter.eDataType.typeUInt8, GetType(PayloadBitPattern)))
        Parameters.Add(New TestParameter("Packet Type", 15L, TestParameter.eDataType.typeUInt8, GetType(PacketType)))
        Parameters.Add(New TestParameter("BT Address", &H25B00FF01UL, TestParameter.eDataType.typeBdAddr))
        Parameters.Add(New TestParameter("Hop Channels", 0L, TestParameter.eDataType.typeUInt8, GetType(HopMode)))
        Parameters.Add(New TestParameter("Packet length (bytes)", 339L, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter(String.Format("LT Address (0-{0})", MAX_LTADDR), CLng(DEFAULT_LTADDR), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Packet count", 0L, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Report interval (s)", 1L, TestParameter.eDataType.typeUInt8))
    End Sub

    ''*****************************************************************************************************************************************************************'


    '*****************************************************************************************************************************************************************'
    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer
        Dim Payload As Byte
        Dim PktType As PacketType
        Dim BrEdrAddress As String
        Dim PayloadLen As UInt16
        Dim LtAddress As Byte

        Status = StopIfRequired() ' try new test
        ' Counters are reset before starting, so the packet limit check counts only packets from
        ' this run.
        ResetRxCounters()
        If Not Me.Validate5ChannelParams(mChannels, mSameChannel) Then Status = 0
        Payload = Parameters(5).Value
        PktType = Parameters(6).Value
        BrEdrAddress = Parameters(7).DisplayForm()(0)
        mHopMode = Parameters(8).Value
        PayloadLen = Parameters(9).Value
        LtAddress = Parameters(10).Value
        mPacketLimit = Parameters(11).Value
        mReportIntervalSecs = Parameters(12).Value

        ' All-channel hopping overrides whatever the channel validation decided about using the
        ' same channel.
        If mHopMode = HopMode.ALL_CHANNELS Then
            mSameChannel = False
        End If

        If Status = 1 Then
            If Not ValidatePktPayloadLen(Parameters(6).DisplayForm()(0), PktType, PayloadLen) Then
                Status = 0
            ElseIf LtAddress > MAX_LTADDR Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: LT Address must be <= {MAX_LTADDR}")
                Status = 0
            End If
        End If

        If Status = 1 Then
            ' The packet limit is sent in a separate configuration call first; if it fails, the
            ' receive start is skipped and Status carries the failure.
            Status = Global.TestEngine.teRadRxPktCfg(TestEngine.TestEngineHandle, mPacketLimit)
            If Not Status = 1 Then mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: teRadRxPktCfg FAILED")
        End If

        If Status = 1 Then
            ' The trailing 0 is a fixed last argument to teRadRxPktStart.
            Status = Global.TestEngine.teRadRxPktStart(TestEngine.TestEngineHandle, mChannels, Payload, PktType, BrEdrAddress, mHopMode, PayloadLen, LtAddress, 0)
            If Status = 1 Then
                ContinuousEnabled = True
                QHciRadioTest.mRadStopRequired = True
                ' A frequency is reported only when all five channels are treated as the same one,
                ' using Channels(0).
                If mSameChannel Then
                    ReportBrEdrChannelFrequency(mChannels(0))
                End If
            End If
        End If

        Return Status
    End Function

    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return (mReportIntervalSecs * 1000)
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        Dim RxMode As StatsMode
        Dim Status As Integer

        ' Mode selection: same channel gives SPECIFIED_HOP_CHANNELS_SAME; otherwise hop mode 0
        ' gives SPECIFIED_HOP_CHANNELS_DIFFERENT and any other hop mode gives
        ' ALL_CHANNELS_HOPPING.
        If mSameChannel Then
            RxMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME ' same channel
        Else
            If mHopMode = 0 Then
                RxMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT
            Else
                RxMode = StatsMode.ALL_CHANNELS_HOPPING
            End If
        End If

        Status = GetRxStats(RxMode)
        If Status = 1 Then
            ' Example: with a limit of 100, the first poll whose total across all channels is 100
            ' or more stops the radio. With a limit of 0, this branch never runs.
            If (mPacketLimit > 0) AndAlso (mTotalPktsRxdAllChannels >= mPacketLimit) Then
                Status = Global.TestEngine.teRadStop(TestEngine.TestEngineHandle)
                If Status = 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, $"{Me.Name} stopped")
                    ' Cleared only when the stop succeeds, so a failed stop still leaves
                    ' StopIfRequired to try again on the next test.
                    QHciRadioTest.mRadStopRequired = False
                Else
                    mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Failed to stop {Me.Name}")
                End If
                ' Polling ends whether or not the stop succeeded, and the returned Status is the
                ' one from teRadStop.
                ContinuousEnabled = False
            End If
        Else
            mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Failed to get RX stats")
            ContinuousEnabled = False
        End If

        Return Status
    End Function
End Class


''**********************************************************************************************************************************************'
''**********************************************************************************************************************************************'
Public Class RadQhsStartTest
    Inherits QHciRadioTest

#Region "Constants"
    ' Default LE channel selected to be non-QHS because channel 0, 12 and 39
    ' are blacklisted in most end user scenario.
    Private Const DEFAULT_LE_CHANNEL As Byte = &H13 ' 19
    ''' <summary>
    ''' Upper bound checked in PerformTest and also shown in the parameter label and used as the
    ''' default length.
    ''' </summary>
    Private Const MAX_PAYLOAD_LEN As UInt16 = &H3FF ' 1023
#End Region

    '*****************************************************************************************************************************************************************'
#Region "Constructor"

    ''' <summary>
    ''' PHY rate codes passed unchanged to teRadQhsStart.
    ''' </summary>
    Private Enum PhyRate As Integer
        <Description("QHS 2 Mbps")> QHS2P = &H6
        <Description("QHS 3 Mbps")> QHS3P = &H7
        <Description("QHS 4 Mbps")> QHS4P = &H8
        <Description("QHS 5 Mbps")> QHS5P = &H9
        <Description("QHS 6 Mbps")> QHS6P = &HA
    End Enum

    ''' <summary>
    ''' TX and RX codes sent to the engine; TX also decides that there is no continuous polling.
    ''' </summary>
    Private Enum TestMode As Integer
        <Description("TX")> [TX] = &H2
        <Description("RX")> [RX] = &H3
    End Enum

    Private mReportIntervalSecs As Byte

    ''' <summary>
    ''' Parameters are read by index in PerformTest in this order, 0 to 7.
    ''' </summary>
    Public Sub New()
        MyBase.New("QHS")

        Parameters.Add(New TestParameter("Test mode", TestMode.TX, TestParameter.eDataType.typeUInt8, GetType(TestMode)))
        Parameters.Add(New TestParameter($"Channel (0-{MAX_LE_CHANNEL})", CLng(DEFAULT_LE_CHANNEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter($"Payload len (0-{MAX_PAYLOAD_LEN})", CLng(MAX_PAYLOAD_LEN), TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Payload", 0L, TestParameter.eDataType.typeUInt8, GetType(BleRadioTest.BitPattern)))
        Parameters.Add(New TestParameter("PHY rate", PhyRate.QHS2P, TestParameter.eDataType.typeUInt8, GetType(PhyRate)))
        Parameters.Add(New TestParameter($"TX power (0-{MAX_POWER_LEVEL})", CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("TX packet limit", 0L, TestParameter.eDataType.Decimal16))
        Parameters.Add(New TestParameter("Report interval (s)", 1L, TestParameter.eDataType.typeUInt8))

    End Sub

#End Region

    '*****************************************************************************************************************************************************************'


    '*****************************************************************************************************************************************************************'
    Protected Sub WarnIfQhsNotApplicable(aChannel As Byte)

        ' Only logs a warning for channels 0, 12 and 39 (&H0, &HC, &H27); the test still runs on
        ' them.
        Select Case aChannel
            Case &H0, &HC, &H27
                mReporter.Report(IReporter.ReportWindows.LOG, "WARNING: QHS is not supported for channels 0, 12 and 39 in end user scenarios. Therefore, product certification testing should not be performed with QHS on these channels.")
        End Select
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer
        Dim TestMode As TestMode
        Dim PhyRate As PhyRate
        Dim Payload As BleRadioTest.BitPattern
        Dim PayloadLen As UInt16
        Dim Power As Byte
        Dim PacketLimit As UInt16

        Status = StopIfRequired()
        ResetRxCounters()
        TestMode = Parameters(0).Value
        ' The single QHS channel is kept in mChannels(0), which is then used for validation, the
        ' start call and the frequency report.
        mChannels(0) = Parameters(1).Value
        PayloadLen = Parameters(2).Value
        Payload = Parameters(3).Value
        PhyRate = Parameters(4).Value
        Power = Parameters(5).Value
        PacketLimit = Parameters(6).Value
        mReportIntervalSecs = Parameters(7).Value

        If Status = 1 Then
            ' Checks stop at the first failure: channel, then payload length, then power. The
            ' length parameter is 16-bit, so values above 1023 can be entered and are rejected
            ' here.
            If mChannels(0) > MAX_LE_CHANNEL Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Channel must be <= {MAX_LE_CHANNEL}")
                Status = 0
            ElseIf PayloadLen > MAX_PAYLOAD_LEN Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Payload length must be <= {MAX_PAYLOAD_LEN}")
                Status = 0
            ElseIf Power > MAX_POWER_LEVEL Then
                mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: TX power must be <= {MAX_POWER_LEVEL}")
                Status = 0
            End If
        End If

        If Status = 1 Then
            ' The warning comes after validation, so it is logged only for a channel that passed
            ' the range check.
            WarnIfQhsNotApplicable(mChannels(0))
            ' The five trailing arguments are fixed values, and the packet limit goes straight to
            ' the engine, unlike the packet RX test, which enforces its own limit.
            Status = Global.TestEngine.teRadQhsStart(TestEngine.TestEngineHandle, TestMode, mChannels(0), PayloadLen, Payload, PhyRate, Power, PacketLimit, 0, 0, 1, 0, Nothing)
            If Status = 1 Then
                mRadStopRequired = True
                ReportLeChannelFrequency(mChannels(0))
                ' TX mode disables polling and records this instance as the running TX test. RX
                ' mode enables polling and clears mRunningTxTest, because no transmitter is
                ' running.
                If TestMode = TestMode.TX Then
                    ContinuousEnabled = False
                    QHciRadioTest.mRunningTxTest = Me
                Else
                    ContinuousEnabled = True
                    QHciRadioTest.mRunningTxTest = Nothing
                End If
            End If
        End If

        Return Status
    End Function
    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return (mReportIntervalSecs * 1000)
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        Dim Status As Integer

        ' RX statistics are read in single-channel mode, because QHS uses only mChannels(0). There
        ' is no packet limit stop here, and only a failed read ends polling.
        Status = GetRxStats(StatsMode.SINGLE_CHANNEL)
        If Status <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, $"ERROR: Failed to get RX stats")
            ContinuousEnabled = False
        End If

        Return Status
    End Function

End Class
