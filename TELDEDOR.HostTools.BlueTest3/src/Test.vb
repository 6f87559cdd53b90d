' Base for the tool's tests. RunTest calls PerformTest, then returns a report template made of the
' test name followed by a {0} placeholder.
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class Test : Inherits TestBase

    ''' <summary>
    ''' Every test shares the one device control; CType throws if the control is of another type.
    ''' </summary>
    Protected Shared ReadOnly Property TestEngine As Device
        Get
            Return CType(mDeviceControl, Device)
        End Get
    End Property

    Protected mRequiresHq As Boolean
    Public ReadOnly Property RequiresHq As Boolean
        Get
            Return mRequiresHq
        End Get
    End Property

    Protected Overrides Function GetReport() As String
        Return MyBase.Name & " {0}"
    End Function

    Public Overrides Function RunTest(ByRef aReport As String, Optional ByRef aErrorString As String = Nothing) As Integer
        Dim Result As Integer = PerformTest()
        aReport = GetReport

        Return Result
    End Function

    ''' <summary>
    ''' Tests can run by default; subclasses override this to restrict them.
    ''' </summary>
    Public Overrides Function GetExecuteValidity() As Boolean
        Return True
    End Function

    Public Overrides Function PerformContinuousTest() As Integer
        Return 0
    End Function

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

End Class
