''' <summary>
''' The LE tester interface on the device stand-in over a pseudo-terminal pair whose master the test
''' holds; Mono's SerialPort opens the slave only with stubs/serial/libptyshim.so preloaded.
''' </summary>
Partial Public Class BlueTest3ControlTests

    Private Declare Function posix_openpt Lib "libc" (ByVal aFlags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal aFd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal aFd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal aFd As Integer) As IntPtr
    Private Declare Function read Lib "libc" (ByVal aFd As Integer, ByVal aBuf As Byte(), ByVal aCount As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal aFd As Integer, ByVal aBuf As Byte(), ByVal aCount As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (ByVal aFd As Integer) As Integer

    Private mMaster As Integer = -1
    Private ReadOnly mLog As New Collections.Concurrent.ConcurrentQueue(Of String)
    Private mDevice As Device
    Private mTif As LeTesterInterface
    Private mPort As String, mAnswer As DialogResult = DialogResult.No, mModeChanges As Integer
    Private ReadOnly mAnswered As New HashSet(Of Form)
    Private WithEvents mAnswerer As New Timer With {.Interval = 100}

    ''' <summary>Called by Dispose: nothing of a test may keep running.</summary>
    Private Sub CloseTester()
        mAnswerer.Dispose()
        RemoveHandler BlueTest3Control.ModeChange, AddressOf ModeChanged
        mTif?.Close()
        mControl.TesterIf?.Close()
        mDevice?.Close()
        If mMaster >= 0 Then close(mMaster)
    End Sub

    Private Sub ModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        mModeChanges += 1
    End Sub

    ''' <summary>Answers each other modal box once with mAnswer; sets TesterIfDialog (enabled on mPort unless Nothing) and presses OK.</summary>
    Private Sub Answer() Handles mAnswerer.Tick
        Dim lForms As Form()
        Try
            lForms = Application.OpenForms.Cast(Of Form)().Where(Function(aForm) aForm IsNot mForm AndAlso aForm.Visible).ToArray()
        Catch ex As InvalidOperationException ' a worker opened a box meanwhile
            Return
        End Try
        For Each lForm As Form In lForms
            If TypeOf lForm Is TesterIfDialog Then
                Dim lFind As Func(Of String, Control) = Function(aName) lForm.Controls.Find(aName, True)(0)
                CType(lFind("CheckEnabled"), CheckBox).Checked = mPort IsNot Nothing
                lFind("ComboPort").Text = mPort
                CType(lFind("ComboProtocol"), ComboBox).SelectedItem = LeTesterInterface.UartProtocol.HCI
                CType(lFind("ButtonOK"), Button).PerformClick()
            ElseIf mAnswered.Add(lForm) Then
                lForm.BeginInvoke(New Action(Sub() lForm.DialogResult = mAnswer))
            End If
        Next
    End Sub

    Private Function OpenPty() As String
        ' Out of xunit's context, which would hold the test until the worker's async operation ends.
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        mMaster = posix_openpt(&H902) ' O_RDWR | O_NOCTTY | O_NONBLOCK
        Assert.True(mMaster >= 0 AndAlso grantpt(mMaster) = 0 AndAlso unlockpt(mMaster) = 0)
        Return Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(mMaster))
    End Function

    ''' <summary>Opens the interface on a device of its own, reporting into mLog.</summary>
    Private Sub OpenTif(ByVal aChipId As Integer, ByVal aHci As Boolean)
        Assert.True(Connect(aChipId))
        mDevice = New Device(mControl) With {.Transport = mControl.Transport}
        Assert.True(mDevice.Connect() AndAlso mDevice.GetChipVersion() = 1)
        Dim lReport As LeTesterInterface.ReportDelegate = AddressOf mLog.Enqueue
        Dim lEvent As LeTesterInterface.TifEventDelegate = Sub(aEvent) mLog.Enqueue(aEvent.ToString())
        Dim lDut As New LeDutTe(AddressOf mLog.Enqueue, mDevice)
        mTif = If(aHci, New LeTesterInterfaceHci(lReport, lEvent, lDut), CType(New LeTesterInterfaceTwoWire(lReport, lEvent, lDut), LeTesterInterface))
        mAnswerer.Start() ' for a box of a failed Open, which shows on this thread
        mTif.Open(OpenPty(), 115200)
        Assert.True(mTif.Connected)
    End Sub

    ''' <summary>WaitFor, but not pumping while a worker may show a box: Mono's X11 driver hangs when two threads pump.</summary>
    Private Function WaitAnswering(ByVal aCondition As Func(Of Boolean), ByVal aMs As Integer) As Boolean
        If mTif Is Nothing Then Return WaitFor(aCondition, aMs)
        Dim lEnd As Date = Date.Now.AddMilliseconds(aMs)
        While Not aCondition() AndAlso Date.Now < lEnd
            Answer()
            Threading.Thread.Sleep(5)
        End While
        Return aCondition()
    End Function

    ''' <summary>Sends the hex bytes and returns what comes back until 200 ms after its last byte ("" if nothing within aMs).</summary>
    Private Function Ask(ByVal aHex As String, Optional ByVal aMs As Integer = 3000) As String
        Dim lBytes As Byte() = aHex.Split(" "c).Select(Function(aByte) Convert.ToByte(aByte, 16)).ToArray()
        Assert.Equal(lBytes.Length, write(mMaster, lBytes, New IntPtr(lBytes.Length)).ToInt32())
        Dim lGot As New List(Of Byte), lBuf(63) As Byte, lQuiet As Date = Date.MaxValue
        WaitAnswering(Function()
                          Dim lCount As Integer = read(mMaster, lBuf, New IntPtr(lBuf.Length)).ToInt32()
                          If lCount > 0 Then
                              lGot.AddRange(lBuf.Take(lCount))
                              lQuiet = Date.Now.AddMilliseconds(200)
                          End If
                          Return Date.Now > lQuiet
                      End Function, aMs)
        Return String.Join(" ", lGot.Select(Function(aByte) aByte.ToString("X2")))
    End Function

    ' The unknown command is answered, then its prompt (answered No) stops all handling.
    <Fact>
    Public Sub HciCommandsAreAnsweredFromTheDevice()
        OpenTif(QHCI, True)
        Assert.Equal("04 0E 04 01 03 0C 00", Ask("01 03 0C 00"))
        Assert.Equal("04 0E 0A 01 09 10 00 01 FF 00 5B 02 00", Ask("01 09 10 00"))
        Assert.Equal("04 0E 04 01 1D 20 00", Ask("01 1D 20 01 05"))
        Assert.Equal("04 0E 06 01 1F 20 00 64 00", Ask("01 1F 20 00"))
        Assert.Equal("04 0E 04 01 1E 20 00", Ask("01 1E 20 03 05 25 00"))
        Assert.Equal("04 0E 04 01 34 20 00", Ask("01 34 20 04 05 25 00 02"))
        Assert.Equal("04 0E 0C 01 03 20 00 01 00 00 00 00 00 00 00", Ask("01 03 20 00"))
        Assert.Equal("04 0E 04 01 7F 20 01", Ask("01 7F 20 00"))
        Assert.True(WaitAnswering(Function() mLog.Contains("TESTER COMMUNICATIONS DISABLED"), 5000))
        Assert.Equal(1, mAnswered.Count)
        Assert.Equal("", Ask("01 03 0C 00", 500))
    End Sub

    ' A test end reports the count of a receiver test only.
    <Fact>
    Public Sub TwoWireCommandsAreAnsweredFromTheDevice()
        OpenTif(FAMILY1, False)
        Assert.Equal("00 00", Ask("00 00"))
        Assert.Equal("00 00", Ask("45 00"))
        Assert.Equal("80 64", Ask("C0 00"))
        Assert.Equal("00 00", Ask("85 94"))
        Assert.Equal("80 00", Ask("C0 00"))
        Assert.Equal("00 00", Ask("04 00"))
    End Sub

    ' As the example host does it: the timer answers the dialog, and the warning Yes.
    <Fact>
    Public Sub TesterInterfaceLocksTheControlUntilDisabled()
        Assert.True(Connect(QHCI))
        AddHandler BlueTest3Control.ModeChange, AddressOf ModeChanged
        mPort = OpenPty()
        mAnswerer.Start()
        mControl.ConfigureTesterIf()
        Assert.Contains("*** LE TESTER INTERFACE ENABLED ***", Text("TextControl"))
        Assert.Equal(1, mModeChanges)
        Assert.Equal("04 0E 04 01 03 0C 00", Ask("01 03 0C 00"))
        Dim lLocks As Control() = {Find(Of ListBox)("ListTests"), Find(Of Button)("ButtonRun"), Find(Of Button)("ButtonUser1")}
        Assert.All(lLocks, Sub(aControl) Assert.False(aControl.Enabled))
        mPort = Nothing
        mAnswer = DialogResult.Yes
        mControl.ConfigureTesterIf()
        Assert.Equal(1, mAnswered.Count)
        Assert.Contains("*** LE TESTER INTERFACE DISABLED ***", Text("TextControl"))
        Assert.Equal(2, mModeChanges)
        Assert.False(mControl.TesterIf.Connected)
        Assert.All(lLocks, Sub(aControl) Assert.True(aControl.Enabled))
    End Sub

End Class
