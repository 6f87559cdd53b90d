''' <summary>
''' Runs the inherited Read once; any result other than 1 adds the name marker to the report before
''' returning it.
''' </summary>
Public Class ReadPioTest16
    Inherits PioTest16
    Public Sub New()
        MyBase.New("Read PIO")
    End Sub
    Public Overrides Function PerformTest() As Integer
        Dim lRetVal As Integer
        lRetVal = Read()
        If Not lRetVal = 1 Then
            SetReport(Name + " {0}") 'Add pass/fail marker
        End If
        Return lRetVal
    End Function
End Class
