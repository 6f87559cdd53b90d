Namespace TestControl

    ''' <summary>
    ''' One test of the list: its name, its parameters, and how it runs once or continuously.
    ''' </summary>
    Public MustInherit Class TestBase

        ''' <summary>The engine's success code.</summary>
        Public Const c_host_Clean_Exit As Integer = 1

        ''' <summary>The device all tests use; set through TestControlBase.DeviceControl.</summary>
        Protected Friend Shared mDeviceControl As IDeviceControl

        ''' <summary>The control the test was added to.</summary>
        Protected Friend mReporter As IReporter

        Private ReadOnly mName As String
        Private ReadOnly mParameters As New List(Of TestParameter)

        Protected Sub New(ByVal aName As String)
            mName = aName
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Parameters As List(Of TestParameter)
            Get
                Return mParameters
            End Get
        End Property

        ''' <summary>While True, a successful run starts polling PerformContinuousTest.</summary>
        Public Property ContinuousEnabled As Boolean

        Public MustOverride Function PerformTest() As Integer

        ''' <summary>
        ''' Runs the test and returns its result; aReport gets a text whose {0} the caller fills
        ''' with the outcome (empty: nothing to report).
        ''' </summary>
        Public Overridable Function RunTest(ByRef aReport As String, Optional ByRef aErrorString As String = Nothing) As Integer
            Dim lResult As Integer = PerformTest()
            aReport = GetReport()
            Return lResult
        End Function

        ''' <summary>The text RunTest hands back; "" by default (no report).</summary>
        Protected Overridable Function GetReport() As String
            Return ""
        End Function

        Public Overridable Function GetExecuteValidity() As Boolean
            Return True
        End Function

        ''' <summary>One poll of a continuous test; returns the engine's result code.</summary>
        Public Overridable Function PerformContinuousTest() As Integer
            Return 0
        End Function

        ''' <summary>Milliseconds between polls; 0 for a test that does not poll.</summary>
        Public Overridable Function GetContinuousTestPeriod() As Integer
            Return 0
        End Function

        ''' <summary>Called after the chip was reset.</summary>
        Public Overridable Sub Reset()
        End Sub

    End Class

End Namespace
