''' <summary>
''' Delegates entirely to the inherited StopLoopback and returns its result code unchanged.
''' </summary>
Public Class StopAudioLoopbackTest : Inherits AudioLoopbackTest

    Public Sub New()
        MyBase.New("STOP AUDIO LOOPBACK")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return StopLoopback()
    End Function

End Class
