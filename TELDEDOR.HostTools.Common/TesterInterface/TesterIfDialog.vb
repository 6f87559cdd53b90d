Namespace TesterInterface

    ''' <summary>
    ''' Modal dialog for the LE tester interface settings. The properties return the last accepted
    ''' values, so one instance can be shown again and will start from those values.
    ''' </summary>
    Public Class TesterIfDialog
        Inherits Form

        ''' <summary>
        ''' The four fields keep the last values accepted with OK. They start as disabled, HCI, no
        ''' port and the first listed baud rate, and OnLoad copies them into the controls.
        ''' </summary>
        Private mTesterIfEnabled As Boolean = False
        Private mTesterIfProtocol As LeTesterInterface.UartProtocol = LeTesterInterface.UartProtocol.HCI
        Private mTesterIfPort As String = ""
        Private mTesterIfBaud As UInteger = LeTesterInterface.BaudRates(0)

        Private ReadOnly CheckEnabled As New CheckBox With {.Name = "CheckEnabled", .Text = "Enable tester interface", .Location = New Point(12, 12), .AutoSize = True}
        ''' <summary>
        ''' DropDownList lets the user pick only the listed protocols, so the value read back on OK
        ''' is one of the enum values added in the constructor.
        ''' </summary>
        Private ReadOnly ComboProtocol As New ComboBox With {.Name = "ComboProtocol", .DropDownStyle = ComboBoxStyle.DropDownList}
        ''' <summary>Lists the system's ports, and takes a typed path as well.</summary>
        Private ReadOnly ComboPort As New ComboBox With {.Name = "ComboPort", .DropDownStyle = ComboBoxStyle.DropDown}
        Private ReadOnly ComboBaud As New ComboBox With {.Name = "ComboBaud", .DropDownStyle = ComboBoxStyle.DropDownList}
        ''' <summary>
        ''' Each button's DialogResult closes the modal dialog with that result, which OnFormClosing
        ''' then reads to decide whether to keep the edits.
        ''' </summary>
        Private ReadOnly ButtonOK As New Button With {.Name = "ButtonOK", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(96, 136)}
        Private ReadOnly ButtonCancel As New Button With {.Name = "ButtonCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(180, 136)}

        Public ReadOnly Property TesterIfEnabled As Boolean
            Get
                Return mTesterIfEnabled
            End Get
        End Property

        Public ReadOnly Property TesterIfProtocol As LeTesterInterface.UartProtocol
            Get
                Return mTesterIfProtocol
            End Get
        End Property

        Public ReadOnly Property TesterIfPort As String
            Get
                Return mTesterIfPort
            End Get
        End Property

        Public ReadOnly Property TesterIfBaud As UInteger
            Get
                Return mTesterIfBaud
            End Get
        End Property

        Public Sub New()
            Dim lLabels() As String = {"Protocol", "Port", "Baud rate"}
            Dim lCombos() As ComboBox = {ComboProtocol, ComboPort, ComboBaud}
            ' Rows are 28 pixels apart. Row 1 (Port) puts its label at y 73 and its combo at y 70,
            ' so each combo sits 3 pixels higher and the label text lines up with the combo text.
            For lRow As Integer = 0 To 2
                Controls.Add(New Label With {.Text = lLabels(lRow), .Location = New Point(12, 45 + lRow * 28), .AutoSize = True})
                lCombos(lRow).Location = New Point(96, 42 + lRow * 28)
                lCombos(lRow).Width = 159
            Next
            Controls.AddRange(lCombos)
            ' The enum values are added as items so that assigning mTesterIfProtocol to
            ' SelectedItem in OnLoad finds the matching entry.
            For Each lProtocol In [Enum].GetValues(GetType(LeTesterInterface.UartProtocol))
                ComboProtocol.Items.Add(lProtocol)
            Next
            For Each lBaud In LeTesterInterface.BaudRates
                ComboBaud.Items.Add(lBaud)
            Next
            Controls.AddRange({CheckEnabled, ButtonOK, ButtonCancel})
            ' Enter presses OK and Escape presses Cancel.
            AcceptButton = ButtonOK
            CancelButton = ButtonCancel
            ClientSize = New Size(267, 171)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            Text = "LE Tester Interface"
        End Sub

        ''' <summary>
        ''' Fills the controls from the accepted values; the port list is read afresh each time.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            CheckEnabled.Checked = mTesterIfEnabled
            ' SelectedItem picks the item equal to the stored value, and the baud default comes
            ' from the same list that filled ComboBaud.
            ComboProtocol.SelectedItem = mTesterIfProtocol
            ComboBaud.SelectedItem = mTesterIfBaud
            ComboPort.Items.Clear()
            ComboPort.Items.AddRange(IO.Ports.SerialPort.GetPortNames())
            ' With no stored port, the first system port is preselected. A stored port is put in
            ' as text, so it shows even when it is not in the current list.
            If mTesterIfPort = "" AndAlso ComboPort.Items.Count > 0 Then
                ComboPort.SelectedIndex = 0
            Else
                ComboPort.Text = mTesterIfPort
            End If
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>
        ''' Values are stored only on OK; Cancel leaves the previously accepted ones.
        ''' </summary>
        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' A close through Cancel, Escape or the title bar leaves DialogResult other than OK,
            ' so the fields keep their earlier values.
            If DialogResult = DialogResult.OK Then
                mTesterIfEnabled = CheckEnabled.Checked
                mTesterIfProtocol = ComboProtocol.SelectedItem
                ' The text is trimmed so a typed path with stray spaces is stored without them.
                mTesterIfPort = ComboPort.Text.Trim()
                mTesterIfBaud = ComboBaud.SelectedItem
            End If
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace
