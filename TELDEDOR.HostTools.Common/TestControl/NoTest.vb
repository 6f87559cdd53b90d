Namespace TestControl

    ''' <summary>
    ''' The blank separator between groups of tests. It never runs.
    ''' </summary>
    Public NotInheritable Class NoTest
        Inherits TestBase

        Public Shared ReadOnly Instance As New NoTest

        Private Sub New()
            MyBase.New("")
        End Sub

        Public Overrides Function GetExecuteValidity() As Boolean
            Return False
        End Function

        Public Overrides Function PerformTest() As Integer
            Return 0
        End Function

    End Class

End Namespace
