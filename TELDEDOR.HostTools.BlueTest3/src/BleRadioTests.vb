' Drives the chip's BLE radio test mode, where only one of TX, RX or end is active at a time.
' Every test shares mLastGoodCommand, which records the last command the radio accepted. TX and RX
' tests first end whatever is still running, then start their own mode. Ending a run that was in
' RX mode also reads the received packet count over the HQ channel and reports it. The RX test can
' repeat at a set interval, ending and restarting reception each time to report counts
' periodically.
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class BleRadioTest
    Inherits Test

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
        ' Constructing any BLE test resets the shared state, so building a new test object makes
        ' the class forget a mode already running on the radio.
        mLastGoodCommand = TestCommands.TEST_END
    End Sub


    Public Const TX_TEST_NAME As String = "BLE TEST TX"
    Public Const RX_TEST_NAME As String = "BLE TEST RX"
    Public Const END_TEST_NAME As String = "BLE TEST END"

    Public Enum BitPattern As Byte
        <System.ComponentModel.Description("Pseudo-rdm 9")>
        PSEUDO_RANDOM_BIT_SEQ_9 = 0
        <System.ComponentModel.Description("Alt. 11110000")>
        ALTERNATING_NIBBLE_1_FIRST = 1
        <System.ComponentModel.Description("Alt. 10101010")>
        ALTERNATING_BIT_1_FIRST = 2
        <System.ComponentModel.Description("Pseudo-rdm 15")>
        PSEUDO_RANDOM_BIT_SEQ_15 = 3
        <System.ComponentModel.Description("All Ones")>
        ALL_ONES = 4
        <System.ComponentModel.Description("All Zeros")>
        ALL_ZEROS = 5
        <System.ComponentModel.Description("Alt. 00001111")>
        ALTERNATING_NIBBLE_0_FIRST = 6
        <System.ComponentModel.Description("Alt. 01010101")>
        ALTERNATING_BIT_0_FIRST = 7
    End Enum

    Public Enum TestCommands As Byte
        TEST_END = 0
        TEST_RX
        TEST_TX
    End Enum

    ''' <summary>
    ''' Shared across all BLE test classes, so a TX started by one test is ended by another.
    ''' TEST_END means nothing is believed to be running.
    ''' </summary>
    Protected Shared mLastGoodCommand As TestCommands

    Public Overrides Sub Reset()
        MyBase.Reset()
        mLastGoodCommand = TestCommands.TEST_END
    End Sub


    ''' <summary>
    ''' Must stop the radio and clear mLastGoodCommand. EndIfRequired calls it only when a TX or RX
    ''' run is recorded.
    ''' </summary>
    Protected MustOverride Function TestEndAndReport() As Integer

    Protected Function EndIfRequired() As Integer
        Dim lReturn As Integer = c_host_Clean_Exit
        ' TEST_RX and TEST_TX are the only nonzero members, so this is true exactly when a run is
        ' recorded. With nothing recorded, the radio is not touched and the clean-exit code is
        ' returned.
        If mLastGoodCommand > 0 Then
            lReturn = TestEndAndReport()
        End If

        Return lReturn
    End Function

End Class

