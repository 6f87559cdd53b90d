''' <summary>
''' Starts a PCM tone with the frequency index, amplitude and DC offset read from base parameters 0
''' to 2.
''' </summary>
Public Class PcmToneTest : Inherits PcmToneBase

    Public Sub New()
        MyBase.New("PCM TONE")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return Global.TestEngine.radiotestPcmTone(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value), CUShort(MyBase.Parameters(2).Value))
    End Function

End Class
