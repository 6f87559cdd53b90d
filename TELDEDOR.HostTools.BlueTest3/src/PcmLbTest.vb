''' <summary>
''' Passes PcmLbBase's PCM mode, Parameters(0), as a UShort to radiotestPcmLb and returns its
''' status.
''' </summary>
Public Class PcmLbTest : Inherits PcmLbBase

    Public Sub New()
        MyBase.New("PCM LB")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestPcmLb(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value))
    End Function

End Class
