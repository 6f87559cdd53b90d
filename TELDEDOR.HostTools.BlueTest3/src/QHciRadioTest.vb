' Provides a common base for classic HCI radio tests that drive the test engine through teRad
' calls. Throughout, an engine status of 1 means success. Derived tests call StopIfRequired before
' starting a new radio operation. mRadStopRequired and mRunningTxTest are Shared, so a stop or
' start by any test changes the state every instance sees. GetRxStats adds each engine snapshot
' into per-channel totals, which only ResetRxCounters (called from Reset) clears. It then shows
' either a detailed listing or a compact BER view, depending on the reporter's active window.
Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports System.ComponentModel

Public MustInherit Class QHciRadioTest
    Inherits Test

    ''' <summary>
    ''' The values are not contiguous, so code must use the named members or their numeric values
    ''' rather than treating them as positions.
    ''' </summary>
    Protected Enum PacketType
        <Description("NULL")> NULL = &H0
        <Description("POLL")> POLL = &H1
        <Description("FHS")> FHS = &H2
        <Description("DM1")> DM1 = &H3
        <Description("DH1")> DH1 = &H4
        <Description("HV1")> HV1 = &H5
        <Description("HV2")> HV2 = &H6
        <Description("HV3")> HV3 = &H7
        <Description("DV")> DV = &H8
        <Description("AUX1")> AUX1 = &H9
        <Description("DM3")> DM3 = &HA
        <Description("DH3")> DH3 = &HB
        <Description("DM5")> DM5 = &HE
        <Description("DH5")> DH5 = &HF
        <Description("EV3")> EV3 = &H17
        <Description("EV4")> EV4 = &H1C
        <Description("EV5")> EV5 = &H1D
        <Description("2-DH1")> TWO_DH1 = &H24
        <Description("3-DH1")> THREE_DH1 = &H28
        <Description("2-DH3")> TWO_DH3 = &H2A
        <Description("3-DH3")> THREE_DH3 = &H2B
        <Description("2-DH5")> TWO_DH5 = &H2E
        <Description("3-DH5")> THREE_DH5 = &H2F
        <Description("2-EV3")> TWO_EV3 = &H36
        <Description("3-EV3")> THREE_EV3 = &H37
        <Description("2-EV5")> TWO_EV5 = &H3C
        <Description("3-EV5")> THREE_EV5 = &H3D
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0 to 4 in declaration order, so reordering them changes the
    ''' numbers they carry.
    ''' </summary>
    Protected Enum PayloadBitPattern
        <Description("All zeros")> ALL_ZEROS
        <Description("All ones")> ALL_ONES
        <Description("Alternating bit")> ALTERNATING_BIT
        <Description("Alternating nibble")> ALTERNATING_NIBBLE
        <Description("Pseudo-random")> PSEUDO_RANDOM
    End Enum

    ''' <summary>
    ''' By implicit numbering, SPECIFIED_CHANNELS is 0 and ALL_CHANNELS is 1.
    ''' </summary>
    Protected Enum HopMode
        <Description("Specified 5")> SPECIFIED_CHANNELS
        <Description("All")> ALL_CHANNELS
    End Enum

    ' HCI specifies the lowest BR/EDR (classic) channel occurs at 2402MHz
    Protected Const CHANNEL_0_FREQ_MHZ As UShort = 2402                      ' Specified by HCI (EDR Spec Vol. 2, Part E, Section 7.1.2)
    ''' <summary>
    ''' The channel limits are hex: &amp;H4E is 78, which matches the k=0..78 range in
    ''' GetBrEdrChannelFrequencyMhz, and the LE limit &amp;H27 is 39.
    ''' </summary>
    Protected Const MAX_BREDR_CHANNEL As Byte = &H4E
    Protected Const MAX_LE_CHANNEL As Byte = &H27
    Protected Const DEFAULT_BREDR_CHANNEL As Byte = &H27
    ''' <summary>
    ''' Power levels run from 0 to 11 (&amp;HB). RadTxCwStartTest offers 6 as its default.
    ''' </summary>
    Protected Const MAX_POWER_LEVEL As Byte = &HB
    Protected Const DEFAULT_POWER_LEVEL As Byte = &H6
    Protected Const MAX_LTADDR As Byte = &H7
    Protected Const DEFAULT_LTADDR As Byte = &H1
    ''' <summary>
    ''' MAX_HOP_CHANNELS sizes mChannels, every per-channel accumulator and the arrays handed to
    ''' teRadRxGetStats. GetRxStats loops over exactly this many slots.
    ''' </summary>
    Protected Const MAX_HOP_CHANNELS As Integer = 5
    Protected Const MAX_QHS_PAYLOAD_LEN As UShort = 1023
    Protected Const MAX_LE_PAYLOAD_LEN As UShort = 255

    ''' <summary>
    ''' GetRxStats reads this only for its channel headings, where index 0 labels single-channel and
    ''' same-channel reports. Validate5ChannelParams can fill it when it is passed as aChannels.
    ''' </summary>
    Protected mChannels As Byte() = New Byte(MAX_HOP_CHANNELS - 1) {}  ' Store the specified 5 channels.

    ''' <summary>
    ''' Chooses how GetRxStats treats the five slots: slot 0 only, all five pooled, all five listed
    ''' separately, or slot 0 labelled as all channels.
    ''' </summary>
    Protected Enum StatsMode
        SINGLE_CHANNEL
        SPECIFIED_HOP_CHANNELS_SAME
        SPECIFIED_HOP_CHANNELS_DIFFERENT
        ALL_CHANNELS_HOPPING
    End Enum

    ' Start of DUT statistics
    Protected mPerChannelPktsRxd() As ULong = New ULong(MAX_HOP_CHANNELS - 1) {}
    Protected mPerChannelAccessErrs() As ULong = New ULong(MAX_HOP_CHANNELS - 1) {}
    Protected mPerChannelHecErrs() As ULong = New ULong(MAX_HOP_CHANNELS - 1) {}
    Protected mPerChannelCrcErrs() As ULong = New ULong(MAX_HOP_CHANNELS - 1) {}
    Protected mPerChannelBitErrs() As ULong = New ULong(MAX_HOP_CHANNELS - 1) {}
    ''' <summary>
    ''' Sums packets over all five slots since the last ResetRxCounters, whatever StatsMode is used.
    ''' </summary>
    Protected mTotalPktsRxdAllChannels As ULong

    ''' <summary>
    ''' Zeroes the running totals that GetRxStats adds to. Reset calls this so each new run starts
    ''' its totals from zero.
    ''' </summary>
    Protected Sub ResetRxCounters()
        Dim i As Integer

        For i = 0 To MAX_HOP_CHANNELS - 1
            mPerChannelPktsRxd(i) = 0
            mPerChannelAccessErrs(i) = 0
            mPerChannelHecErrs(i) = 0
            mPerChannelCrcErrs(i) = 0
            mPerChannelBitErrs(i) = 0
        Next
        mTotalPktsRxdAllChannels = 0
    End Sub

    ''' <summary>
    ''' Reads one statistics snapshot from the engine, adds it to the running per-channel totals,
    ''' then formats it. If the status is not 1, nothing is accumulated or reported and that status
    ''' is returned unchanged. The plain lines show this snapshot; the "Total" lines show everything
    ''' accumulated since the last ResetRxCounters.
    ''' </summary>
    Protected Function GetRxStats( _
        ByVal aMode As StatsMode) As Integer

        Dim Status As Integer
        Dim LoopIdx As Integer
        Dim PktLen As UShort
        Dim RxdPackets(MAX_HOP_CHANNELS - 1) As UInteger
        Dim RxdAccErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim RxdHecErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim RxdCrcErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim RxdBitErrs(MAX_HOP_CHANNELS - 1) As UInteger
        Dim RxdRssi(MAX_HOP_CHANNELS - 1) As Short
        Dim DutClockOffset As UInteger

        Dim OverallRxPackets As ULong
        Dim OverallRxAccErrs As ULong
        Dim OverallRxHecErrs As ULong
        Dim OverallRxCrcErrs As ULong
        Dim OverallRxBitErrs As ULong
        Dim RssiTotal As Integer
        Dim AverageRssi As Short
        Dim TotalRxPackets As ULong
        Dim TotalRxAccErrs As ULong
        Dim TotalRxHecErrs As ULong
        Dim TotalRxCrcErrs As ULong
        Dim TotalRxBitErrs As ULong
        Dim Results As String
        Dim SummaryTxt As String
        Dim PacketsTxt As String
        Dim AccessCodeErrsTxt As String
        Dim HecErrsTxt As String
        Dim CrcErrsTxt As String
        Dim BitErrsTxt As String
        Dim RssiTxt As String
        Dim TotalAccessCodeErrsTxt As String
        Dim TotalHecErrsTxt As String
        Dim TotalCrcErrsTxt As String
        Dim BerTxt As String

        Status = Global.TestEngine.teRadRxGetStats(TestEngine.TestEngineHandle, _
                                 PktLen, _
                                 RxdPackets, _
                                 RxdAccErrs, _
                                 RxdHecErrs, _
                                 RxdCrcErrs, _
                                 RxdBitErrs, _
                                 RxdRssi, _
                                 DutClockOffset)

        If (Status = 1) Then

            ' Accumulate all the stats for this Rx period
            For LoopIdx = 0 To (MAX_HOP_CHANNELS - 1)
                ' These sums persist across calls and grow each Rx period until ResetRxCounters
                ' runs. Each UInteger snapshot widens into ULong without loss.
                mPerChannelPktsRxd(LoopIdx) += RxdPackets(LoopIdx)
                mPerChannelAccessErrs(LoopIdx) += RxdAccErrs(LoopIdx)
                mPerChannelHecErrs(LoopIdx) += RxdHecErrs(LoopIdx)
                mPerChannelCrcErrs(LoopIdx) += RxdCrcErrs(LoopIdx)
                mPerChannelBitErrs(LoopIdx) += RxdBitErrs(LoopIdx)
                mTotalPktsRxdAllChannels += RxdPackets(LoopIdx)
            Next

            ' When all five hop channels are the same, the slots are pooled into one figure:
            ' counts are summed and RSSI is averaged.
            If (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME) Then

                For LoopIdx = 0 To (MAX_HOP_CHANNELS - 1)
                    OverallRxPackets += RxdPackets(LoopIdx)
                    OverallRxAccErrs += RxdAccErrs(LoopIdx)
                    OverallRxHecErrs += RxdHecErrs(LoopIdx)
                    OverallRxCrcErrs += RxdCrcErrs(LoopIdx)
                    OverallRxBitErrs += RxdBitErrs(LoopIdx)
                    RssiTotal += RxdRssi(LoopIdx)
                    ' Accumulate all the stats for this entire test
                    TotalRxPackets += mPerChannelPktsRxd(LoopIdx)
                    TotalRxAccErrs += mPerChannelAccessErrs(LoopIdx)
                    TotalRxHecErrs += mPerChannelHecErrs(LoopIdx)
                    TotalRxCrcErrs += mPerChannelCrcErrs(LoopIdx)
                    TotalRxBitErrs += mPerChannelBitErrs(LoopIdx)
                Next
                ' The / operator yields a Double, and CShort rounds to nearest with ties to even.
                ' For example, RSSI values -60, -61, -62, -60, -61 total -304, giving -60.8 and an
                ' average of -61.
                AverageRssi = CShort(RssiTotal / MAX_HOP_CHANNELS)

                SummaryTxt = OverallRxPackets.ToString()
                AccessCodeErrsTxt = OverallRxAccErrs.ToString()
                HecErrsTxt = OverallRxHecErrs.ToString()
                CrcErrsTxt = OverallRxCrcErrs.ToString()
                BitErrsTxt = OverallRxBitErrs.ToString()
                RssiTxt = AverageRssi.ToString()
                PacketsTxt = TotalRxPackets.ToString()
                TotalAccessCodeErrsTxt = TotalRxAccErrs.ToString()
                TotalHecErrsTxt = TotalRxHecErrs.ToString()
                TotalCrcErrsTxt = TotalRxCrcErrs.ToString()
                BerTxt = TotalRxBitErrs.ToString()

            ElseIf (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                ' String.Join lists all five slots in order, for example "12,0,7,3,9", lining up
                ' with the channel list printed from mChannels.
                SummaryTxt = String.Join(",", RxdPackets)
                AccessCodeErrsTxt = String.Join(",", RxdAccErrs)
                HecErrsTxt = String.Join(",", RxdHecErrs)
                CrcErrsTxt = String.Join(",", RxdCrcErrs)
                BitErrsTxt = String.Join(",", RxdBitErrs)
                RssiTxt = String.Join(",", RxdRssi)
                PacketsTxt = String.Join(",", mPerChannelPktsRxd)
                TotalAccessCodeErrsTxt = String.Join(",", mPerChannelAccessErrs)
                TotalHecErrsTxt = String.Join(",", mPerChannelHecErrs)
                TotalCrcErrsTxt = String.Join(",", mPerChannelCrcErrs)
                BerTxt = String.Join(",", mPerChannelBitErrs)

            Else
                ' Report the same info for all other cases
                SummaryTxt = RxdPackets(0).ToString()
                AccessCodeErrsTxt = RxdAccErrs(0).ToString()
                HecErrsTxt = RxdHecErrs(0).ToString()
                CrcErrsTxt = RxdCrcErrs(0).ToString()
                BitErrsTxt = RxdBitErrs(0).ToString()
                RssiTxt = RxdRssi(0).ToString()
                ' SINGLE_CHANNEL and ALL_CHANNELS_HOPPING take the totals from slot 0 alone as
                ' well, even though all five slots were accumulated above.
                PacketsTxt = mPerChannelPktsRxd(0).ToString()
                TotalAccessCodeErrsTxt = mPerChannelAccessErrs(0).ToString()
                TotalHecErrsTxt = mPerChannelHecErrs(0).ToString()
                TotalCrcErrsTxt = mPerChannelCrcErrs(0).ToString()
                BerTxt = mPerChannelBitErrs(0).ToString()

            End If

            ' When RESULTS is active, the full listing goes to the default report window. Any
            ' other active window gets the compact view in TEST_SPECIFIC, which is cleared first
            ' so each call replaces the previous block.
            If (mReporter.ActiveReportWindow = IReporter.ReportWindows.RESULTS) Then
                ' When used in detailed descriptive mode, this test has lots of stats
                If (aMode = StatsMode.ALL_CHANNELS_HOPPING) Then
                    ' The heading follows the formatting branch. mChannels(0) labels both
                    ' SINGLE_CHANNEL and SPECIFIED_HOP_CHANNELS_SAME, since in the latter all five
                    ' entries are equal.
                    mReporter.Report(, String.Format("{0,-26}{1}", "Channels: ", "ALL"))
                ElseIf (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                    mReporter.Report(, String.Format("{0,-26}{1}", "Channels: ", String.Join(",", mChannels)))
                Else
                    mReporter.Report(, String.Format("{0,-26}{1}", "Channel: ", mChannels(0)))
                End If

                mReporter.Report(, "----------------------------------------------------------------------")
                ' {0,-26} left-aligns each label in a 26-character column so the values line up
                ' underneath each other.
                mReporter.Report(, String.Format("{0,-26}{1}", "Packets received: ", SummaryTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Access code errors: ", AccessCodeErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "HEC errors: ", HecErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "CRC errors: ", CrcErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Bit errors:", BitErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "RSSI (dBm): ", RssiTxt))
                mReporter.Report(, "----------------------------------------------------------------------")
                mReporter.Report(, String.Format("{0,-26}{1}", "Total Packets received: ", PacketsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Total Access code errors: ", TotalAccessCodeErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Total HEC errors: ", TotalHecErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Total CRC errors: ", TotalCrcErrsTxt))
                mReporter.Report(, String.Format("{0,-26}{1}", "Total Bit errors:", BerTxt))
                mReporter.Report(, "======================================================================")

            Else
                ' Assume the STATUS window is the active window when we go in here...
                ' In this case, we're in burst display mode, so update the
                ' status window by clearing it first and remove the packets
                ' received values.  If two or more DUTs are under test,
                ' the Packets Received values for all devices are updated
                ' together.

                Dim BerResults(MAX_HOP_CHANNELS - 1) As String
                ' With a zero packet length, no BER is computed and every BerResults entry stays
                ' Nothing. String.Format and String.Join show Nothing as empty text.
                If (PktLen > 0) Then
                    Dim LoopIdx2 As Integer
                    If (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_SAME) Then
                        If (OverallRxPackets > 0) Then
                            ' BER percent is bit errors divided by (payload bytes × 8 × packets),
                            ' times 100. For example, 216 bit errors over 1000 packets of 27 bytes
                            ' gives 216 / 216000 × 100, shown as 0.10.
                            BerResults(0) = String.Format("{0:f2}", CDbl(OverallRxBitErrs) / CDbl(PktLen * 8 * OverallRxPackets) * 100)
                        Else
                            ' Zero packets would make the divisor zero, so the text NAN is shown
                            ' instead.
                            BerResults(0) = "NAN"
                        End If
                    Else
                        For LoopIdx2 = 0 To (MAX_HOP_CHANNELS - 1)
                            If (RxdPackets(LoopIdx2) > 0) Then
                                BerResults(LoopIdx2) = String.Format("{0:f2}", CDbl(RxdBitErrs(LoopIdx2)) / CDbl(PktLen * 8 * RxdPackets(LoopIdx2)) * 100)
                            Else
                                BerResults(LoopIdx2) = "NAN"
                            End If
                            ' SINGLE_CHANNEL and ALL_CHANNELS_HOPPING stop after slot 0, so only
                            ' SPECIFIED_HOP_CHANNELS_DIFFERENT fills all five entries.
                            If (aMode = StatsMode.ALL_CHANNELS_HOPPING) Then
                                Exit For
                            ElseIf (aMode = StatsMode.SINGLE_CHANNEL) Then
                                Exit For
                            End If
                        Next
                    End If
                End If

                ' Only the DIFFERENT mode shows five comma-separated BER values. The other modes
                ' show just the entry at index 0.
                If (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                    Results = String.Join(",", BerResults)
                Else
                    Results = BerResults(0)
                End If

                mReporter.Clear(IReporter.ReportWindows.TEST_SPECIFIC)
                ' The compact view uses a 23-character label column, narrower than the 26 used in
                ' the RESULTS listing.
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Packet length (bytes): ", PktLen))

                If (aMode = StatsMode.ALL_CHANNELS_HOPPING) Then
                    mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Channels: ", "ALL"))
                ElseIf (aMode = StatsMode.SPECIFIED_HOP_CHANNELS_DIFFERENT) Then
                    mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Channels: ", String.Join(",", mChannels)))
                Else
                    mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Channel: ", mChannels(0)))
                End If

                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "----------------------------------------------------------------------")
                ' Update the status BER results in percentage.
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "BER (%):", Results))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Packets received: ", SummaryTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Access code errors: ", AccessCodeErrsTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "HEC errors: ", HecErrsTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "CRC errors: ", CrcErrsTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Bit errors:", BitErrsTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "RSSI (dBm): ", RssiTxt))
                mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "======================================================================")
            End If
        End If

        Return Status

    End Function

    ''' <summary>
    ''' Calls teRadStop only while the shared flag marks a radio operation as possibly active;
    ''' otherwise it returns 1 without touching the engine. On success it clears the flag and the
    ''' running-test reference for every instance. On failure it logs an error and leaves both set,
    ''' so the next call tries the stop again.
    ''' </summary>
    Protected Function StopIfRequired() As Integer
        Dim Status As Integer = 1

        If (mRadStopRequired) Then

            Status = Global.TestEngine.teRadStop(TestEngine.TestEngineHandle)
            If (Status = 1) Then
                mRadStopRequired = False
                mRunningTxTest = Nothing
            Else
                mReporter.Report(IReporter.ReportWindows.LOG, "ERROR: Failed to stop radio test")
            End If

        End If

        Return Status
    End Function

    ''' <summary>
    ''' For example, channel 10 maps to 2412 MHz. RadTxCwStartTest checks the channel against
    ''' MAX_BREDR_CHANNEL before it reports this frequency.
    ''' </summary>
    Protected Function GetBrEdrChannelFrequencyMhz(ByVal aChannel As Byte) As UShort
        ' HCI (EDR Spec Vol. 2, Part E, Section 7.1.2) defines the BR/EDR channel to
        ' frequency mapping as:
        ' F=2402 + k MHz, k=0..78
        Return CUShort(CHANNEL_0_FREQ_MHZ + aChannel)
    End Function

    Protected Sub ReportBrEdrChannelFrequency(ByVal aChannel As Byte)

        mReporter.Report(, String.Format("Channel frequency = {0}MHz", GetBrEdrChannelFrequencyMhz(aChannel)))

    End Sub

    ''' <summary>
    ''' For example, channel 39 gives 2402 + 78 = 2480 MHz. aChannel * 2 is computed as an Integer
    ''' before CUShort, so any Byte value fits.
    ''' </summary>
    Protected Function GetLeChannelFrequencyMhz(ByVal aChannel As Byte) As UShort
        ' The LE channel to frequency mapping is:
        ' F=2402 + 2k MHz, where k is the channel number
        Return CUShort(CHANNEL_0_FREQ_MHZ + CUShort(aChannel * 2))
    End Function

    Protected Sub ReportLeChannelFrequency(ByVal aChannel As Byte)

        mReporter.Report(, String.Format("Channel frequency = {0}MHz", GetLeChannelFrequencyMhz(aChannel)))

    End Sub

    ''' <summary>
    ''' Copies Parameters(0) to Parameters(4) into aChannels. A test using this must therefore
    ''' declare its five channel parameters first and pass an array of at least five elements. It
    ''' logs and returns False at the first channel above 78, leaving later entries unchanged.
    ''' aSameChannel stays True only if every entry read equals the one before it: 5,5,5,5,5 gives
    ''' True, but 5,5,6,5,5 gives False.
    ''' </summary>
    Protected Function Validate5ChannelParams( _
        ByRef aChannels() As Byte, _
        ByRef aSameChannel As Boolean) As Boolean

        Dim Status As Boolean = True

        ' Check if all 5 channels selected are the same
        aSameChannel = True

        Dim LoopIdx As Integer
        For LoopIdx = 0 To 4
            aChannels(LoopIdx) = CByte(Parameters(LoopIdx).Value)
            If (aChannels(LoopIdx) > MAX_BREDR_CHANNEL) Then
                mReporter.Report(IReporter.ReportWindows.LOG, _
                                 String.Format("ERROR: Channels must be <= {0}", MAX_BREDR_CHANNEL))
                Status = False
                Exit For
            End If

            ' Comparing neighbours is enough: if no adjacent pair differs, all the entries read
            ' are equal.
            If ((LoopIdx > 0) AndAlso (aChannels(LoopIdx) <> aChannels(LoopIdx - 1))) Then
                aSameChannel = False
            End If

        Next LoopIdx

        Return Status
    End Function

    ''' <summary>
    ''' Asks the engine for the largest payload allowed for aPktTypeId, and treats a non-1 status as
    ''' an unknown type. aPktTypeName appears only in the error text. Returns True only when the
    ''' type is known and aPayloadBytes does not exceed the maximum; a payload exactly at the
    ''' maximum is accepted.
    ''' </summary>
    Protected Function ValidatePktPayloadLen( _
        ByVal aPktTypeName As String, _
        ByVal aPktTypeId As Byte, _
        ByVal aPayloadBytes As UShort) _
        As Boolean

        Dim Status As Boolean = False
        Dim MaxPayloadLen As UShort

        If (Global.TestEngine.teRadGetMaxPayloadLen(aPktTypeId, MaxPayloadLen) <> 1) Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Packet type {0} is unknown", aPktTypeId))
        ElseIf (aPayloadBytes > MaxPayloadLen) Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Payload bytes must be <= {0} for packet type {1}", MaxPayloadLen, aPktTypeName))
        Else
            Status = True
        End If

        Return Status
    End Function

    ''' <summary>
    ''' Marks a stop as required, so the next StopIfRequired from any test calls teRadStop even if
    ''' no start was recorded. Also clears the running-test reference and the receive totals.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()

        mRadStopRequired = True
        mRunningTxTest = Nothing
        ResetRxCounters()

    End Sub

    ''' <summary>
    ''' Creating any instance sets the shared stop flag. The next StopIfRequired from any test
    ''' therefore stops the radio unless a stop has already succeeded.
    ''' </summary>
    Public Sub New(ByVal aName As String)
        MyBase.New(aName)

        mRadStopRequired = True
    End Sub

    ' Only one of the instantiated tests may have non-NULL values for mRunningTxTest and
    ' mRadStopRequired at a time.
    Protected Shared mRunningTxTest As QHciRadioTest = Nothing
    ''' <summary>
    ''' Being Shared, both fields describe one radio across all tests. The False start value is
    ''' replaced by the first constructor to run.
    ''' </summary>
    Protected Shared mRadStopRequired As Boolean = False
End Class
