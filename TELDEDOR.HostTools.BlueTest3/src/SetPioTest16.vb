' Sets PIO lines through Write, inherited from PioTest16, and reads them back with Read only if
' Write returns 1. Any failure replaces the report with the test name followed by a literal {0}
' placeholder.
Imports TELDEDOR.HostTools.Common.TestControl

Public Class SetPioTest16
    Inherits PioTest16
    Public Sub New()
        MyBase.New("Set PIO")
        Parameters.Add(New TestParameter("Mask (hex)", &HFFFF, TestParameter.eDataType.DT_hex16))
        Parameters.Add(New TestParameter("Values (hex)", &H0, TestParameter.eDataType.DT_hex16))
    End Sub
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
