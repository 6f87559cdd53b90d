Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports System.ComponentModel


''' <summary>
''' LE enhanced receiver test. It can run continuously, restarting every report interval so each
''' interval's packet count is reported separately.
''' </summary>
Public Class BleRadioRxTestEnhanced
    Inherits BleRadioTestEnhanced

    ''' <summary>
    ''' RX has a single coded option with value 3; the S=8/S=2 split exists only on TX.
    ''' </summary>
    Private Enum RxPhy As Byte
        <Description("1M")> PHY_1M = 1
        <Description("2M")> PHY_2M
        <Description("Coded")> PHY_CODED
    End Enum

    ''' <summary>
    ''' Values 0 and 1 are passed to the controller unchanged.
    ''' </summary>
    Private Enum ModIndex As Byte
        <Description("Standard")> STANDARD = 0
        <Description("Stable")> STABLE
    End Enum

    Public Sub New()
        MyBase.New("BLE TEST RX")

        ' Support continuous operation resulting in automatic LE Test End and Report 
        ' commands being processed.
        ContinuousEnabled = True

        Parameters.Add(New TestParameter("Channel (0-39)", 0))
        Parameters.Add(New TestParameter("PHY", 1, , GetType(RxPhy)))
        Parameters.Add(New TestParameter("Mod. Index", 0, , GetType(ModIndex)))
        ' Decimal16 keeps the interval within 0 to 65535 s. Its value times 1000 (at most
        ' 65,535,000 ms) fits in Integer, and 5 s gives a 5000 ms period.
        Parameters.Add(New TestParameter("Report Int (s)", 0, TestParameter.eDataType.Decimal16))

    End Sub

    ' Get the test period in milliseconds (if the test can run continuously) 
    Public Overrides Function GetContinuousTestPeriod() As Integer

        ' Return the report interval in milliseconds.
        Return CUShort(Parameters(3).Value) * 1000

    End Function

    ''' <summary>
    ''' Shared by the first start and every continuous restart, so both record TEST_RX the same
    ''' way.
    ''' </summary>
    Private Function startTest() As Integer
        Dim Status As Integer

        Status = Global.TestEngine.hciLeEnhancedReceiverTest(TestEngine.TestEngineHandle, _
                                               CByte(Parameters(0).Value), _
                                               CByte(Parameters(1).Value), _
                                               CByte(Parameters(2).Value))
        If (Status = 1) Then
            mLastGoodCommand = TestCommands.TEST_RX
        End If

        Return Status
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer

        Status = EndIfRequired()

        If (Status = 1) Then
            ' Warns only; the test still starts.
            WarnIf2LePhyNotApplicable(CByte(Parameters(0).Value), CByte(Parameters(1).Value))

            Status = startTest()

        End If

        Return Status
    End Function

    ''' <summary>
    ''' Each period ends the test, which prints that period's count, then restarts it. If the
    ''' end fails, no restart is attempted.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        ' Returns 0 when no RX test was last started successfully, so nothing is ended or
        ' restarted.
        Dim Status As Integer = 0

        If (mLastGoodCommand = TestCommands.TEST_RX) Then

            Status = TestEndAndReport()
            If (Status = 1) Then
                Status = startTest()
            End If
        End If

        Return Status
    End Function


End Class
