' Defines the radio test commands that read operator settings from a positional parameter list,
' check their ranges and start radio activity through TestEngine calls. Each PerformTest first
' calls StopIfRequired, validates in an ElseIf chain that logs only the first failure, and calls
' the engine only when every check passes; a result of 1 means success throughout. The enhanced TX
' and RX tests share a base that supplies the limits and the enums offered as parameter choices,
' and both pack hop offset, edge channel count and channel usage into one usage byte. The RX test
' stores settings and zeroes running totals in PerformTest, and GetContinuousTestPeriod and
' PerformContinuousTest then read them to poll statistics and stop at a packet limit. The AFH test
' packs a channel mask into bytes, the LE burst test starts an LE or QHS transmit, and the NVM
' base only holds constants.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface

Imports TestEngine

''' <summary>
''' Abstract base for the enhanced TX and RX tests, holding the shared limits and the enums whose
''' Description text is shown as the parameter choices.
''' </summary>
Public MustInherit Class RadEnhancedTest
  Inherits QHciRadioTest

  ''' <summary>
  ''' Hop offset fills the low four bits of the packed usage byte, so 15 is the largest value that
  ''' does not spill into the edge channel field.
  ''' </summary>
  Protected Const MAX_HOP_OFFSET As Byte = 15
  ''' <summary>
  ''' The edge channel count fills bits 4 and 5 of the usage byte, so 3 is the largest value that
  ''' does not reach the channel usage field.
  ''' </summary>
  Protected Const MAX_EDGE_CHANNELS As Byte = 3

  ''' <summary>
  ''' Channel usage is shifted into bits 6 and 7 of the usage byte; the values 0 to 2 fit there.
  ''' </summary>
  Protected Enum ChannelUsage As Integer
    <Description("All")> ALL = 0
    <Description("Odd channels")> ONLY_ODD
    <Description("Even channels")> ONLY_EVEN
  End Enum

  ''' <summary>
  ''' Numeric codes sent to the radio as the packet type. Codes from 64 (&amp;H40) upward are the LE
  ''' and QHS types, and both enhanced PerformTest methods compare against &amp;H40 to choose the LE
  ''' channel limit and frequency report. The numbering has gaps, for example 12, 13 and 16 to 22
  ''' have no member.
  ''' </summary>
  Protected Enum EnhPacketType As Integer
    <Description("NULL")> NULL = 0
    <Description("POLL")> POLL = 1
    <Description("FHS")> FHS = 2
    <Description("DM1")> DM1 = 3
    <Description("DH1")> DH1 = 4
    <Description("HV1")> HV1 = 5
    <Description("HV2")> HV2 = 6
    <Description("HV3")> HV3 = 7
    <Description("DV")> DV = 8
    <Description("AUX1")> AUX1 = 9
    <Description("DM3")> DM3 = 10
    <Description("DH3")> DH3 = 11
    <Description("DM5")> DM5 = 14
    <Description("DH5")> DH5 = 15
    <Description("EV3")> EV3 = 23
    <Description("EV4")> EV4 = 28
    <Description("EV5")> EV5 = 29
    <Description("2-DH1")> TWO_DH1 = 36
    <Description("3-DH1")> THREE_DH1 = 40
    <Description("2-DH3")> TWO_DH3 = 42
    <Description("3-DH3")> THREE_DH3 = 43
    <Description("2-DH5")> TWO_DH5 = 46
    <Description("3-DH5")> THREE_DH5 = 47
    <Description("2-EV3")> TWO_EV3 = 54
    <Description("3-EV3")> THREE_EV3 = 55
    <Description("2-EV5")> TWO_EV5 = 60
    <Description("3-EV5")> THREE_EV5 = 61
    <Description("LE1M")> LE1M = 64
    <Description("LE2M")> LE2M = 65
    <Description("LE Coded 125k")> LE_CODED_125K = 66
    <Description("LE Coded 500k")> LE_CODED_500K = 67
    <Description("QHS-P2")> QHS_P2 = 82
    <Description("QHS-P3")> QHS_P3 = 83
    <Description("QHS-P4")> QHS_P4 = 84
    <Description("QHS-P5")> QHS_P5 = 85
    <Description("QHS-P6")> QHS_P6 = 86
  End Enum

  ''' <summary>
  ''' Same order and values as PayloadBitPattern in RadLeTxBurstTest, with CUSTOM added as 8.
  ''' </summary>
  Protected Enum EnhPayloadBitPattern As Integer
    <Description("PRBS9")> PSEUDO_RANDOM_BS9 = 0
    <Description("11110000")> ALTERNATING_NIBBLE_11110000
    <Description("10101010")> ALTERNATING_BIT_10101010
    <Description("PRBS15")> PSEUDO_RANDOM_BS15
    <Description("All ones")> ALL_ONES
    <Description("All zeros")> ALL_ZEROS
    <Description("00001111")> ALTERNATING_NIBBLE_00001111
    <Description("01010101")> ALTERNATING_BIT_01010101
    <Description("Custom pattern")> CUSTOM
  End Enum

  ''' <summary>
  ''' In the RX test only BURSTING turns on periodic statistics polling; CONTINUOUS receive gets no
  ''' statistics.
  ''' </summary>
  Protected Enum SignalType As Integer
    <Description("Bursting")> BURSTING = 0
    <Description("Continuous")> CONTINUOUS
  End Enum

  '=========================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=========================================================================
  Protected Sub New(ByRef aName As String)
    MyBase.New(aName)
  End Sub
