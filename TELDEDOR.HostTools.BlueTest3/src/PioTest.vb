Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Base of the PIO tests. The report is empty unless a test sets one with SetReport, so a
''' successful run shows only what Read reports.
''' </summary>
Public MustInherit Class PioTest
    Inherits Test
    Protected mValue As UInteger
    Protected mPioMask As UInteger
    Private mReport As String = String.Empty

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    ''' <summary>
    ''' True when the chip answers a 32-bit PIO read, so the 32-line tests are listed.
    ''' </summary>
    Public Shared Function SupportExtended() As Boolean
        Dim lDirection As UInteger
        Dim lValue As UInteger
        Return TestEngine.bccmdGetPio32(TestEngine.TestEngineHandle, lDirection, lValue) = 1
    End Function

    Public MustOverride Function Read() As Integer
    Public MustOverride Function Write() As Integer

    ''' <summary>
    ''' An empty string resets the report back to the default, which reports nothing.
    ''' </summary>
    Protected Sub SetReport(ByVal aReport As String)
        mReport = aReport
    End Sub

    Protected Overrides Function GetReport() As String
        Return mReport
    End Function
End Class
