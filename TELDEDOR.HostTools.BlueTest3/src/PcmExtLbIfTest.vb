Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Passes the PCM mode and an interface number to radiotestPcmExtLbIf.
''' </summary>
Public Class PcmExtLbIfTest : Inherits PcmLbBase

    Public Sub New()
        MyBase.New("PCM EXT LB")
        ' Added after the base parameter, so it becomes Parameters(1).
        MyBase.Parameters.Add(New TestParameter("Interface", 0, TestParameter.eDataType.Enumeration))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Parameters(0) is the PcmLbBase mode and Parameters(1) the interface. Each is narrowed to
        ' UShort.
        Return Global.TestEngine.radiotestPcmExtLbIf(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value))
    End Function

End Class
