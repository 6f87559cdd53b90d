Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' PIO lines 0-15. Write drives the lines in the mask (parameter 0) to the values (parameter 1).
''' </summary>
Public MustInherit Class PioTest16
    Inherits PioTest
    Protected Const HEX_FORMAT_16 As String = "0x{0:X4}"

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    Public Overrides Function Read() As Integer
        Dim retVal As Integer
        Dim lDirection As UShort
        Dim lValue As UShort
        SetReport("") 'Reset report back to default
        retVal = TestEngine.bccmdGetPio(TestEngine.TestEngineHandle, lDirection, lValue)
        If retVal = 1 Then
            mValue = lValue
            mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Direction: " & HEX_FORMAT_16, lDirection)
            mReporter.ReportBits(IReporter.ReportWindows.RESULTS, "PIO Values:    " & HEX_FORMAT_16, mValue)
        End If
        Return retVal
    End Function

    Public Overrides Function Write() As Integer
        SetReport("") 'Reset report back to default
        mPioMask = Parameters(0).Value
        mValue = Parameters(1).Value
        Return TestEngine.bccmdSetPio(TestEngine.TestEngineHandle, CUShort(mPioMask), CUShort(mValue))
    End Function
End Class
