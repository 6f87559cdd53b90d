''' <summary>
''' Passes PcmLbBase's PCM mode, Parameters(0), as a UShort to radiotestPcmExtLb and returns its
''' status.
''' </summary>
Public Class PcmExtLbTest : Inherits PcmLbBase

    Public Sub New()
        MyBase.New("PCM EXT LB")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestPcmExtLb(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value))
    End Function

End Class
