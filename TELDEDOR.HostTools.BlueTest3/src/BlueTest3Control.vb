' Drives a test engine device from a panel of tests, chip-reset buttons and an optional LE tester
' interface. Transport is handed to both the engine and the base class. After a connection,
' DefineTests builds the test list from the chip family and type that the engine reports.
' PerformTest runs the selected test, and a successful test that allows continuous mode becomes
' the continuous test. While the tester interface is open it locks out local tests and resets
' until CloseTesterIf releases them. Connecting, opening the interface and closing it all raise
' the shared ModeChange event.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.Transport
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Imports TELDEDOR.HostTools.Common.XapHelperClr

Partial Public Class BlueTest3Control
    Inherits TestControlBase

    ''' <summary>
    ''' Hidden from the designer and the property grid. The setter keeps the engine and the base
    ''' class on the same transport, while the getter reads only the base copy.
    ''' </summary>
    <Browsable(False)> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overloads Property Transport() As ITransport
        Get
            Return MyBase.Transport
        End Get
        Set(ByVal value As ITransport)
            ' The engine is created in the constructor, so it already exists whenever the
            ' transport is assigned after construction.
            Me.TestEngine.Transport = value

            MyBase.Transport = value
        End Set
    End Property

    ''' <summary>
    ''' Checks the DLL whether it is the right one.
    ''' </summary>
    ''' <param name="aErrorMessage">Returns an error message when the test fails</param>
    ''' <returns>True when the DLL is OK.</returns>
    Public Shared Function IsDllValid(ByRef aErrorMessage As String) As Boolean
        Dim lValid As Boolean

        Try
            ' The bits of the teGetLastError(0) result are reread as a signed 32-bit integer and
            ' compared with &HFFFFFFFF, which in VB is the Integer -1. Only a return value with
            ' every bit set passes. If the call throws, for example because the DLL cannot be
            ' loaded, the catch returns the exception message and lValid stays False.
            lValid = _
                BitConverter.ToInt32(BitConverter.GetBytes(teGetLastError(0)), 0) = &HFFFFFFFF
            If Not lValid Then
                aErrorMessage = String.Format("Unexpected response from '{0}'", "TestEngine.dll")
            End If

        Catch e As Exception
            aErrorMessage = e.Message
        End Try

        Return lValid
    End Function

    ''' <summary>
    ''' The engine is not stored here: it lives in the base class's DeviceControl and is cast to
    ''' Device on every read.
    ''' </summary>
    Private Property TestEngine() As Device
        Get
            Return CType(MyBase.DeviceControl, Device)
        End Get
        Set(ByVal value As Device)
            MyBase.DeviceControl = value
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until OpenTesterIf runs, and is replaced by a new object each time the
    ''' interface is opened.
    ''' </summary>
    Private mTesterIf As LeTesterInterface = Nothing
    ''' <summary>
    ''' One dialog is kept for the control's lifetime, so the port, baud, protocol and enabled
    ''' settings chosen there carry over to later connections and reconfigurations.
    ''' </summary>
    Private mTesterIfDialog As New TesterIfDialog
    Public ReadOnly Property TesterIf() As LeTesterInterface
        Get
            Return Me.mTesterIf
        End Get
    End Property

    ''' <summary>
    ''' Shared, so a subscriber receives mode changes from every instance of this control, with the
    ''' raising instance as sender.
    ''' </summary>
    Public Shared Event ModeChange As EventHandler

    Private Sub BlueTest3Control_ConnectionSuccess(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ConnectionSuccess
        ' Family 4 chips other than CYW4343x_A2 have no warm reset, and ButtonUser1 becomes a
        ' plain "Reset" that matches the teChipReset path in OnButtonUser1Click. An A2 keeps the
        ' "Cold Reset" label but still loses ButtonUser2.
        If Me.TestEngine.ChipFamily = 4 Then
            'hydra
            Me.ButtonUser2.Visible = False
            If Me.TestEngine.ChipType <> XapHelper.ChipTypes.CYW4343x_A2 Then
                Me.ButtonUser1.Visible = True
                Me.ButtonUser1.Text = "Reset"
            End If
        End If

        ' The tester interface is reopened after each successful connection whenever it was left
        ' enabled in the dialog.
        If Me.mTesterIfDialog.TesterIfEnabled Then
            Me.OpenTesterIf()
        End If

        Me.OnModeChange()
    End Sub

    Private Sub TifEventHandler(ByVal aEventType As LeTesterInterface.TifEvent)

        ' The test in progress is stopped first, whatever the event type.
        Me.StopCurrentTest()

        'reset tests
        If aEventType = LeTesterInterface.TifEvent.RESET OrElse aEventType = LeTesterInterface.TifEvent.RECONNECT Then
            Me.ResetTests()
        End If

        'disconnect device
        If aEventType = LeTesterInterface.TifEvent.RECONNECT Then
            ' When the user chose to reconnect after a comms error, the interface closes and the
            ' device reconnects.
            ' Any other event leaves it open and locks out local tests and resets, which
            ' CloseTesterIf later re-enables.
            Me.CloseTesterIf()

            ' Closing the interface first re-enables the tests and reset buttons, so the reconnect
            ' starts from the normal local mode.
            Me.ReConnect()

            'dim controls
            Me.ResetUI()
        Else
            'disable tests
            Me.EnableTests(False)
            'disable chip reset buttons
            Me.EnableControl(ButtonUser1, False)
            ' Only CloseTesterIf re-enables these buttons, so they stay disabled for as long as
            ' the interface remains open.
            Me.EnableControl(ButtonUser2, False)
        End If

    End Sub

    Private Sub TesterIfReport(ByVal aMessage As String)
        ' Passed as the report delegate to both LeDutTe and the tester interface, so all of their
        ' messages go to the log window.
        Report(IReporter.ReportWindows.LOG, aMessage)
    End Sub

    Public Sub ConfigureTesterIf()

        Dim lOk As Boolean = True
        ' A warning is shown only when an interface object exists and reports Initiated. If the
        ' user answers anything but Yes, nothing is closed or changed.
        If Not Me.mTesterIf Is Nothing AndAlso Me.mTesterIf.Initiated Then
            'warn user to disable TIF before reconfiguring
            If MessageBox.Show("Tester interface is active. Reconfiguring will cause any running tests to terminate, and may cause the test equipment to report errors." + vbCrLf + " Continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
                lOk = False
            End If
        End If

        If lOk Then
            ' The interface is closed before the modal dialog opens and is reopened only if it is
            ' still enabled afterwards. Disabling it in the dialog therefore leaves it closed.
            Me.CloseTesterIf()
            Me.mTesterIfDialog.ShowDialog()
            If Me.mTesterIfDialog.TesterIfEnabled Then
                Me.OpenTesterIf()
            End If
        End If

    End Sub

    Private Sub OpenTesterIf()

        ' The DUT adapter wraps this control's engine. Both interface variants receive it along
        ' with the same report and event callbacks.
        Dim lLeDut As LeDutTe = New LeDutTe(New LeDutTe.ReportDelegate(AddressOf Me.TesterIfReport), Me.TestEngine)
        If Me.mTesterIfDialog.TesterIfProtocol = LeTesterInterface.UartProtocol.TWO_WIRE Then
            Me.mTesterIf = New LeTesterInterfaceTwoWire(New LeTesterInterface.ReportDelegate(AddressOf Me.TesterIfReport), New LeTesterInterface.TifEventDelegate(AddressOf Me.TifEventHandler), lLeDut)
        Else
            Me.mTesterIf = New LeTesterInterfaceHci(New LeTesterInterface.ReportDelegate(AddressOf Me.TesterIfReport), New LeTesterInterface.TifEventDelegate(AddressOf Me.TifEventHandler), lLeDut)
        End If
        ' If Open fails to connect, mTesterIf still holds the unconnected object. No mode change
        ' is raised, and CloseTesterIf later skips it because Connected is False.
        Me.mTesterIf.Open(Me.mTesterIfDialog.TesterIfPort, Me.mTesterIfDialog.TesterIfBaud)

        If Me.mTesterIf.Connected Then
            Report(IReporter.ReportWindows.LOG, "*** LE TESTER INTERFACE ENABLED ***")
            Me.OnModeChange()
        End If

    End Sub

    Private Sub CloseTesterIf()

        ' Does nothing unless an interface is connected, so it is safe to call before
        ' configuration or after a failed open.
        If Not Me.mTesterIf Is Nothing AndAlso Me.mTesterIf.Connected Then
            Me.mTesterIf.Close()

            Me.EnableTests(True)

            ' Enabling ButtonUser2 does not make it visible again; on family 4 chips it stays
            ' hidden from ConnectionSuccess.
            Me.EnableControl(ButtonUser1, True)
            Me.EnableControl(ButtonUser2, True)

            Report(IReporter.ReportWindows.LOG, "*** LE TESTER INTERFACE DISABLED ***")
            Me.OnModeChange()
        End If

    End Sub

    Private Sub OnModeChange()
        ' Every instance reports through the same shared event.
        RaiseEvent ModeChange(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' The engine is created right after InitializeComponent so that the Transport setter and the
    ''' connection handlers can reach it. These labels are defaults that ConnectionSuccess may
    ''' change.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Me.InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.TestEngine = New Device(Me)

        ' Set control buttons labels
        Me.ButtonUser1.Text = "Cold Reset"
        Me.ButtonUser2.Text = "Warm Reset"
        Me.Option1.Text = "Standard"
        Me.Option2.Text = "BER"
    End Sub

    Protected Overrides Sub OnButtonUser1Click(ByVal e As System.EventArgs)
        ' The reset calls return 1 for success and 0 for failure. Any other value is taken as a
        ' lost engine handle: the control reconnects and leaves the buttons disabled for the
        ' reconnect to restore.
        Dim lRetVal As Integer
        Dim lMessage As String

        Me.StopCurrentTest()

        ' Disable the buttons until reset is completed
        Me.EnableButtons(False)

        ' Same condition ConnectionSuccess uses to relabel ButtonUser1, so the button's text and
        ' the reset it performs agree.
        If Me.TestEngine.ChipFamily = 4 AndAlso Me.TestEngine.ChipType <> XapHelper.ChipTypes.CYW4343x_A2 Then
            lMessage = "reset"
            lRetVal = teChipReset(Me.TestEngine.TestEngineHandle, 0)
            If lRetVal = 1 Then
                ' Waits one second after a successful reset before the tests are reset and success
                ' is reported.
                System.Threading.Thread.Sleep(1000)
            End If
        Else
            lMessage = "cold reset"
            lRetVal = bccmdSetColdReset(Me.TestEngine.TestEngineHandle, 2000)
        End If

        If lRetVal = 1 Then
            Me.ResetTests()
            Report(IReporter.ReportWindows.RESULTS, String.Format("Chip {0} : success", lMessage))

            ' Enable buttons again
            Me.EnableButtons(True)
        ElseIf lRetVal = 0 Then
            ' Restore buttons if test failed
            Report(IReporter.ReportWindows.RESULTS, String.Format("Chip {0} : failed", lMessage))

            Me.EnableButtons(True)
        Else
            Report(IReporter.ReportWindows.RESULTS, "Invalid truetest handle. Attempting reconnection")
            ' TT handle was lost
            MyBase.ReConnect()
        End If

        ' The base handler runs last on every path, including after a reconnect.
        MyBase.OnButtonUser1Click(e)
    End Sub

    Protected Overrides Sub OnButtonUser2Click(ByVal e As System.EventArgs)
        Dim lRetVal As Integer

        Me.StopCurrentTest()

        ' Disable the buttons until reset is completed
        Me.EnableButtons(False)

        ' Return values are handled the same way as for ButtonUser1: 1 for success, 0 for failure,
        ' and anything else triggers a reconnect.
        lRetVal = bccmdSetWarmReset(Me.TestEngine.TestEngineHandle, 2000)

        If lRetVal = 1 Then
            Me.ResetTests()
            Report(IReporter.ReportWindows.RESULTS, "Chip warm reset : success")

            ' Enable buttons again
            Me.EnableButtons(True)
        ElseIf lRetVal = 0 Then
            ' Restore buttons if test failed
            Report(IReporter.ReportWindows.RESULTS, "Chip warm reset : failed")

            Me.EnableButtons(True)
        Else
            Report(IReporter.ReportWindows.RESULTS, "Invalid truetest handle. Attempting reconnection")
            ' TT handle was lost
            MyBase.ReConnect()
        End If

        MyBase.OnButtonUser2Click(e)
    End Sub

    Protected Overrides Function IsTestValid(ByVal aTheTest As TestBase) As Boolean
        Dim lTest As Test

        ' Starts from the test's own validity. A test that needs HQ is then also rejected when the
        ' chip lacks HQ support.
        IsTestValid = aTheTest.GetExecuteValidity()
        If IsTestValid AndAlso aTheTest.GetType().IsSubclassOf(GetType(TestBase)) Then
            lTest = CType(aTheTest, Test)

            ' Or, not OrElse, so ChipSupportsHq is read even for tests that do not need HQ.
            ' Example: RequiresHq True with ChipSupportsHq False gives False Or False, so the test
            ' is invalid.
            IsTestValid = (Not lTest.RequiresHq) Or Me.TestEngine.ChipSupportsHq
        End If
    End Function

    'return false if the requested test is not supported
    Protected Overrides Function ReportTestValidity(ByVal aTheTest As TestBase) As Boolean
        Dim lTest As Test

        ' Same rule as IsTestValid, but an HQ rejection is also written to the log.
        ReportTestValidity = aTheTest.GetExecuteValidity()

        If ReportTestValidity AndAlso aTheTest.GetType().IsSubclassOf(GetType(TestBase)) Then
            lTest = CType(aTheTest, Test)

            ReportTestValidity = (Not lTest.RequiresHq) Or Me.TestEngine.ChipSupportsHq

            If Not ReportTestValidity Then
                Report(IReporter.ReportWindows.LOG, "Test disabled: Transport supporting HQ required")
            End If
        End If
    End Function

    Protected Overrides Function ConfigureDevice() As Boolean
        Dim lRetVal As Byte
        Dim lSucceeded As Boolean

        lRetVal = Me.TestEngine.GetChipVersion()
        ' Only a GetChipVersion return of exactly 1 counts as configured; any other byte fails.
        lSucceeded = lRetVal = 1

        Return lSucceeded
    End Function

    ' Define the list of tests here
    Protected Overrides Sub DefineTests()
        ' The order of the AddTest calls is the order of the test list, and NoTest.Instance
        ' entries separate the groups. The flags set in this Select are used by the branches
        ' further down.
        Dim lTimingInIfSupported As Boolean = False
        Dim lHydra As Boolean = False
        Dim lHydraReg As Boolean = False

        Select Case Me.TestEngine.ChipFamily
            Case 1
                ' The probe passes &HFFFF for all three arguments. Any result other than 2 selects
                ' the If variants of the PCM tests; a result of 2 selects the plain PcmLb,
                ' PcmExtLb, PcmTone and PcmTimingIn tests later on.
                lTimingInIfSupported = radiotestPcmTimingInIf(Me.TestEngine.TestEngineHandle, &HFFFF, &HFFFF, &HFFFF) <> 2
            Case 4
                lTimingInIfSupported = True

                ' Every family 4 chip except CYW4343x_A2 is treated as Hydra and handled through
                ' registers, which affects the PIO and ProvokeFault choices below.
                If Me.TestEngine.ChipType <> XapHelper.ChipTypes.CYW4343x_A2 Then
                    lHydra = True
                    'force Hydra dsp part to be done using register
                    lHydraReg = True
                End If
        End Select

        ' Radio tests
        If Me.TestEngine.ChipUsesQHci Then

            AddTest(New RadTxCwStartTest)
            AddTest(New RadTxContStartTest)
            AddTest(New RadRxContStartTest)
            AddTest(New RadTxPktStartTest)
            AddTest(New RadRxPktStartTest)
            AddTest(New RadQhsStartTest)
            AddTest(New RadLeTxBurstTest)
            AddTest(New RadTxEnhancedTest)
            AddTest(New RadRxEnhancedTest)

            AddTest(New RadStopTest)
            AddTest(NoTest.Instance)

            AddTest(New RadPowerTableGetTest)
            AddTest(New RadPowerTableSetTest)
            AddTest(New RadSetAfhChannels)

        Else
            AddTest(New PauseTest)
            AddTest(New RadioStatusTest)
            AddTest(New RadioStatusFullTest)
            AddTest(NoTest.Instance)

            AddTest(New TxStartTest)
            AddTest(New TxData1Test)
            AddTest(New TxData2Test)
            AddTest(New TxData3Test)
            AddTest(New TxData4Test)
            AddTest(NoTest.Instance)

            AddTest(New RxStart1Test)
            AddTest(New RxStart2Test)
            AddTest(New RxData1Test)
            AddTest(New RxData2Test)
            AddTest(New Ber1Test)
            AddTest(New Ber2Test)
            AddTest(NoTest.Instance)

            AddTest(New LoopBackTest)
            AddTest(New BerLoopBackTest)
        End If

        AddTest(NoTest.Instance)

        'chip related
        AddTest(New EnableDutModeTest)
        AddTest(NoTest.Instance)

        If Not Me.TestEngine.ChipUsesQHci Then
            AddTest(New CfgFreqTest)
            AddTest(New CfgFreqMsTest)
            AddTest(New CfgPktTest)
            AddTest(New CfgBerTest)
            AddTest(New CfgTxIfTest)
            If Me.TestEngine.ChipFamily = 1 Then
                AddTest(New CfgXtalFtrimTest)
            End If
            AddTest(New CfgUapLapTest)
            AddTest(New CfgIqTrimTest)
            AddTest(New CfgTxTrimTest)
            If Me.TestEngine.ChipFamily = 1 Then
                AddTest(New CfgLoLvlTest)
                AddTest(New CfgTxPaAttenTest)
            End If
            AddTest(New CfgHoppingSeqTest)
            AddTest(New CfgTxPowerTest)
            AddTest(NoTest.Instance)
        End If

        ' Relies on the enum's numeric order. Family 4 types numbered at or above CYW4343x_A0 get
        ' the enhanced BLE tests; every other chip, including all family 1 chips, gets the basic
        ' ones.
        If Me.TestEngine.ChipFamily = 4 AndAlso CByte(Me.TestEngine.ChipType) >= CByte(XapHelper.ChipTypes.CYW4343x_A0) Then
            AddTest(New BleRadioTxTestEnhanced)
            AddTest(New BleRadioRxTestEnhanced)
            AddTest(New BleRadioEndTestEnhanced)
        Else
            AddTest(New BleRadioTxTestBasic)
            AddTest(New BleRadioRxTestBasic)
            AddTest(New BleRadioEndTestBasic)
        End If
        AddTest(NoTest.Instance)

        ' Frequency trim depends on the family. Family 1 sets the crystal offset, the A2 trims
        ' through registers, and other family 4 chips use SetHcFreqTrimsTest.
        If Me.TestEngine.ChipFamily = 1 Then
            AddTest(New SetXtalOffsetTest)
            AddTest(New GetFreqOffsetTest)
        ElseIf Me.TestEngine.ChipFamily = 4 Then
            If Me.TestEngine.ChipType = XapHelper.ChipTypes.CYW4343x_A2 Then
                AddTest(New SetHcFreqTrimTestReg)
            Else
                AddTest(New SetHcFreqTrimsTest)
            End If
        End If
        AddTest(NoTest.Instance)

        ' Hydra chips use banked PIO access. Otherwise PioTest.SupportExtended chooses between the
        ' 32-bit and 16-bit versions.
        If lHydra Then
            AddTest(New SetPioTestBanked)
            AddTest(New ReadPioTestBanked)
        Else
            If PioTest.SupportExtended() Then
                AddTest(New SetPioTest32)
                AddTest(New ReadPioTest32)
            Else
                AddTest(New SetPioTest16)
                AddTest(New ReadPioTest16)
            End If
        End If

        ' And binds tighter than Or in VB, so this reads (family 4 and not A2) or family 1.
        ' Example: an A2 in family 4 gives False Or False, so no ADC test is added.
        If Me.TestEngine.ChipFamily = 4 AndAlso Me.TestEngine.ChipType <> XapHelper.ChipTypes.CYW4343x_A2 _
            Or Me.TestEngine.ChipFamily = 1 Then
            AddTest(New ReadAdcTest)
        End If

        If Me.TestEngine.ChipFamily = 4 Then
            If Me.TestEngine.ChipType = XapHelper.ChipTypes.CYW4373 Then
                AddTest(New ReadCSenseTest)
            End If
            AddTest(New NfcTest)
            AddTest(New CheckLicenseTest)
            AddTest(New AppDisableTest)
        End If

        ' lHydraReg is set only for family 4 chips other than the A2, so they never get
        ' ProvokeFaultTest.
        If Not lHydraReg Then
            'do not read the Panic Arg for generic chip
            AddTest(New ProvokeFaultTest)
        End If

        AddTest(New ReadChipVersionTest)
        AddTest(NoTest.Instance)

        ' Family 4 chips choose between the two audio test sets by chip type. Family 1 chips
        ' choose the PCM variant from the timing-interface probe and also get codec, CTS/RTS,
        ' settle and deep-sleep tests. Other families get no audio tests.
        If Me.TestEngine.ChipFamily = 4 Then
            If Me.TestEngine.ChipType = XapHelper.ChipTypes.CYW4343x_A2 Then
                'only 4343x_A2 has v1.4 audio interface
                AddTest(New PcmLbCallavioTest)
                AddTest(New PcmExtLbCallavioTest)
                AddTest(New PcmToneCallavioTest)
                AddTest(New PcmToneStereoCallavioTest)
            Else
                'compatible with BC9 audio interface (v1.5)
                AddTest(New StartAudioLoopbackTest)
                AddTest(New StopAudioLoopbackTest)
                AddTest(New StartAudioToneTest)
                AddTest(New StopAudioToneTest)
            End If
        ElseIf Me.TestEngine.ChipFamily = 1 Then
            If lTimingInIfSupported Then
                AddTest(New PcmLbIfTest)
                AddTest(New PcmExtLbIfTest)
                AddTest(New PcmToneIfTest)
                AddTest(New PcmTimingInIfTest)
            Else
                AddTest(New PcmLbTest)
                AddTest(New PcmExtLbTest)
                AddTest(New PcmToneTest)
                AddTest(New PcmTimingInTest)
            End If
            AddTest(New StereoCodecLbTest)
            AddTest(New PcmToneStereoTest)
            AddTest(New CtsRtsLbTest)
            AddTest(New SettleTest)
            AddTest(New DeepSleepTest)
        End If

        AddTest(NoTest.Instance)
    End Sub

    ' Set test parameters
    Protected Overrides Function OnSetTestParameters(ByVal aTheTest As TestBase) As System.Collections.Generic.List(Of TestParameter)
        ' The parameter list is copied, so removing entries here leaves the test's own list
        ' untouched.
        Dim lList As List(Of TestParameter) = New List(Of TestParameter)(aTheTest.Parameters)
        Dim lTest As System.Type = aTheTest.GetType()

        ' Limit parameters for rx start tests unless the chip is BC5
        If lTest Is GetType(RxStart1Test) OrElse lTest Is GetType(RxStart2Test) Then
            ' The name comparison ignores case. The match on test type is exact, so subclasses of
            ' the two RX start tests are not trimmed.
            If String.Compare(Me.TestEngine.ChipName, "BC5", True) <> 0 Then
                ' Removes the two parameters at indices 3 and 4. The test must have at least five
                ' parameters, or RemoveRange throws.
                lList.RemoveRange(3, 2)
            End If
        End If

        Return lList
    End Function

    Protected Overrides Sub PerformTest(ByVal aTheTest As TestBase)
        Dim lResult As String
        Dim lRetVal As Integer
        Dim lPeriod As Integer

        Try
            lResult = ""
            ' RunTest fills lResult with a format string whose {0} placeholder receives
            ' "successful" or "failed". An empty result logs nothing.
            lRetVal = aTheTest.RunTest(lResult)

            If Not String.IsNullOrEmpty(lResult) Then
                If lRetVal = 1 Then
                    Report(IReporter.ReportWindows.LOG, String.Format(lResult, "successful"))
                Else
                    Report(IReporter.ReportWindows.LOG, String.Format(lResult, "failed"))
                End If
            End If

            ' Only enable continuous test if Test was successful
            If lRetVal = 1 Then
                ' A test becomes the continuous test only if RunTest returned 1, continuous mode
                ' is enabled and its period is nonzero.
                lPeriod = aTheTest.GetContinuousTestPeriod

                If aTheTest.ContinuousEnabled AndAlso lPeriod <> 0 Then
                    Me.ContinuousTest = aTheTest
                End If
            End If
        Catch lException As OverflowException
            ' An overflow is reported as a bad parameter value. Every other exception is logged
            ' with its message, so nothing propagates to the caller.
            Report(IReporter.ReportWindows.LOG, "Overflow during parameter conversion. Correct the parameter value(s).")
        Catch lException As Exception
            Report(IReporter.ReportWindows.LOG, "Exception thrown by test: " & lException.Message)
        End Try
    End Sub

    Protected Overrides Function PerformContinuousTest(ByVal aTheTest As TestBase) As Boolean
        Dim lResult As Boolean = False

        ' Only a return value of 1 counts as success; every other value gives False.
        If (aTheTest.PerformContinuousTest() = 1) Then
            lResult = True
        End If

        Return lResult
    End Function

End Class