End Class


''' <summary>
''' Starts an enhanced BR/EDR, LE or QHS transmission in one call and leaves it running until it is
''' stopped.
''' </summary>
Public Class RadTxEnhancedTest
  Inherits RadEnhancedTest

  ''' <summary>
  ''' Returns 1 when the transmission started; 0 on a validation failure, or the result of
  ''' StopIfRequired or teRadTxEnhanced otherwise.
  ''' </summary>
  Public Overrides Function PerformTest() As Integer
    Dim lResult As Integer
    Dim lChannel As Byte
    Dim lTxLength As Byte
    Dim lPayloadLength As UInt16
    Dim lBitPattern As Byte
    Dim lPacketType As UInt32
    Dim lExpectedAcCoordinator As Byte
    Dim lLTAddress As Byte
    Dim lHopOffset As Byte
    Dim lNumEdgeChannels As Byte
    Dim lChannelUsage As Byte
    Dim lHoldMode As String
    Dim lHoldCoarseClock As UInt32
    Dim lPowerIndexLe As Byte
    Dim lPowerIndexBr As Byte

    ' If this is not 1, validation and the engine call are skipped and this value is returned
    ' unchanged.
    lResult = StopIfRequired()
    ' Indices follow the Add order in the constructor, so lTxLength gets the Packet Type code,
    ' lPacketType the access code and lExpectedAcCoordinator the TX type; they reach
    ' teRadTxEnhanced in this positional order.
    lChannel = Parameters.Item(0).Value
    lTxLength = Parameters.Item(1).Value
    lPayloadLength = Parameters.Item(2).Value
    lBitPattern = Parameters.Item(3).Value
    lPacketType = Parameters.Item(4).Value
    lExpectedAcCoordinator = Parameters.Item(5).Value
    lLTAddress = Parameters.Item(6).Value
    lHopOffset = Parameters.Item(7).Value
    lNumEdgeChannels = Parameters.Item(8).Value
    lChannelUsage = Parameters.Item(9).Value
    ' Hold mode is passed as its display form, a string, not as a numeric value.
    lHoldMode = Parameters.Item(10).DisplayForm(0)
    lHoldCoarseClock = Parameters.Item(11).Value
    lPowerIndexLe = Parameters.Item(12).Value
    lPowerIndexBr = Parameters.Item(13).Value

    ' Example: DH1 is 4, so lIsLe is False; LE2M is 65 and QHS_P2 is 82, so both give True.
    Dim lIsLe As Boolean = lTxLength >= &H40

    ' ElseIf chain: only the first failing check is logged. An LE channel that passes the LE limit
    ' must still pass the BR/EDR limit in the next branch.
    If lResult = 1 Then
      If lIsLe AndAlso lChannel > MAX_LE_CHANNEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel must be <= {0} for LE/QHS TX", MAX_LE_CHANNEL))
        lResult = 0
      ElseIf lChannel > MAX_BREDR_CHANNEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel must be <= {0} for BR/EDR TX", MAX_BREDR_CHANNEL))
        lResult = 0
      ElseIf Not ValidatePktPayloadLen(Parameters.Item(1).DisplayForm(0), lTxLength, lPayloadLength) Then
        lResult = 0
      ElseIf lHopOffset > MAX_HOP_OFFSET Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Hop offset must be <= {0}", MAX_HOP_OFFSET))
        lResult = 0
      ElseIf lNumEdgeChannels > MAX_EDGE_CHANNELS Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Edge channels to remove must be <= {0}", MAX_EDGE_CHANNELS))
        lResult = 0
      ElseIf lLTAddress > MAX_LTADDR Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: LT Address must be <= {0}", MAX_LTADDR))
        lResult = 0
      ElseIf lPowerIndexBr > MAX_POWER_LEVEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Power must be <= {0}", MAX_POWER_LEVEL))
        lResult = 0
      End If
    End If

    If lResult = 1 Then

      ' Packs usage as bits 0-3 hop offset, 4-5 edge channels, 6-7 channel usage. Example: offset
      ' 5, 2 edge channels, ONLY_EVEN (2) gives 5 Or 32 Or 128 = 165 (&HA5). The range checks
      ' above keep the fields from overlapping.
      Dim lEnhUsage As Byte = lHopOffset Or (lNumEdgeChannels << 4) Or (lChannelUsage << 6)
      lResult = teRadTxEnhanced(TestEngine.TestEngineHandle, _
                                   lChannel, _
                                   lTxLength, _
                                   lPayloadLength, _
                                   lBitPattern, _
                                   lPacketType, _
                                   lExpectedAcCoordinator, _
                                   lLTAddress, _
                                   lEnhUsage, _
                                   lHoldMode, _
                                   lHoldCoarseClock, _
                                   lPowerIndexLe, _
                                   lPowerIndexBr)
      If lResult = 1 Then
        ' Set only after a successful start, marking the radio as active; the RX polling code
        ' clears the same flag after a successful teRadStop.
        mRadStopRequired = True

        ' A zero hop offset means a fixed channel, so one frequency can be reported; any other
        ' offset means hopping, and nothing is reported.
        If lHopOffset = 0 Then
          If lIsLe Then
            ReportLeChannelFrequency(lChannel)
          Else
            ReportBrEdrChannelFrequency(lChannel)
          End If
        End If
        'Let teQxxxTx() in TestEngine manage the tx test object
        mRunningTxTest = Me
      End If
    End If

    Return lResult
  End Function

  '=========================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=========================================================================
  Public Sub New()
    ' The Add order fixes the indices read in PerformTest, so reordering or inserting a parameter
    ' changes which value each local receives. Defaults are a DH1 packet with a 27-byte PRBS9
    ' payload.
    MyBase.New("TX ENHANCED")
    Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Packet Type", EnhPacketType.DH1, TestParameter.eDataType.typeUInt8, GetType(EnhPacketType)))
    Parameters.Add(New TestParameter("Payload length (bytes)", 27L, TestParameter.eDataType.Decimal16))
    Parameters.Add(New TestParameter("Payload", EnhPayloadBitPattern.PSEUDO_RANDOM_BS9, TestParameter.eDataType.typeUInt8, GetType(EnhPayloadBitPattern)))
    Parameters.Add(New TestParameter("Access code (hex)", 0L, TestParameter.eDataType.Hexadecimal))
    Parameters.Add(New TestParameter("TX type", SignalType.BURSTING, TestParameter.eDataType.typeUInt8, GetType(SignalType)))
    Parameters.Add(New TestParameter(String.Format("LT Address (0-{0})", MAX_LTADDR), CLng(DEFAULT_LTADDR), TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("Hop offset (0-{0})", MAX_HOP_OFFSET), 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("Edge channels to remove (0-{0})", MAX_EDGE_CHANNELS), 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Channel usage", ChannelUsage.ALL, TestParameter.eDataType.typeUInt8, GetType(ChannelUsage)))
    Parameters.Add(New TestParameter("Hold mode", 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Hold coarse clock", 0L, TestParameter.eDataType.Decimal))
    Parameters.Add(New TestParameter("LE power", CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("BR/EDR power (0-{0})", MAX_POWER_LEVEL), CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.typeUInt8))
  End Sub

End Class

''' <summary>
''' Starts an enhanced receive and, for bursting receive, polls statistics at a set interval, keeps
''' running totals and stops on its own once a packet limit is reached.
''' </summary>
Public Class RadRxEnhancedTest
  Inherits RadEnhancedTest

  ''' <summary>
  ''' Upper bound for the RX SW gain parameter, checked in PerformTest and shown in its label.
  ''' </summary>
  Protected Const MAX_RX_SW_GAIN As Byte = 5

  ''' <summary>
  ''' These settings are stored in fields because the polling methods read them after PerformTest
  ''' returns.
  ''' </summary>
  Private mReportIntervalSecs As Byte
  Private mPacketLimit As UInt32
  Private mChannel As Byte
  Private mPayloadBytes As UInt16
  Private mReceiveType As SignalType
  Private mHopOffset As Byte
  Private mNumEdgeChannels As Byte
  Private mChannelUsage As ChannelUsage

  ''' <summary>
  ''' Running totals across polls of one run, wider than the UInt32 per-poll counts they accumulate;
  ''' zeroed at the start of each PerformTest.
  ''' </summary>
  Private mTotalPktsRxd As ULong
  Private mTotalAcErrs As ULong
  Private mTotalHecErrs As ULong
  Private mTotalCrcErrs As ULong
  Private mTotalBitErrs As ULong

  ''' <summary>
  ''' Returns 1 when receive started; 0 on a validation failure, or the result of StopIfRequired or
  ''' teRadRxEnhanced otherwise.
  ''' </summary>
  Public Overrides Function PerformTest() As Integer
    Dim lResult As Integer
    Dim lRxLength As Byte
    Dim lPacketType As Byte
    Dim lExpectedAcCoordinator As UInt32
    Dim lLTAddress As Byte
    Dim lHoldMode As String
    Dim lSyncThreshold As Byte
    Dim lRxSwGain As Byte

    lResult = StopIfRequired()
    ' Totals are zeroed before anything else, even when StopIfRequired fails, so they only ever
    ' cover the latest run.
    Call ResetRxCounters()
    ' Indices follow the constructor's Add order: lRxLength gets the Packet Type code, lPacketType
    ' the payload pattern, lExpectedAcCoordinator the access code and mReceiveType the RX type.
    mChannel = Parameters.Item(0).Value
    lRxLength = Parameters.Item(1).Value
    mPayloadBytes = Parameters.Item(2).Value
    lPacketType = Parameters.Item(3).Value
    lExpectedAcCoordinator = Parameters.Item(4).Value
    mReceiveType = Parameters.Item(5).Value
    lLTAddress = Parameters.Item(6).Value
    mHopOffset = Parameters.Item(7).Value
    mNumEdgeChannels = Parameters.Item(8).Value
    mChannelUsage = Parameters.Item(9).Value
    lHoldMode = Parameters.Item(10).DisplayForm(0)
    mPacketLimit = Parameters.Item(11).Value
    lSyncThreshold = Parameters.Item(12).Value
    lRxSwGain = Parameters.Item(13).Value
    mReportIntervalSecs = Parameters.Item(14).Value

    ' Same LE test as the TX side: packet type codes of &H40 and above are LE or QHS.
    Dim lIsLe As Boolean = lRxLength >= &H40

    If lResult = 1 Then
      If lIsLe AndAlso mChannel > MAX_LE_CHANNEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel must be <= {0} for LE/QHS TX", MAX_LE_CHANNEL))
        lResult = 0
      ElseIf mChannel > MAX_BREDR_CHANNEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel must be <= {0} for BR/EDR TX", MAX_BREDR_CHANNEL))
        lResult = 0
      ElseIf Not ValidatePktPayloadLen(Parameters.Item(1).DisplayForm(0), lRxLength, mPayloadBytes) Then
        lResult = 0
      ElseIf mHopOffset > MAX_HOP_OFFSET Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Hop offset must be <= {0}", MAX_HOP_OFFSET))
        lResult = 0
      ElseIf mNumEdgeChannels > MAX_EDGE_CHANNELS Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Edge channels to remove must be <= {0}", MAX_EDGE_CHANNELS))
        lResult = 0
      ElseIf lLTAddress > MAX_LTADDR Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: LT Address must be <= {0}", MAX_LTADDR))
        lResult = 0
      ElseIf lRxSwGain > MAX_RX_SW_GAIN Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: RX SW Gain must be <= {0}", MAX_RX_SW_GAIN))
        lResult = 0
      End If
    End If
    ' Same bit packing as the TX test; it is computed before the check, so with a failed
    ' validation it is simply not used.
    Dim lEnhUsage As Byte = mHopOffset Or (mNumEdgeChannels << 4) Or (CByte(mChannelUsage) << 6)
    If lResult = 1 Then
      lResult = teRadRxEnhanced(TestEngine.TestEngineHandle, _
                           mChannel, _
                           lRxLength, _
                           mPayloadBytes, _
                           lPacketType, _
                           lExpectedAcCoordinator, _
                           CByte(mReceiveType), _
                           lLTAddress, _
                           lEnhUsage, _
                           lHoldMode, _
                           mPacketLimit, _
                           lSyncThreshold, _
                           lRxSwGain)
      If lResult = 1 Then
        ' Polling is enabled only for bursting receive; continuous receive gets the note below and
        ' no statistics.
        ContinuousEnabled = mReceiveType = SignalType.BURSTING
        If Not ContinuousEnabled Then
          mReporter.Report(IReporter.ReportWindows.RESULTS, "NOTE: RX stats are not reported for continuous receive")
        End If
        mRadStopRequired = True
        ' Fixed channel only; with a nonzero hop offset the polled reports show "Hopping" instead
        ' of a channel.
        If mHopOffset = 0 Then
          If lIsLe Then
            ReportLeChannelFrequency(mChannel)
          Else
            ReportBrEdrChannelFrequency(mChannel)
          End If
        End If
      End If
    End If

    Return lResult
  End Function


  ''' <summary>
  ''' Converts the report interval from seconds to milliseconds: the default 1 gives 1000, and the
  ''' Byte maximum 255 gives 255000.
  ''' </summary>
  Public Overrides Function GetContinuousTestPeriod() As Integer
    Return mReportIntervalSecs * 1000
  End Function

  ''' <summary>
  ''' One polling step: fetch and report statistics, then stop the radio once the packet limit is
  ''' met. Returns the statistics result, or the teRadStop result when a stop was attempted.
  ''' </summary>
  Public Overrides Function PerformContinuousTest() As Integer
    Dim lResult As Integer
    lResult = GetRxStats()
    If lResult = 1 Then
      ' A limit of 0 means no limit. Example: with limit 1000 and totals of 600 then 1100 after
      ' two polls, the radio is stopped on the second poll; the total can pass the limit because
      ' the check runs after a whole poll.
      If (mPacketLimit > 0) AndAlso (mTotalPktsRxd >= mPacketLimit) Then
        lResult = teRadStop(TestEngine.TestEngineHandle)
        If lResult = 1 Then
          mReporter.Report(IReporter.ReportWindows.LOG, String.Format("{0} stopped", Me.Name))
          mRadStopRequired = False
        Else
          mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to stop {0}", Me.Name))
        End If
        ' Polling ends whether or not the stop worked; if it failed, mRadStopRequired stays True
        ' and the failure code is returned.
        ContinuousEnabled = False
      End If
    Else
      mReporter.Report(IReporter.ReportWindows.LOG, "ERROR: Failed to get RX stats")
      ' A failed statistics read ends polling and returns that failure code.
      ContinuousEnabled = False
    End If
    Return lResult
  End Function


  ''' <summary>
  ''' Zeroes the running totals; PerformTest calls it before each new receive run.
  ''' </summary>
  Protected Sub ResetRxCounters()
    mTotalPktsRxd = 0
    mTotalAcErrs = 0
    mTotalHecErrs = 0
    mTotalCrcErrs = 0
    mTotalBitErrs = 0
  End Sub

  ''' <summary>
  ''' Reads the latest RX stats, adds them to the running totals, and prints either per-poll
  ''' details with totals (RESULTS window) or a BER summary (TEST_SPECIFIC).
  ''' </summary>
  Private Function GetRxStats() As Integer
    Dim lResult As Integer
    Dim lNumPackets As UInt32
    Dim lAcCorrelationErrors As UInt32
    Dim lHecErrors As UInt32
    Dim lCrcErrors As UInt32
    Dim lBitErrors As UInt32
    Dim lRssi As Short
    Dim lPacketDesc As UInt32 = 0

    ' Per-poll counts, RSSI and a packet descriptor; lPacketDesc is not read afterwards.
    lResult = teRadRxGetStatsEnhanced(TestEngine.TestEngineHandle, lNumPackets, lAcCorrelationErrors, _
                            lHecErrors, lCrcErrors, lBitErrors, lRssi, lPacketDesc)
    If lResult = 1 Then
      ' Totals grow only on a successful read, so a failed poll adds nothing.
      mTotalPktsRxd += lNumPackets
      mTotalAcErrs += lAcCorrelationErrors
      mTotalHecErrs += lHecErrors
      mTotalCrcErrs += lCrcErrors
      mTotalBitErrs += lBitErrors

      ' Output depends on the window the operator is viewing. RESULTS keeps appending each poll's
      ' counts followed by the running totals; any other window gets a refreshed summary in
      ' TEST_SPECIFIC.
      If mReporter.ActiveReportWindow = IReporter.ReportWindows.RESULTS Then
        'Continuous RX stats
        If mHopOffset = 0 Then
          ' Per-poll lines show only this read's counts, and the total lines below show the sums
          ' since PerformTest.
          mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Channel: ", mChannel))
        Else
          mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}", "Channel: Hopping"))
        End If
        mReporter.Report(IReporter.ReportWindows.RESULTS, "----------------------------------------------------------------------")
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Packets received: ", lNumPackets.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Access code errors: ", lAcCorrelationErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "HEC errors: ", lHecErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "CRC errors: ", lCrcErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Bit errors:", lBitErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "RSSI (dBm): ", lRssi.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, "----------------------------------------------------------------------")
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Total Packets received: ", mTotalPktsRxd.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Total Access code errors: ", mTotalAcErrs.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Total HEC errors: ", mTotalHecErrs.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Total CRC errors: ", mTotalCrcErrs.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("{0,-26}{1}", "Total Bit errors:", mTotalBitErrs.ToString()))
        mReporter.Report(IReporter.ReportWindows.RESULTS, "======================================================================")
      Else
        'Cumulative RX stats
        Dim lBerString As String = "NAN"
        ' BER stays "NAN" when the payload length or the total packet count is zero, so there is
        ' no division by zero.
        If mPayloadBytes > 0 AndAlso mTotalPktsRxd > 0 Then
          ' BER uses totals, not the latest poll. Example: 27-byte payload, 1000 packets and 432
          ' bit errors give 432 / (216 × 1000) × 100 = 0.2, shown as "0.20".
          lBerString = String.Format("{0:f2}", mTotalBitErrs / CDbl((mPayloadBytes * 8) * mTotalPktsRxd) * 100)
        End If

        ' TEST_SPECIFIC is cleared on each poll so it holds only the latest snapshot. RESULTS
        ' instead keeps appending per-poll and total lines.
        mReporter.Clear(IReporter.ReportWindows.TEST_SPECIFIC)
        ' A nonzero hop offset means the receiver is hopping, so no single channel is shown.
        If mHopOffset = 0 Then
          mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Channel: ", mChannel))
        Else
          mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}", "Channels: Hopping"))
        End If
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "----------------------------------------------------------------------")
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "BER (%):", lBerString))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Packets received: ", lNumPackets.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Access code errors: ", lAcCorrelationErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "HEC errors: ", lHecErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "CRC errors: ", lCrcErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "Bit errors:", lBitErrors.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, String.Format("{0,-23}{1}", "RSSI (dBm): ", lRssi.ToString()))
        mReporter.Report(IReporter.ReportWindows.TEST_SPECIFIC, "======================================================================")
      End If
    End If

    Return lResult
  End Function
  '=========================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=========================================================================
  Public Sub New()
    MyBase.New("RX ENHANCED")
    Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_BREDR_CHANNEL), CLng(DEFAULT_BREDR_CHANNEL), TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Packet Type", EnhPacketType.DH1, TestParameter.eDataType.typeUInt8, GetType(EnhPacketType)))
    Parameters.Add(New TestParameter("Payload length (bytes)", 27L, TestParameter.eDataType.Decimal16))
    Parameters.Add(New TestParameter("Payload", EnhPayloadBitPattern.PSEUDO_RANDOM_BS9, TestParameter.eDataType.typeUInt8, GetType(EnhPayloadBitPattern)))
    Parameters.Add(New TestParameter("Access code (hex)", 0L, TestParameter.eDataType.Hexadecimal))
    Parameters.Add(New TestParameter("RX type", SignalType.BURSTING, TestParameter.eDataType.typeUInt8, GetType(SignalType)))
    Parameters.Add(New TestParameter(String.Format("LT Address (0-{0})", MAX_LTADDR), CLng(DEFAULT_LTADDR), TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("Hop offset (0-{0})", MAX_HOP_OFFSET), 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("Edge channels to remove (0-{0})", MAX_EDGE_CHANNELS), 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Channel usage", ChannelUsage.ALL, TestParameter.eDataType.typeUInt8, GetType(ChannelUsage)))
    Parameters.Add(New TestParameter("Hold mode", 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Packet limit (0: none)", 0L, TestParameter.eDataType.Decimal))
    Parameters.Add(New TestParameter("Sync threshold", 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter(String.Format("RX SW gain (0-{0})", MAX_RX_SW_GAIN), 0L, TestParameter.eDataType.typeUInt8))
    Parameters.Add(New TestParameter("Report interval (s)", 1L, TestParameter.eDataType.typeUInt8))
  End Sub
End Class

''' <summary>
''' Sends the host's AFH channel classification as a 79-channel bitmask, built from five 16-bit
''' parameters.
''' </summary>
Public Class RadSetAfhChannels
  Inherits QHciRadioTest

  'Channel number is a bitmask, where the least significant bit represents
  'channel 0, and the most significant bit represents channel 78
  '0 -> unknown/assumed bad quality
  '1 -> known good quality
  Public Overrides Function PerformTest() As Integer
    Dim lResult As Integer
    Dim lChannelArray(9) As Byte 'command is given 10 bytes - 5 arguments of 2 bytes each

    ' Each 16-bit parameter is stored low byte first. Example: parameter 0 = &H12F0 gives
    ' lChannelArray(0) = &HF0 and lChannelArray(1) = &H12, and parameter 4 fills bytes 8 and 9.
    For i As Integer = 0 To 4
      lChannelArray(i * 2) = Parameters.Item(i).Value And &HFF
      lChannelArray(i * 2 + 1) = (Parameters.Item(i).Value And &HFF00) >> 8
    Next

    ' There is no StopIfRequired or range check here; the engine result is returned as is.
    lResult = hciSetAfhHostChannelClass(TestEngine.TestEngineHandle, lChannelArray)
    Return lResult
  End Function

  '=================================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=================================================================================

  Public Sub New()
    MyBase.New("SET AFH CHANNELS")


    ' By default every channel is marked good. The last parameter defaults to 32767 (&H7FFF),
    ' setting 15 bits for channels 64 to 78, since the mask ends at channel 78.
    Parameters.Add(New TestParameter("Channels 15-0", 65535, TestParameter.eDataType.HEX))
    Parameters.Add(New TestParameter("Channels 31-16", 65535, TestParameter.eDataType.HEX))
    Parameters.Add(New TestParameter("Channels 47-32", 65535, TestParameter.eDataType.HEX))
    Parameters.Add(New TestParameter("Channels 63-48", 65535, TestParameter.eDataType.HEX))
    Parameters.Add(New TestParameter("Channels 78-64", 32767, TestParameter.eDataType.HEX))

  End Sub

End Class

''' <summary>
''' Starts an LE or QHS burst transmission with a chosen channel, payload length, pattern, packet
''' type and power.
''' </summary>
Public Class RadLeTxBurstTest
  Inherits QHciRadioTest

  ''' <summary>
  ''' Numbered from 1 (LE1M) to 10 (QHS_P6), not the &amp;H40-based codes of EnhPacketType. The QHS
  ''' members come last, from QHS_P2 = 6, which the payload length check in PerformTest relies on.
  ''' </summary>
  Protected Enum PacketType As Integer
    <Description("LE1M")> LE1M = &H1
    <Description("LE2M")> LE2M
    <Description("LE Coded 125k")> LE_CODED_125K
    <Description("LE Coded 500k")> LE_CODED_500K
    <Description("LE1M and CSS")> LE1M_AND_CODED_SIMULTANEOUS_SCAN
    <Description("QHS-P2")> QHS_P2
    <Description("QHS-P3")> QHS_P3
    <Description("QHS-P4")> QHS_P4
    <Description("QHS-P5")> QHS_P5
    <Description("QHS-P6")> QHS_P6
  End Enum

  ''' <summary>
  ''' Same order as EnhPayloadBitPattern, without CUSTOM.
  ''' </summary>
  Protected Enum PayloadBitPattern As Integer
    <Description("PRBS9")> PSEUDO_RANDOM_BS9 = 0
    <Description("11110000")> ALTERNATING_NIBBLE_11110000
    <Description("10101010")> ALTERNATING_BIT_10101010
    <Description("PRBS15")> PSEUDO_RANDOM_BS15
    <Description("All ones")> ALL_ONES
    <Description("All zeros")> ALL_ZEROS
    <Description("00001111")> ALTERNATING_NIBBLE_00001111
    <Description("01010101")> ALTERNATING_BIT_01010101
  End Enum

  ''' <summary>
  ''' Returns 1 when the burst started; 0 on a validation failure, or the result of StopIfRequired
  ''' or teRadLeTxBurst otherwise.
  ''' </summary>
  Public Overrides Function PerformTest() As Integer
    Dim lResult As Integer
    Dim lChannel As Byte
    Dim lPayloadLength As UInt16
    Dim lPayload As PayloadBitPattern
    Dim lPacketType As PacketType
    Dim lPower As Byte

    lResult = StopIfRequired()
    lChannel = Parameters.Item(0).Value
    lPayloadLength = Parameters.Item(1).Value
    lPayload = Parameters.Item(2).Value
    lPacketType = Parameters.Item(3).Value
    lPower = Parameters.Item(4).Value

    If lResult = 1 Then
      ' LE has 40 channels (0-39); power indices run from 0 to 11. Both limits match the ranges
      ' shown in the parameter labels.
      If lChannel > MAX_LE_CHANNEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel must be <= {0}", MAX_LE_CHANNEL))
        lResult = 0
      ElseIf lPower > MAX_POWER_LEVEL Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Power must be <= {0}", MAX_POWER_LEVEL))
        lResult = 0
      ElseIf lPacketType >= PacketType.QHS_P2 AndAlso lPayloadLength > MAX_QHS_PAYLOAD_LEN Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Payload length for QHS packets must be <= {0}", MAX_QHS_PAYLOAD_LEN))
        lResult = 0
      ElseIf lPacketType < PacketType.QHS_P2 AndAlso lPayloadLength > MAX_LE_PAYLOAD_LEN Then
        mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Payload length for LE packets must be <= {0}", MAX_LE_PAYLOAD_LEN))
        lResult = 0
      End If

    End If

    If lResult = 1 Then
      lResult = teRadLeTxBurst(TestEngine.TestEngineHandle, _
                               lChannel, _
                               lPayloadLength, _
                               lPayload, _
                               lPacketType, _
                               lPower)

      If lResult = 1 Then
        ' Marks the radio as active after a successful start, as in the enhanced TX test.
        mRadStopRequired = True
        'Let teQxxxTx() in TestEngine manage the tx test object
        mRunningTxTest = Me
      End If
    End If

    Return lResult
  End Function

  '=========================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=========================================================================
  Public Sub New()
    MyBase.New("LE TX BURST")
    ' The Add order matches the indices read in PerformTest. Defaults are channel 1, 255 bytes,
    ' PRBS9 (0) and LE1M (1).
    Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_LE_CHANNEL), 1, TestParameter.eDataType.DT_Int))
    Parameters.Add(New TestParameter("Packet length (bytes)", 255, TestParameter.eDataType.Decimal16))
    Parameters.Add(New TestParameter("Payload", 0, TestParameter.eDataType.DT_Int, GetType(PayloadBitPattern)))
    Parameters.Add(New TestParameter("Packet Type", 1, TestParameter.eDataType.DT_Int, GetType(PacketType)))
    Parameters.Add(New TestParameter(String.Format("Power (0-{0})", MAX_POWER_LEVEL), CLng(DEFAULT_POWER_LEVEL), TestParameter.eDataType.DT_Int))

  End Sub

End Class

''' <summary>
''' Abstract base for tests that work on the TX power table stored in NVM; it only supplies
''' constants and the subset enum.
''' </summary>
Public MustInherit Class QHciRadioNvmTest
  Inherits QHciRadioTest

  Protected Const MAX_POWER_TABLE_ENTRIES As Byte = 12
  ''' <summary>
  ''' NUM_SUBSETS × NUM_SUBSET_ELEMENTS = 4 × 5 = 20, which equals POWER_TABLE_ENTRY_BYTES.
  ''' </summary>
  Protected Const NUM_SUBSETS As Byte = 4
  Protected Const NUM_SUBSET_ELEMENTS As Byte = 5
  Protected Const POWER_TABLE_ENTRY_BYTES As Byte = 20

  'XAP NVM TAG IDs:
  Protected Const NVM_TAG_ID_TX_POWER_CTRL_TX_POWER_TABLE As UInt16 = 1539
  Protected Const NVM_TAG_ID_TX_POWER_CTRL_NUM_TX_POWER_TABLE_ENTRY As UInt16 = 1540

  ''' <summary>
  ''' Four subsets, one per radio mode, matching NUM_SUBSETS; the values 0 to 3 order the subsets
  ''' within an entry.
  ''' </summary>
  Protected Enum PowerTableEntrySubset As Integer
    <Description("BR")> BR = 0
    <Description("EDR")> EDR
    <Description("LE")> LE
    <Description("QHS")> QHS
  End Enum

  '=========================================================================
  ' ***** END OF APRO-REQUIRED SECTION *****
  '=========================================================================
  Public Sub New(ByVal name As String)
    MyBase.New(name)
  End Sub
End Class
