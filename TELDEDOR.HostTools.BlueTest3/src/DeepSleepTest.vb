''' <summary>
''' Calls radiotestDeepSleep on the engine handle and returns the engine's status code unchanged.
''' </summary>
Public Class DeepSleepTest : Inherits Test

    Public Sub New()
        MyBase.New("DEEP SLEEP")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestDeepSleep(TestEngine.TestEngineHandle)
    End Function

End Class
