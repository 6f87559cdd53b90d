''' <summary>
''' Stops the tone through teAudioStopTone, which takes only the handle, so this test has no
''' parameters.
''' </summary>
Public Class StopAudioToneTest : Inherits AudioTest

    Public Sub New()
        MyBase.New("STOP AUDIO TONE")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.teAudioStopTone(TestEngine.TestEngineHandle)
    End Function

End Class
