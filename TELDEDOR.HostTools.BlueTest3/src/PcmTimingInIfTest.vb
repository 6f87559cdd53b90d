Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Sends clock PIO, sync PIO and interface to radiotestPcmTimingInIf. It has no PCM mode, so it
''' derives from Test rather than PcmLbBase.
''' </summary>
Public Class PcmTimingInIfTest : Inherits Test

    Public Sub New()
        MyBase.New("PCM TIMING IN")
        MyBase.Parameters.Add(New TestParameter("Clock PIO", 0, TestParameter.eDataType.Decimal16))
        MyBase.Parameters.Add(New TestParameter("Sync PIO", 1, TestParameter.eDataType.Decimal16))
        MyBase.Parameters.Add(New TestParameter("Interface", 0, TestParameter.eDataType.Enumeration))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Indexes follow the Add order, so the defaults send clock PIO 0, sync PIO 1 and interface
        ' 0.
        Return Global.TestEngine.radiotestPcmTimingInIf(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value), CUShort(MyBase.Parameters(2).Value))
    End Function

End Class
