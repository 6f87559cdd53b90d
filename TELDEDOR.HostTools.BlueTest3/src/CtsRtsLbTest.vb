''' <summary>
''' Calls radiotestCtsRtsLb on the engine handle and returns the engine's status code unchanged.
''' </summary>
Public Class CtsRtsLbTest : Inherits Test

    Public Sub New()
        MyBase.New("CTS RTS LB")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestCtsRtsLb(TestEngine.TestEngineHandle)
    End Function

End Class
