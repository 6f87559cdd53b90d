Imports TELDEDOR.HostTools.Common.TestControl

Public Class PcmToneIfTest : Inherits PcmToneBase

    Public Sub New()
        MyBase.New("PCM TONE")
        ' Added after the three base parameters, so it becomes Parameters(3).
        MyBase.Parameters.Add(New TestParameter("Interface", 0, TestParameter.eDataType.Enumeration))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The arguments are Parameters(0) to (3): frequency, amplitude, DC offset, interface. The
        ' frequency is the enum index, so the default sends 2 (1000 Hz), not 1000.
        Return Global.TestEngine.radiotestPcmToneIf(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value), CUShort(MyBase.Parameters(2).Value), CUShort(MyBase.Parameters(3).Value))
    End Function

End Class