Public MustInherit Class BleRadioTestBasic
    Inherits BleRadioTest

    Protected Const PKT_REPORT_TIMEOUT_MS As Integer = 1000

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    ''' <summary>
    ''' Sends one BLE test command. It updates the shared state only when the call exits cleanly, so
    ''' a rejected start leaves the previous mode recorded.
    ''' </summary>
    Protected Function RunTestCommand(ByVal aCommand As TestCommands, ByVal aChannel As Byte, ByVal aTxLen As Byte, ByVal aTxPayload As Byte) As Integer
        Dim lReturn As Integer
        lReturn = radiotestBle(TestEngine.TestEngineHandle, CType(aCommand, Byte), aChannel, aTxLen, aTxPayload)
        If lReturn = c_host_Clean_Exit Then
            mLastGoodCommand = aCommand

        End If

        Return lReturn
    End Function


    Protected Overrides Function TestEndAndReport() As Integer
        ' The end command always carries zero channel, length and payload.
        Dim lReturn As Integer = radiotestBle(TestEngine.TestEngineHandle, TestCommands.TEST_END, 0, 0, 0)
        If lReturn = c_host_Clean_Exit Then
            ' Only RX runs have a count to report. Ending a TX run simply clears the state.
            If mLastGoodCommand = TestCommands.TEST_RX Then
                Dim lRcvdPktCount As UInt16
                ' The count is read after the end command has succeeded, and the read waits at
                ' most PKT_REPORT_TIMEOUT_MS.
                lReturn = hqGetBleRxPktCount(TestEngine.TestEngineHandle, PKT_REPORT_TIMEOUT_MS, lRcvdPktCount)
                If lReturn = Test.c_host_Clean_Exit Then
                    mReporter.Report(IReporter.ReportWindows.RESULTS, String.Format("Received packet count: {0}", lRcvdPktCount))
                End If
            End If
            ' This is cleared once the end command succeeds, even if the packet-count read then
            ' fails. In that case the read's error code is returned, but the mode is no longer
            ' recorded.
            mLastGoodCommand = TestCommands.TEST_END
        End If

        Return lReturn
    End Function

End Class

Public Class BleRadioTxTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(TX_TEST_NAME)
        ' The three parameters map in order to channel, length and payload byte. The bit pattern
        ' is stored as the BitPattern value, and its byte goes straight to the radio.
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Length (0-255)", 37, TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Bit pattern", 0, TestParameter.eDataType.typeUInt8, GetType(BitPattern)))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Any earlier TX or RX run is ended first, with its RX count reported. TX starts only if
        ' that succeeded.
        Dim lReturn As Integer = EndIfRequired()
        If lReturn = c_host_Clean_Exit Then
            lReturn = RunTestCommand(TestCommands.TEST_TX, CByte(Parameters(0).Value), CByte(Parameters(1).Value), CByte(Parameters(2).Value))
        End If

        Return lReturn
    End Function

End Class

Public Class BleRadioRxTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(RX_TEST_NAME)
        Parameters.Add(New TestParameter("Channel (0-39)", 0, TestParameter.eDataType.typeUInt8))
        Parameters.Add(New TestParameter("Report Int (s)", 0, TestParameter.eDataType.Decimal16))
        mRequiresHq = True
        ContinuousEnabled = True
    End Sub

    Public Overrides Function GetContinuousTestPeriod() As Integer
        ' Converts the report interval from seconds to milliseconds. For example, 5 s gives 5 ×
        ' 1000 = 5000 ms. A value of 0 gives a period of 0.
        Return CUShort(Parameters(1).Value) * BleRadioTestBasic.PKT_REPORT_TIMEOUT_MS
    End Function

    Public Overrides Function PerformTest() As Integer
        ' RX follows the same order as TX: end any recorded run, then start reception on the
        ' chosen channel with zero length and payload.
        Dim lReturn As Integer = EndIfRequired()

        If lReturn = c_host_Clean_Exit Then
            lReturn = RunTestCommand(TestCommands.TEST_RX, CByte(Parameters(0).Value), 0, 0)
        End If

        Return lReturn
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        Dim lReturn As Integer = 0
        ' Acts only while RX is the recorded mode. Otherwise it returns 0 without touching the
        ' radio. Each period ends reception, reports the count gathered so far, and restarts on
        ' the same channel, so each count covers one interval.
        If mLastGoodCommand = TestCommands.TEST_RX Then
            lReturn = TestEndAndReport()
            If lReturn = c_host_Clean_Exit Then
                lReturn = RunTestCommand(TestCommands.TEST_RX, CByte(Parameters(0).Value), 0, 0)
            End If
        End If

        Return lReturn
    End Function

End Class

Public Class BleRadioEndTestBasic
    Inherits BleRadioTestBasic

    Public Sub New()
        MyBase.New(END_TEST_NAME)
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Ends unconditionally, even when no run is recorded, so the end command is always sent to
        ' the radio.
        Return TestEndAndReport()
    End Function

End Class
