Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' PIO lines 0-31, for chips where PioTest.SupportExtended is True. Write drives the lines in the
''' mask (parameter 0) to the values (parameter 1).
''' </summary>
Public MustInherit Class PioTest32
    Inherits PioTest
    Protected Const HEX_FORMAT_32 As String = "0x{0:X8}"

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    Public Overrides Function Read() As Integer
        Dim retVal As Integer
        Dim lDirection As UInteger
        SetReport("") 'Reset report back to default
        retVal = TestEngine.bccmdGetPio32(TestEngine.TestEngineHandle, lDirection, mValue)
        If retVal = 1 Then
            mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Direction: " & HEX_FORMAT_32, lDirection)
            mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Values:    " & HEX_FORMAT_32, mValue)
        End If
        Return retVal
    End Function

    Public Overrides Function Write() As Integer
        SetReport("") 'Reset report back to default
        mPioMask = Parameters(0).Value
        mValue = Parameters(1).Value
        Return TestEngine.bccmdSetPio32(TestEngine.TestEngineHandle, mPioMask, mValue)
    End Function
End Class
