' Stops the radio through teRadStop without checking the shared flag, unlike StopIfRequired. On
' success it clears the shared stop flag and the running-test reference.
Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Public Class RadStopTest
    Inherits QHciRadioTest

    Public Sub New()
        MyBase.New("RF TEST STOP")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim Status As Integer
        Status = Global.TestEngine.teRadStop(TestEngine.TestEngineHandle)
        If (Status = 1) Then
            mRadStopRequired = False
            mRunningTxTest = Nothing
        End If

        Return Status
    End Function

End Class
