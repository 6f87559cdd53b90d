' Ends whichever LE test is running and, if it was a receiver test, reports how many packets it
' received.
Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface

Public Class BleRadioEndTestEnhanced
    Inherits BleRadioTestEnhanced

    Public Sub New()
        MyBase.New("BLE TEST END")
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return TestEndAndReport()
    End Function

End Class
