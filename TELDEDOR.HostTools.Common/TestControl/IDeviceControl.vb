Namespace TestControl

    ''' <summary>
    ''' The device under test as the test control sees it.
    ''' </summary>
    Public Interface IDeviceControl
        ''' <summary>
        ''' TestControlBase.ResetUI enables the tests and buttons only while this is True, and
        ''' Dispose disconnects only when it is.
        ''' </summary>
        ReadOnly Property Connected As Boolean
        ReadOnly Property ChipName As String
        Function GetChipVersion() As Integer
        ''' <summary>
        ''' False makes TestControlBase.Connect disconnect and log "cannot open" with the
        ''' transport's port.
        ''' </summary>
        Function Connect() As Boolean
        Sub Disconnect()
        Property Transport As Global.TELDEDOR.HostTools.Common.Transport.ITransport
        ReadOnly Property TestEngineHandle As UInteger
        ReadOnly Property ChipFamily As Byte
        ReadOnly Property ChipType As XapHelperClr.XapHelper.ChipTypes
        ReadOnly Property ChipSupportsHq As Boolean
        ReadOnly Property ChipUsesQHci As Boolean
    End Interface

End Namespace
