Imports TELDEDOR.HostTools.Common.TestControl

Public Class SetPioTest32
    Inherits PioTest32
    Public Sub New()
        MyBase.New("Set PIO")
        Parameters.Add(New TestParameter("Mask (hex)", &HFFFFFFFFL, TestParameter.eDataType.Hex32))
        Parameters.Add(New TestParameter("Values (hex)", &H0, TestParameter.eDataType.Hex32))
    End Sub
    ''' <summary>
    ''' Read back only after a successful write, so the report shows the applied state.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer
        lRetVal = Write()
        If lRetVal = 1 Then 'success
            lRetVal = Read()
        End If
        If Not lRetVal = 1 Then
            SetReport(Name + " {0}") 'Add pass/fail marker
        End If
        Return lRetVal
    End Function
End Class
