Imports TELDEDOR.HostTools.BlueTest3
Imports TELDEDOR.HostTools.Common.Transport

''' <summary>
''' The host's part: checks the engine library, shows BlueTest3Control in a window and connects it
''' through the transport given on the command line: port [type (BCSP, USB, H4, SPI, DEBUG_TRANS)] [baud].
''' </summary>
Module Program

    ''' <summary>
    ''' Adapts the command-line arguments to ITransport. Each property reads the array again on
    ''' every access, so nothing is parsed until the control asks for it.
    ''' </summary>
    Private Class CommandLineTransport
        Implements ITransport
        Private ReadOnly mArgs As String()
        Public Sub New(ByVal aArgs As String())
            mArgs = aArgs
        End Sub
        ''' <summary>
        ''' A missing argument falls back to the default, so an empty command line gives port "",
        ''' BCSP and 115200.
        ''' </summary>
        Private Function Arg(ByVal aIndex As Integer, ByVal aDefault As String) As String
            Return If(mArgs.Length > aIndex, mArgs(aIndex), aDefault)
        End Function
        Public ReadOnly Property Port As String Implements ITransport.Port
            Get
                Return Arg(0, "")
            End Get
        End Property
        Public ReadOnly Property Trans As String Implements ITransport.Trans
            Get
                Return Port
            End Get
        End Property
        Public ReadOnly Property Type As TransportTypes Implements ITransport.Type
            Get
                ' The name gets a "TYPE_" prefix and is matched ignoring case, so "usb" becomes
                ' TYPE_USB. A name with no matching member makes Enum.Parse throw.
                Return CType([Enum].Parse(GetType(TransportTypes), "TYPE_" & Arg(1, "BCSP"), True), TransportTypes)
            End Get
        End Property
        Public ReadOnly Property BaudRate As UInteger Implements ITransport.BaudRate
            Get
                ' A non-numeric baud argument makes CUInt throw.
                Return CUInt(Arg(2, "115200"))
            End Get
        End Property
    End Class

    <STAThread>
    Sub Main(ByVal aArgs As String())
        Dim lError As String = Nothing
        ' The engine library is checked before any control is built. On failure its error text is
        ' shown and Main returns without opening the window.
        If Not BlueTest3Control.IsDllValid(lError) Then
            MessageBox.Show(lError, "BlueTest3")
            Return
        End If
        Dim lControl As New BlueTest3Control With {.Dock = DockStyle.Fill, .Transport = New CommandLineTransport(aArgs)}
        Dim lForm As New Form With {.Text = "BlueTest3", .ClientSize = New Size(900, 640)}
        Dim lMenu As New MenuStrip
        lMenu.Items.Add("Tester interface...", Nothing, Sub() lControl.ConfigureTesterIf())
        ' The fill control is added before the menu, so the menu keeps its strip at the top and is
        ' not covered.
        lForm.Controls.Add(lControl)
        lForm.Controls.Add(lMenu)
        ' ModeChange is a shared event. The title shows the port and the tester interface state,
        ' and a Nothing TesterIf counts as disabled.
        AddHandler BlueTest3Control.ModeChange,
            Sub()
                Dim lEnabled As Boolean = If(lControl.TesterIf?.Connected, False)
                lForm.Text = String.Format("BlueTest3 - {0} - tester interface {1}", lControl.Transport.Port, If(lEnabled, "enabled", "disabled"))
            End Sub
        ' Connect is called only once the window has first been shown.
        AddHandler lForm.Shown, Sub() lControl.Connect()
        Application.Run(lForm)
    End Sub

End Module
