' Plays a PCM tone on a selected interface, using the frequency and amplitude from the base class
' plus an interface number.
Imports TELDEDOR.HostTools.Common.TestControl

Public Class PcmToneCallavioTest : Inherits PcmToneCallavioBase

    Public Sub New()
        MyBase.New("PCM TONE")
        ' With no DC offset parameter in PcmToneCallavioBase, this lands at Parameters(2).
        MyBase.Parameters.Add(New TestParameter("Interface", 0, TestParameter.eDataType.Enumeration))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Returns the engine's result code unchanged.
        Return Global.TestEngine.radiotestPcmToneIf(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value), &HDEAD, CUShort(MyBase.Parameters(2).Value))
    End Function

End Class
