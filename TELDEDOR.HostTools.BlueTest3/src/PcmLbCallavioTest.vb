Imports TELDEDOR.HostTools.Common.TestControl

Public Class PcmLbCallavioTest : Inherits Test

    Public Sub New()
        MyBase.New("PCM LB")
        MyBase.Parameters.Add(New TestParameter("Interface", 0, TestParameter.eDataType.Enumeration))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' There is no PCM mode parameter here, so the mode position gets a fixed value.
        Return Global.TestEngine.radiotestPcmLbIf(TestEngine.TestEngineHandle, &HDEAD, CUShort(MyBase.Parameters(0).Value))
    End Function

End Class
