Namespace TestControl

    ''' <summary>
    ''' The plug-in control: the list of tests for the connected chip, the selected test's
    ''' parameters, Run and Stop, two user buttons, the choice of view and three report windows.
    ''' A subclass defines the device and the tests; the host sets Transport and calls Connect.
    ''' </summary>
    Public Class TestControlBase
        Inherits UserControl
        Implements IReporter

        ''' <summary>
        ''' Item i of this list and mTests(i) are always the same test, because AddTest adds to both
        ''' and Connect clears both. SelectedTest relies on that.
        ''' </summary>
        Protected Friend WithEvents ListTests As New ListBox With {.Name = "ListTests", .Dock = DockStyle.Fill, .IntegralHeight = False}
        ''' <summary>
        ''' Column 0 holds the parameter's name and is read-only. Column 1 holds its text. Each
        ''' row's Tag is the TestParameter it edits.
        ''' </summary>
        Protected Friend WithEvents GridParameters As New DataGridView With {.Name = "GridParameters", .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Protected Friend WithEvents ButtonRun As Button = NewButton("ButtonRun", "Run")
        Protected Friend WithEvents ButtonStop As Button = NewButton("ButtonStop", "Stop")
        Protected Friend WithEvents ButtonUser1 As Button = NewButton("ButtonUser1", "User 1")
        Protected Friend WithEvents ButtonUser2 As Button = NewButton("ButtonUser2", "User 2")
        ''' <summary>
        ''' Option1 starts checked, matching mActiveWindow's RESULTS default.
        ''' </summary>
        Protected Friend WithEvents Option1 As New RadioButton With {.Name = "Option1", .Text = "Results", .AutoSize = True, .Checked = True}
        Protected Friend WithEvents Option2 As New RadioButton With {.Name = "Option2", .Text = "Snapshot", .AutoSize = True}
        Protected Friend TextResults As TextBox = NewWindow("TextResults")
        Protected Friend TextSnapshot As TextBox = NewWindow("TextSnapshot")
        Protected Friend TextControl As TextBox = NewWindow("TextControl")

        ''' <summary>
        ''' A WinForms timer, so ticks and polls run on the UI thread. It runs one tick at a time,
        ''' because mTimer_Tick stops it and the ContinuousTest setter restarts it.
        ''' </summary>
        Private WithEvents mTimer As New Timer
        Private ReadOnly mTests As New List(Of TestBase)
        Private mTransport As Global.TELDEDOR.HostTools.Common.Transport.ITransport
        Private mDevice As IDeviceControl
        Private mContinuousTest As TestBase
        Private mActiveWindow As IReporter.ReportWindows = IReporter.ReportWindows.RESULTS
        ''' <summary>
        ''' True while the control itself writes grid cells, so CellValueChanged does not parse them
        ''' back.
        ''' </summary>
        Private mFilling As Boolean

        ''' <summary>Raised by Connect once the tests for the connected chip are shown.</summary>
        Public Event ConnectionSuccess As EventHandler

        ''' <summary>
        ''' Builds the layout in code: the list on the left, and the grid, buttons and three windows
        ''' stacked on the right.
        ''' </summary>
        Public Sub New()
            GridParameters.Columns.Add("Parameter", "Parameter")
            GridParameters.Columns.Add("Value", "Value")
            GridParameters.Columns(0).ReadOnly = True
            Dim lButtons As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True}
            lButtons.Controls.AddRange({ButtonRun, ButtonStop, ButtonUser1, ButtonUser2, Option1, Option2})
            Dim lLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 5}
            lLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
            lLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 70))
            ' Row heights in percent for the grid, buttons, results, snapshot and control window.
            ' The 0 makes the button row AutoSize instead, and the percent rows share what
            ' remains: 25 gives the grid a quarter of it.
            For Each lHeight As Single In {25, 0, 35, 20, 20}
                lLayout.RowStyles.Add(If(lHeight = 0, New RowStyle(SizeType.AutoSize), New RowStyle(SizeType.Percent, lHeight)))
            Next
            lLayout.Controls.Add(ListTests, 0, 0)
            ' The list spans all five rows of the left 30% column.
            lLayout.SetRowSpan(ListTests, 5)
            lLayout.Controls.Add(GridParameters, 1, 0)
            lLayout.Controls.Add(lButtons, 1, 1)
            lLayout.Controls.Add(TextResults, 1, 2)
            lLayout.Controls.Add(TextSnapshot, 1, 3)
            lLayout.Controls.Add(TextControl, 1, 4)
            Controls.Add(lLayout)
            Size = New Size(640, 480)
        End Sub

        Private Shared Function NewButton(ByVal aName As String, ByVal aText As String) As Button
            Return New Button With {.Name = aName, .Text = aText, .AutoSize = True}
        End Function

        Private Shared Function NewWindow(ByVal aName As String) As TextBox
            Return New TextBox With {.Name = aName, .Multiline = True, .ReadOnly = True, .WordWrap = False,
                .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 8.25!)}
        End Function

        Public Property Transport As Global.TELDEDOR.HostTools.Common.Transport.ITransport
            Get
                Return mTransport
            End Get
            Set(ByVal value As Global.TELDEDOR.HostTools.Common.Transport.ITransport)
                ' Only stored. Connect reads it, so a new transport takes effect at the next
                ' Connect or ReConnect.
                mTransport = value
            End Set
        End Property

        ''' <summary>The device all tests use (TestBase.mDeviceControl).</summary>
        Protected Property DeviceControl As IDeviceControl
            Get
                Return mDevice
            End Get
            Set(ByVal value As IDeviceControl)
                mDevice = value
                ' TestBase.mDeviceControl is Shared, so every test of every control uses the
                ' device last set here.
                TestBase.mDeviceControl = value
            End Set
        End Property

        ''' <summary>
        ''' The test being polled: setting it polls its PerformContinuousTest every
        ''' GetContinuousTestPeriod ms until a poll fails, the test clears ContinuousEnabled or
        ''' StopCurrentTest is called.
        ''' </summary>
        Protected Property ContinuousTest As TestBase
            Get
                Return mContinuousTest
            End Get
            Set(ByVal value As TestBase)
                ' Stopped first, so a tick of the previous test cannot fire after the swap.
                mTimer.Stop()
                mContinuousTest = value
                If value IsNot Nothing Then
                    Dim lPeriod As Integer = value.GetContinuousTestPeriod()
                    ' A period of 0 or less marks a test that does not poll, so it is not kept as
                    ' the continuous test.
                    If lPeriod > 0 Then
                        mTimer.Interval = lPeriod
                        mTimer.Start()
                    Else
                        mContinuousTest = Nothing
                    End If
                End If
            End Set
        End Property

        Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
            ' Stopped during the poll, so a poll that pumps messages, such as one showing a
            ' message box, cannot start a second, overlapping poll.
            mTimer.Stop()
            Dim lTest As TestBase = mContinuousTest
            ' A test ends its own polling by clearing ContinuousEnabled. The next tick then drops
            ' it without polling.
            If lTest Is Nothing OrElse Not lTest.ContinuousEnabled Then
                mContinuousTest = Nothing
                Return
            End If
            Dim lContinue As Boolean = PerformContinuousTest(lTest)
            ' Something that ran during the poll, such as Stop, Run or Connect, may have replaced
            ' or cleared the continuous test; that choice then stands and the timer is not
            ' restarted. Otherwise the setter restarts the timer with the period read again, or
            ' clears the test after a failed poll.
            If mContinuousTest Is lTest Then
                ContinuousTest = If(lContinue, lTest, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Opens the device on Transport, configures it and shows the tests it supports. On
        ''' failure says why in the control window and returns False.
        ''' </summary>
        Public Function Connect() As Boolean
            ' Called from another thread, Connect runs on the UI thread through Invoke and hands
            ' back the result from there.
            If InvokeRequired Then Return CBool(Invoke(New Func(Of Boolean)(AddressOf Connect)))
            ' The previous test, list and grid are dropped before the attempt, so a failed
            ' connection leaves nothing listed.
            StopCurrentTest()
            mTests.Clear()
            ListTests.Items.Clear()
            GridParameters.Rows.Clear()
            Dim lError As String = Nothing
            ' A subclass sets DeviceControl. Without it, or without a transport, nothing is tried.
            If mTransport Is Nothing OrElse mDevice Is Nothing Then
                lError = "no transport set"
            ElseIf Not mDevice.Connect() Then
                ' Disconnect is called on both failure paths before False is returned.
                mDevice.Disconnect()
                lError = "cannot open " & mTransport.Port
            ElseIf Not ConfigureDevice() Then
                mDevice.Disconnect()
                lError = "the device could not be configured"
            End If
            If lError IsNot Nothing Then
                Report(IReporter.ReportWindows.LOG, "Connection failed: " & lError)
                ' ResetUI dims the tests and buttons unless the device still reports Connected.
                ResetUI()
                Return False
            End If
            ' Tests are defined only after ConfigureDevice, so a subclass can choose them by what
            ' the configured chip reports.
            DefineTests()
            ResetUI()
            Report(IReporter.ReportWindows.LOG, "Connected to " & mTransport.Port)
            ' Raised last, after the list is filled and enabled and the log line is written.
            RaiseEvent ConnectionSuccess(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>Disconnects the device and connects again.</summary>
        Public Sub ReConnect()
            If InvokeRequired Then
                Invoke(New Action(AddressOf ReConnect))
                Return
            End If
            StopCurrentTest()
            ' Disconnects only when a device was set. Connect itself reports the missing device.
            If mDevice IsNot Nothing Then mDevice.Disconnect()
            Connect()
        End Sub

        Protected Sub AddTest(ByVal aTest As TestBase)
            aTest.mReporter = Me
            mTests.Add(aTest)
            ' Every test is added, even an unsupported one, to keep the list and mTests aligned.
            ' The separator shows as an empty line, and an unsupported test as its name plus "
            ' (n/a)", so a lookup by its bare name does not find it.
            ListTests.Items.Add(If(aTest Is NoTest.Instance, "", If(IsTestValid(aTest), aTest.Name, aTest.Name & " (n/a)")))
        End Sub

        Public Sub StopCurrentTest()
            If InvokeRequired Then
                Invoke(New Action(AddressOf StopCurrentTest))
                Return
            End If
            ' The ContinuousTest setter stops the timer, so no further poll runs.
            ContinuousTest = Nothing
        End Sub

        ''' <summary>Resets every test, as after a chip reset.</summary>
        Protected Sub ResetTests()
            If InvokeRequired Then
                Invoke(New Action(AddressOf ResetTests))
                Return
            End If
            ' Runs on the UI thread, where polls also run, so a Reset never overlaps a poll.
            For Each lTest As TestBase In mTests
                lTest.Reset()
            Next
        End Sub

        ''' <summary>Enables the tests and buttons while the device is connected, dims them otherwise.</summary>
        Protected Sub ResetUI()
            If InvokeRequired Then
                Invoke(New Action(AddressOf ResetUI))
                Return
            End If
            ' Connected decides both calls. With no device, or after a failed Connect, the list,
            ' grid and all four buttons are disabled.
            Dim lConnected As Boolean = mDevice IsNot Nothing AndAlso mDevice.Connected
            EnableTests(lConnected)
            EnableButtons(lConnected)
        End Sub

        ''' <summary>Enables or disables choosing, editing and running tests.</summary>
        Protected Sub EnableTests(ByVal aEnable As Boolean)
            ' Covers the list, the grid, Run and Stop, but not the user buttons; EnableButtons
            ' covers the four buttons but not the list and grid. Invoke waits, so the state is set
            ' when the call returns.
            If InvokeRequired Then
                Invoke(New Action(Of Boolean)(AddressOf EnableTests), aEnable)
                Return
            End If
            ListTests.Enabled = aEnable
            GridParameters.Enabled = aEnable
            ButtonRun.Enabled = aEnable
            ButtonStop.Enabled = aEnable
        End Sub

        Protected Sub EnableControl(ByVal aControl As Control, ByVal aEnable As Boolean)
            If InvokeRequired Then
                Invoke(New Action(Of Control, Boolean)(AddressOf EnableControl), aControl, aEnable)
                Return
            End If
            aControl.Enabled = aEnable
        End Sub

        ''' <summary>Enables or disables Run, Stop and the two user buttons.</summary>
        Protected Sub EnableButtons(ByVal aEnable As Boolean)
            If InvokeRequired Then
                Invoke(New Action(Of Boolean)(AddressOf EnableButtons), aEnable)
                Return
            End If
            ButtonRun.Enabled = aEnable
            ButtonStop.Enabled = aEnable
            ButtonUser1.Enabled = aEnable
            ButtonUser2.Enabled = aEnable
        End Sub

        ''' <summary>
        ''' Reached through ButtonUser1_Click. It is empty here, so the button does nothing unless a
        ''' subclass overrides it.
        ''' </summary>
        Protected Overridable Sub OnButtonUser1Click(ByVal e As EventArgs)
        End Sub

        Protected Overridable Sub OnButtonUser2Click(ByVal e As EventArgs)
        End Sub

        ''' <summary>Whether the test is listed as runnable.</summary>
        Protected Overridable Function IsTestValid(ByVal aTheTest As TestBase) As Boolean
            ' Decides only the " (n/a)" suffix in AddTest. ButtonRun_Click checks again through
            ' ReportTestValidity.
            Return aTheTest.GetExecuteValidity()
        End Function

        ''' <summary>Whether the test may run now; says why not in the control window.</summary>
        Protected Overridable Function ReportTestValidity(ByVal aTheTest As TestBase) As Boolean
            ' The function name serves as the result variable and is set before the report.
            ReportTestValidity = aTheTest.GetExecuteValidity()
            ' The separator is refused silently, so pressing Run on a blank line logs nothing.
            If Not ReportTestValidity AndAlso aTheTest IsNot NoTest.Instance Then
                Report(IReporter.ReportWindows.LOG, aTheTest.Name & ": not supported by this device")
            End If
        End Function

        ''' <summary>Called after the device connected; False fails the connection.</summary>
        Protected Overridable Function ConfigureDevice() As Boolean
            Return True
        End Function

        ''' <summary>Adds the tests for the connected chip with AddTest.</summary>
        Protected Overridable Sub DefineTests()
        End Sub

        ''' <summary>The parameters shown for the test.</summary>
        Protected Overridable Function OnSetTestParameters(ByVal aTheTest As TestBase) As List(Of TestParameter)
            Return aTheTest.Parameters
        End Function

        ''' <summary>Runs the test, reports the outcome and starts polling a continuous test.</summary>
        Protected Overridable Sub PerformTest(ByVal aTheTest As TestBase)
            Dim lReport As String = ""
            ' RunTest fills lReport with a format whose {0} becomes the outcome. With "CW TX {0}"
            ' and result 1 (c_host_Clean_Exit) this logs "CW TX successful"; any other result logs
            ' "CW TX failed". An empty report logs nothing.
            Dim lResult As Integer = aTheTest.RunTest(lReport)
            If Not String.IsNullOrEmpty(lReport) Then
                Report(IReporter.ReportWindows.LOG, String.Format(lReport, If(lResult = TestBase.c_host_Clean_Exit, "successful", "failed")))
            End If
            ' Polling starts only after a successful run of a test with ContinuousEnabled. A
            ' failed run never polls.
            If lResult = TestBase.c_host_Clean_Exit AndAlso aTheTest.ContinuousEnabled Then ContinuousTest = aTheTest
        End Sub

        ''' <summary>One poll of the continuous test; False ends polling.</summary>
        Protected Overridable Function PerformContinuousTest(ByVal aTheTest As TestBase) As Boolean
            ' Only 1 keeps polling. The TestBase default of 0 ends polling after the first poll.
            Return aTheTest.PerformContinuousTest() = TestBase.c_host_Clean_Exit
        End Function

        Public Sub Report(Optional ByVal aWindow As IReporter.ReportWindows = IReporter.ReportWindows.RESULTS, Optional ByVal aText As String = "") Implements IReporter.Report
            ' From another thread the line is posted with BeginInvoke and the caller does not
            ' wait. It appears once the UI thread handles its messages, in posting order.
            If InvokeRequired Then
                BeginInvoke(New Action(Of IReporter.ReportWindows, String)(AddressOf Report), aWindow, aText)
                Return
            End If
            ' Every call adds a line break, so an empty text gives an empty line.
            Window(aWindow).AppendText(aText & Environment.NewLine)
        End Sub

        Public Sub ReportBits(ByVal aWindow As IReporter.ReportWindows, ByVal aFormat As String, ByVal aValue As UInteger) Implements IReporter.ReportBits
            ' CLng widens the unsigned value so the base-2 Convert.ToString gives its plain binary
            ' digits, padded to 32. Example: format "0x{0:X}" with 5 gives "0x5
            ' 00000000000000000000000000000101".
            Report(aWindow, String.Format(aFormat, aValue) & "  " & Convert.ToString(CLng(aValue), 2).PadLeft(32, "0"c))
        End Sub

        Public Sub Clear(ByVal aWindow As IReporter.ReportWindows) Implements IReporter.Clear
            If InvokeRequired Then
                ' Posted like Report, so a clear from a worker keeps its place among that worker's
                ' posted lines.
                BeginInvoke(New Action(Of IReporter.ReportWindows)(AddressOf Clear), aWindow)
                Return
            End If
            Window(aWindow).Clear()
        End Sub

        Public ReadOnly Property ActiveReportWindow As IReporter.ReportWindows Implements IReporter.ActiveReportWindow
            Get
                Return mActiveWindow
            End Get
        End Property

        Private Function Window(ByVal aWindow As IReporter.ReportWindows) As TextBox
            Select Case aWindow
                Case IReporter.ReportWindows.RESULTS
                    Return TextResults
                Case IReporter.ReportWindows.TEST_SPECIFIC
                    Return TextSnapshot
                ' LOG, and any value other than RESULTS and TEST_SPECIFIC, goes to the control
                ' window.
                Case Else
                    Return TextControl
            End Select
        End Function

        Private Function SelectedTest() As TestBase
            ' The selection index maps straight into mTests because the list and mTests stay
            ' aligned.
            Return If(ListTests.SelectedIndex < 0, Nothing, mTests(ListTests.SelectedIndex))
        End Function

        Private Sub ListTests_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListTests.SelectedIndexChanged
            ' Rows.Add raises CellValueChanged. mFilling keeps those events from being parsed as
            ' user edits.
            mFilling = True
            GridParameters.Rows.Clear()
            Dim lTest As TestBase = SelectedTest()
            ' With no selection, or with the separator selected, the grid stays empty.
            If lTest IsNot Nothing AndAlso lTest IsNot NoTest.Instance Then
                For Each lParameter As TestParameter In OnSetTestParameters(lTest)
                    ' DisplayForm's parts are joined with commas, so a list shows as "10,20". The
                    ' row's Tag keeps the parameter for ApplyParameter.
                    GridParameters.Rows(GridParameters.Rows.Add(lParameter.Name, String.Join(",", lParameter.DisplayForm()))).Tag = lParameter
                Next
            End If
            mFilling = False
        End Sub

        ''' <summary>Sets the row's parameter from its text; a refused text is reported and kept for correction.</summary>
        Private Function ApplyParameter(ByVal aRow As DataGridViewRow) As Boolean
            Dim lParameter As TestParameter = CType(aRow.Tag, TestParameter)
            Dim lError As String = Nothing
            ' On refusal the cell keeps the typed text so the user can correct it, and SetText's
            ' message goes to the control window.
            If Not lParameter.SetText(CStr(aRow.Cells(1).Value), lError) Then
                Report(IReporter.ReportWindows.LOG, lError)
                Return False
            End If
            ' The accepted value is written back in its display form. mFilling keeps that write
            ' from calling ApplyParameter again.
            mFilling = True
            aRow.Cells(1).Value = String.Join(",", lParameter.DisplayForm())
            mFilling = False
            Return True
        End Function

        Private Sub GridParameters_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles GridParameters.CellValueChanged
            ' RowIndex is -1 for a header change, which has no parameter.
            If Not mFilling AndAlso e.RowIndex >= 0 Then ApplyParameter(GridParameters.Rows(e.RowIndex))
        End Sub

        Private Sub ButtonRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonRun.Click
            Dim lTest As TestBase = SelectedTest()
            ' EndEdit commits a cell still being edited, so its text is applied below.
            GridParameters.EndEdit()
            Dim lApplied As Boolean = True
            For Each lRow As DataGridViewRow In GridParameters.Rows
                ' ApplyParameter comes first in the AndAlso, so every row is applied and every
                ' refusal is reported, not just the first.
                lApplied = ApplyParameter(lRow) AndAlso lApplied
            Next
            ' The test was read before the rows were applied. A refused row, no selection or an
            ' invalid test keeps it from running.
            If lTest IsNot Nothing AndAlso lApplied AndAlso ReportTestValidity(lTest) Then
                ' The previous continuous test is stopped so that only one test polls.
                StopCurrentTest()
                PerformTest(lTest)
            End If
        End Sub

        Private Sub ButtonStop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonStop.Click
            StopCurrentTest()
        End Sub

        Private Sub ButtonUser1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonUser1.Click
            OnButtonUser1Click(e)
        End Sub

        Private Sub ButtonUser2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonUser2.Click
            OnButtonUser2Click(e)
        End Sub

        ''' <summary>
        ''' Handles both buttons. Option1 alone decides the window, so the value is right whichever
        ''' button raised the event.
        ''' </summary>
        Private Sub Option1_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Option1.CheckedChanged, Option2.CheckedChanged
            mActiveWindow = If(Option1.Checked, IReporter.ReportWindows.RESULTS, IReporter.ReportWindows.TEST_SPECIFIC)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The timer is disposed first so that no poll runs during disposal. The device is
            ' disconnected only if it is still connected.
            If disposing Then mTimer.Dispose()
            If disposing AndAlso mDevice IsNot Nothing AndAlso mDevice.Connected Then mDevice.Disconnect()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
