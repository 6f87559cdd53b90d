<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' BlueTest3Control joined as a host joins it (Transport, Connect, then the list, the parameter
''' grid and the buttons), against the device stand-in, whose chip the TE_* variables choose.
''' </summary>
Public Class BlueTest3ControlTests
    Implements IDisposable

    ''' <summary>
    ''' Hands the control a fixed transport. Port and Trans both return the name given to the
    ''' constructor, with BCSP at 115200 baud whatever the port. The failing-connect test passes an
    ''' empty name and expects the open to fail.
    ''' </summary>
    Private Class PortTransport
        Implements ITransport
        Private ReadOnly mPort As String
        Public Sub New(ByVal aPort As String)
            mPort = aPort
        End Sub
        Public ReadOnly Property Port As String Implements ITransport.Port
            Get
                Return mPort
            End Get
        End Property
        Public ReadOnly Property Trans As String Implements ITransport.Trans
            Get
                Return mPort
            End Get
        End Property
        Public ReadOnly Property Type As TransportTypes Implements ITransport.Type
            Get
                Return TransportTypes.TYPE_BCSP
            End Get
        End Property
        Public ReadOnly Property BaudRate As UInteger Implements ITransport.BaudRate
            Get
                Return 115200
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Chip ids written to TE_CHIP_ID. Connect selects TE_FAMILY "1" only for FAMILY1, and "4" for
    ''' the other three.
    ''' </summary>
    Private Const QHCI As Integer = &H300000, FAMILY4 As Integer = &H2A0000, A2 As Integer = &H2D0000, FAMILY1 As Integer = &H49

    Private ReadOnly mForm As New Form
    Private ReadOnly mControl As New BlueTest3Control With {.Dock = DockStyle.Fill}

    Public Sub New()
        mForm.Controls.Add(mControl)
        ' Showing the form creates the window handles and makes the buttons visible.
        ' Button.PerformClick does nothing on a control that cannot be selected, so without Show
        ' every click in these tests would be lost.
        mForm.Show()
    End Sub

    ''' <summary>Disposing the control closes the device and its fault checker.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' CloseTester, in the other part of this partial class, stops the answering timer and
        ' closes the interface, device and pseudo-terminal before the form goes. TE_FAIL is
        ' cleared because environment variables outlive the test instance and would fail the next
        ' test's engine calls.
        CloseTester()
        Environment.SetEnvironmentVariable("TE_FAIL", Nothing)
        mForm.Dispose()
    End Sub

    Private Function Connect(ByVal aChipId As Integer, Optional ByVal aFail As String = Nothing, Optional ByVal aPort As String = "/dev/ttyS0") As Boolean
        ' Environment variables are process-wide, which is why the assembly disables test
        ' parallelization: two tests connecting at once would overwrite each other's chip and
        ' failure choice.
        Environment.SetEnvironmentVariable("TE_FAMILY", If(aChipId = FAMILY1, "1", "4"))
        Environment.SetEnvironmentVariable("TE_CHIP_ID", aChipId.ToString())
        ' Nothing removes TE_FAIL, so a default call connects with no failing engine function.
        Environment.SetEnvironmentVariable("TE_FAIL", aFail)
        mControl.Transport = New PortTransport(aPort)
        ' The control logs the reason in the control window and returns False when the connection
        ' fails.
        Return mControl.Connect()
    End Function

    Private Function Find(Of T As Control)(ByVal aName As String) As T
        ' Searches all nested controls by Name. Index 0 throws when no control has that name, so a
        ' wrong name fails the test at the lookup.
        Return CType(mControl.Controls.Find(aName, True)(0), T)
    End Function

    Private Function Text(ByVal aWindow As String) As String
        Return Find(Of TextBox)(aWindow).Text
    End Function

    ''' <summary>Selects the test, types the values into its parameter rows (Nothing skips a row), presses Run and returns what the control window gained.</summary>
    Private Function Run(ByVal aTest As String, ParamArray aValues() As String) As String
        Dim lList As ListBox = Find(Of ListBox)("ListTests")
        ' IndexOf matches the full list text, so a test listed with the " (n/a)" suffix gives -1
        ' and the assertion below fails.
        lList.SelectedIndex = lList.Items.IndexOf(aTest)
        Assert.True(lList.SelectedIndex >= 0, aTest & " is not listed")
        For i As Integer = 0 To aValues.Length - 1
            ' Row i of the grid gets value i. An array like {Nothing, "300"} leaves row 0 at its
            ' shown value and types only row 1. The control applies the cell at once through
            ' CellValueChanged, and again when Run is pressed.
            If aValues(i) IsNot Nothing Then Find(Of DataGridView)("GridParameters").Rows(i).Cells(1).Value = aValues(i)
        Next
        ' Only text appended after this length is returned. Report appends directly on the UI
        ' thread, so lines the run logs synchronously are included. Lines a worker posts with
        ' BeginInvoke may arrive later.
        Dim lStart As Integer = Text("TextControl").Length
        Find(Of Button)("ButtonRun").PerformClick()
        Return Text("TextControl").Substring(lStart)
    End Function

    ''' <summary>Pumps messages until the condition holds (True) or aMs pass (the condition's last value).</summary>
    Private Shared Function WaitFor(ByVal aCondition As Func(Of Boolean), Optional ByVal aMs As Integer = 5000) As Boolean
        ' Application.DoEvents lets WinForms timers fire and posted reports land, including the
        ' control's polling timer, which is why the tests wait with this rather than a plain
        ' sleep.
        Dim lEnd As Date = Date.Now.AddMilliseconds(aMs)
        While Not aCondition() AndAlso Date.Now < lEnd
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        ' Evaluated once more, so a condition that turned true at the deadline still counts.
        Return aCondition()
    End Function

    Private Function Count(ByVal aWindow As String, ByVal aText As String) As Integer
        ' Counts non-overlapping occurrences: splitting "a x b x" on "x" gives three pieces, so
        ' the count is 2.
        Return Text(aWindow).Split({aText}, StringSplitOptions.None).Length - 1
    End Function

    <Theory>
    <InlineData(QHCI, "CW TX,PACKET RX,TX ENHANCED,POWER TABLE SET,Set Freq. Trims,Read ADC,START AUDIO TONE", "PAUSE,Provoke Fault", "Reset", False)>
    <InlineData(FAMILY4, "PAUSE,BIT ERR1,CFG PKT,BLE TEST RX,Set Freq. Trims,Read ADC,START AUDIO TONE", "CW TX,CFG LO LVL,Provoke Fault", "Reset", False)>
    <InlineData(A2, "PAUSE,CFG PKT,Set Freq. trim,Provoke Fault,PCM TONE STEREO", "Read ADC,START AUDIO TONE", "Cold Reset", False)>
    <InlineData(FAMILY1, "PAUSE,CFG LO LVL,Set Xtal Offset,Provoke Fault,PCM TIMING IN,DEEP SLEEP", "CW TX,Configure NFC,START AUDIO TONE", "Cold Reset", True)>
    Public Sub ConnectListsTheTestsOfTheChip(ByVal aChipId As Integer, ByVal aListed As String, ByVal aNotListed As String, ByVal aReset As String, ByVal aWarmReset As Boolean)
        Assert.True(Connect(aChipId))
        Dim lTests As String() = Find(Of ListBox)("ListTests").Items.Cast(Of String)().ToArray()
        For Each lTest As String In aListed.Split(","c)
            Assert.Contains(lTest, lTests)
        Next
        For Each lTest As String In aNotListed.Split(","c)
            Assert.DoesNotContain(lTest, lTests)
        Next
        ' ButtonUser1 carries the reset the chip supports. ButtonUser2 is expected to be visible
        ' only in the warm-reset case, here FAMILY1.
        Assert.Equal(aReset, Find(Of Button)("ButtonUser1").Text)
        Assert.Equal(aWarmReset, Find(Of Button)("ButtonUser2").Visible)
        Dim lLog As String = Text("TextControl")
        ' Chip ids above 0xFFFF report their upper bits: QHCI 0x300000 >> 16 gives "0x0030".
        ' FAMILY1 0x49 is used as is, giving "0x0049".
        Assert.Contains(String.Format("Chip Family Stand-in chip (Family ID 0x{0:X4}).", If(aChipId > &HFFFF, aChipId >> 16, aChipId)), lLog)
        Assert.Contains("BT firmware version 1000.", lLog)
        ' The Apps1 version line must appear for every chip but FAMILY1, and must be absent for
        ' it.
        Assert.Equal(aChipId <> FAMILY1, lLog.Contains("Apps1 firmware version 1003."))
    End Sub

    ''' <summary>
    ''' These libc calls let StandInLog point file descriptor 2 at a temporary file. close is
    ''' declared in the other part of this partial class.
    ''' </summary>
    Private Declare Function dup Lib "libc" (ByVal aFd As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (ByVal aFd As Integer, ByVal aFd2 As Integer) As Integer
    Private Declare Function creat Lib "libc" (ByVal aPath As String, ByVal aMode As Integer) As Integer

    ''' <summary>Runs aAction and returns the calls the stand-in logged to standard error meanwhile.</summary>
    Private Shared Function StandInLog(ByVal aAction As Action) As String
        Dim lPath As String = IO.Path.GetTempFileName()
        ' creat opens and truncates the file GetTempFileName already made, giving a descriptor
        ' that dup2 can use.
        Dim lFile As Integer = creat(lPath, &H1A4)
        ' Keeps a copy of the real standard error so it can be restored.
        Dim lSaved As Integer = dup(2)
        dup2(lFile, 2)
        Try
            aAction()
        Finally
            ' Restored in Finally, so an assertion failing inside aAction does not leave standard
            ' error pointing at the file for later tests.
            dup2(lSaved, 2)
            close(lSaved)
            close(lFile)
        End Try
        Return IO.File.ReadAllText(lPath)
    End Function

    ' An open that fails, or a chip that answers no family, fails the connection and closes the engine.
    <Theory>
    <InlineData("", Nothing)>
    <InlineData("/dev/ttyS0", "teGetChipFamily")>
    Public Sub FailedConnectClosesTheEngineAndListsNothing(ByVal aPort As String, ByVal aFail As String)
        ' Both cases end in TestControlBase's "cannot open" message, so mDevice.Connect returned
        ' False in each, including the case where only teGetChipFamily fails. StandInLog captures
        ' the closeTestEngine call made during that failed connect.
        Assert.Contains("closeTestEngine", StandInLog(Sub() Assert.False(Connect(QHCI, aFail, aPort))))
        Assert.Contains("Connection failed: cannot open", Text("TextControl"))
        ' Connect cleared the list before trying and the failure path defines no tests. ResetUI
        ' then leaves Run disabled.
        Assert.Equal(0, Find(Of ListBox)("ListTests").Items.Count)
        Assert.False(Find(Of Button)("ButtonRun").Enabled)
    End Sub

    ' The BER test polls into the window the options choose (BER view: the header once, then a row per poll), and stops on Stop.
    <Fact>
    Public Sub LegacyRadioRunsAndPollsUntilStopped()
        Assert.True(Connect(FAMILY4))
        ' The values fill TXSTART's rows 0 to 2 in order. The second value is a comma-separated
        ' list.
        Assert.Contains("Radio Test TXSTART successful", Run("TXSTART", "2402", "10,20", "-5"))
        Assert.Contains("Radio Test BIT ERR1 successful", Run("BIT ERR1", "2402"))
        ' Selecting Snapshot makes ActiveReportWindow TEST_SPECIFIC, which decides where the polls
        ' write.
        Find(Of RadioButton)("Option2").Checked = True
        Assert.True(WaitFor(Function() Count("TextSnapshot", "0.25  10000") >= 2))
        ' The %BER header must appear once, even with two or more rows below it.
        Assert.Equal(1, Count("TextSnapshot", "%BER"))
        Find(Of RadioButton)("Option1").Checked = True
        Assert.True(WaitFor(Function() Text("TextResults").Contains("Bits in error:            25")))
        ' Stop clears ContinuousTest, which stops the polling timer.
        Find(Of Button)("ButtonStop").PerformClick()
        Dim lPolls As Integer = Count("TextResults", "Bits received:")
        ' Pumps for 1200 ms with a condition that never holds, giving any pending poll the chance
        ' to add a row. The count must not change.
        WaitFor(Function() False, 1200)
        Assert.Equal(lPolls, Count("TextResults", "Bits received:"))
    End Sub

    <Fact>
    Public Sub QHciPacketRxReportsRxStatsEachPeriod()
        Assert.True(Connect(QHCI))
        Assert.Contains("PACKET RX successful", Run("PACKET RX"))
        Assert.Contains("Channel frequency = 2441MHz", Text("TextResults"))
        ' The totals come from polls, so they are waited for.
        Assert.True(WaitFor(Function() Text("TextResults").Contains("Total Packets received:   1000")))
        Find(Of RadioButton)("Option2").Checked = True
        Assert.True(WaitFor(Function() Text("TextSnapshot").Contains("BER (%):")))
        Assert.Contains("Packets received:      500", Text("TextSnapshot"))
    End Sub

    <Theory>
    <InlineData(FAMILY4)>
    <InlineData(QHCI)>
    Public Sub BleTestsRunAndTheEndReportsTheReceivedCount(ByVal aChipId As Integer)
        Assert.True(Connect(aChipId))
        For Each lTest As String In {"BLE TEST TX", "BLE TEST RX", "BLE TEST END"}
            Assert.Contains(lTest & " successful", Run(lTest))
        Next
        ' BLE TEST END runs last, after the receiver test, and its received count lands in the
        ' results window.
        Assert.Contains("Received packet count: 100", Text("TextResults"))
    End Sub

    ' Set PIO reads back what it wrote and Read PIO reads it again.
    <Theory>
    <InlineData(QHCI, Nothing, "0,FFFFFFFF,FFFFFFFF,FFFFFFFF,A5", "PIO Values:    0x000000A5")>
    <InlineData(FAMILY1, Nothing, "FFFFFFFF,5A005A00", "PIO Values:    0x5A005A00")>
    <InlineData(FAMILY1, "bccmdGetPio32", "FFFF,5A00", "PIO Values:    0x5A00 ")>
    Public Sub SetPioThenReadPioShowsTheLines(ByVal aChipId As Integer, ByVal aFail As String, ByVal aSet As String, ByVal aLine As String)
        Assert.True(Connect(aChipId, aFail))
        ' Split gives one value per parameter row, in order. FAMILY1 shows fewer rows than QHCI.
        Run("Set PIO", aSet.Split(","c))
        Run("Read PIO")
        ' In the bccmdGetPio32 case the expected line ends in a space, so a longer value on that
        ' line would not match.
        Assert.Equal(2, Count("TextResults", aLine))
    End Sub

    <Theory>
    <InlineData(QHCI, "START AUDIO LOOPBACK,STOP AUDIO LOOPBACK,START AUDIO TONE,STOP AUDIO TONE")>
    <InlineData(A2, "PCM LB,PCM EXT LB,PCM TONE,PCM TONE STEREO")>
    <InlineData(FAMILY1, "PCM LB,PCM EXT LB,PCM TONE,PCM TIMING IN,STEREO CODEC LB,PCM TONE STEREO,CTS RTS LB,DEEP SLEEP")>
    Public Sub AudioAndPcmTestsRun(ByVal aChipId As Integer, ByVal aTests As String)
        Assert.True(Connect(aChipId))
        For Each lTest As String In aTests.Split(","c)
            Assert.Contains(lTest & " successful", Run(lTest))
        Next
    End Sub

    ' The refused set leaves the written entry as it was.
    <Fact>
    Public Sub PowerTableSetThenGetShowsTheWrittenEntry()
        Assert.True(Connect(QHCI))
        ' The second set below differs from this one in its last three values. The check refuses
        ' it, so GET still shows 0A 80 05.
        Assert.Contains("POWER TABLE SET successful", Run("POWER TABLE SET", "3", "EDR", "0A", "80", "05"))
        Dim lRefused As String = Run("POWER TABLE SET", "3", "EDR", "0F", "11", "01")
        Assert.Contains("ERROR: Atten value must be <= 0x0E", lRefused)
        Assert.Contains("POWER TABLE SET failed", lRefused)
        Dim lTable As String = Run("POWER TABLE GET")
        Assert.Contains("POWER TABLE GET successful", lTable)
        Assert.Contains("EDR: 0x0A   0x80   0x05", lTable)
    End Sub

    <Fact>
    Public Sub ProvokedFaultIsReportedByTheFaultChecker()
        Assert.True(Connect(A2))
        Assert.Contains("Provoke Fault 0x1A successful", Run("Provoke Fault", "1A"))
        ' The fault report arrives asynchronously, so the description is waited for while messages
        ' are pumped.
        Assert.True(WaitFor(Function() Text("TextControl").Contains("Description: Fault 0x001A provoked")))
        Assert.Contains("Code: 0x1A", Text("TextControl"))
    End Sub

    <Theory>
    <InlineData(QHCI, "ButtonUser1", Nothing, "Chip reset : success")>
    <InlineData(FAMILY1, "ButtonUser1", Nothing, "Chip cold reset : success")>
    <InlineData(FAMILY1, "ButtonUser2", Nothing, "Chip warm reset : success")>
    <InlineData(FAMILY1, "ButtonUser2", "bccmdSetWarmReset", "Chip warm reset : failed")>
    Public Sub ResetButtonsResetTheChip(ByVal aChipId As Integer, ByVal aButton As String, ByVal aFail As String, ByVal aReport As String)
        Assert.True(Connect(aChipId))
        ' Set after Connect, so the connection succeeds and only the reset's engine call fails.
        Environment.SetEnvironmentVariable("TE_FAIL", aFail)
        Find(Of Button)(aButton).PerformClick()
        Assert.Contains(aReport, Text("TextResults"))
        ' Run must be enabled again after the reset, whether it succeeded or failed.
        Assert.True(Find(Of Button)("ButtonRun").Enabled)
    End Sub

    ' Each check refuses before the engine is asked: the test reports failed and starts nothing.
    <Theory>
    <InlineData(QHCI, "CW TX", 0, "79", "ERROR: Channel must be <= 78")>
    <InlineData(QHCI, "PACKET TX", 10, "400", "ERROR: Payload bytes must be <= 339 for packet type DH5")>
    <InlineData(QHCI, "LE TX BURST", 1, "300", "ERROR: Payload length for LE packets must be <= 255")>
    <InlineData(QHCI, "LE TX BURST", 0, "40", "ERROR: Channel must be <= 39")>
    <InlineData(QHCI, "START AUDIO TONE", 1, "3", "ERROR: Channel(s) must be <= 2 for CODEC.")>
    <InlineData(FAMILY4, "CFG PKT", 1, "28", "ERROR: Packet Size for DH1 must be <= 27")>
    <InlineData(QHCI, "Set Freq. Trims", 0, "32", "ERROR: Load Capacitance must be between 0 and 31")>
    Public Sub OutOfLimitParameterIsRefused(ByVal aChipId As Integer, ByVal aTest As String, ByVal aRow As Integer, ByVal aValue As String, ByVal aError As String)
        Assert.True(Connect(aChipId))
        ' Dim lValues(aRow) makes aRow + 1 elements. For PACKET TX with row 10 that is eleven, all
        ' Nothing but the last, so Run types only that row.
        Dim lValues(aRow) As String
        lValues(aRow) = aValue
        Dim lOut As String = Run(aTest, lValues)
        Assert.Contains(aError, lOut)
        Assert.Contains(aTest & " failed", lOut)
        ' A started radio test writes "Channel frequency" to the results window, as PACKET RX
        ' does. Its absence shows the engine was not reached.
        Assert.DoesNotContain("Channel frequency", Text("TextResults"))
    End Sub

    ' The second run finds the written offset and refuses; a timer answers its message box.
    <Fact>
    Public Sub SetXtalOffsetWritesTheOffsetThenRefusesWhileItIsSet()
        Assert.True(Connect(FAMILY1))
        Dim lFirst As String = Run("Set Xtal Offset", "2441", "2441.01")
        Assert.Contains("Calculated offset: 4", lFirst)
        Assert.Contains("The operation was successful", lFirst)
        ' The second run blocks in a message box. This WinForms timer ticks inside that box's
        ' message loop and closes every form but the test's form, letting Run return. Using
        ' disposes the timer afterwards.
        Using lAnswer As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler lAnswer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(aForm) aForm IsNot mForm).ToList().ForEach(Sub(aForm) aForm.Close())
            Dim lSecond As String = Run("Set Xtal Offset")
            Assert.Contains("Current offset (read from PSKEY): 4", lSecond)
            Assert.Contains("Operation aborted", lSecond)
            Assert.DoesNotContain("Calculated offset", lSecond)
        End Using
    End Sub

    ' TE_FAIL is read on every call, so the chip connects and then the start fails.
    <Fact>
    Public Sub FailedEngineCallReportsFailed()
        Assert.True(Connect(QHCI))
        Environment.SetEnvironmentVariable("TE_FAIL", "teRadTxCwStart")
        Assert.Contains("CW TX failed", Run("CW TX"))
        Assert.DoesNotContain("Channel frequency", Text("TextResults"))
    End Sub

End Class
