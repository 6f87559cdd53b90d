' Starts a continuous-wave transmission on a BR/EDR channel at a chosen power level. PerformTest
' first stops any radio operation flagged in the shared state. It then checks the channel (0 to
' 78) and power (0 to 11) limits, and only then calls teRadTxCwStart.
Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface
Public Class RadTxCwStartTest
    Inherits QHciRadioTest

    Public Sub New()
        MyBase.New("CW TX")
        Parameters.Add(New TestParameter(String.Format("Channel (0-{0})", MAX_BREDR_CHANNEL), DEFAULT_BREDR_CHANNEL))
        Parameters.Add(New TestParameter(String.Format("Power (0-{0})", MAX_POWER_LEVEL), DEFAULT_POWER_LEVEL))

    End Sub

    Public Overrides Function PerformTest() As Integer

        Dim Status As Integer

        Status = StopIfRequired()

        Dim Channel As Byte = CByte(Parameters(0).Value)
        Dim Power As Byte = CByte(Parameters(1).Value)

        ' Validate parameters
        If (Channel > MAX_BREDR_CHANNEL) Then
            mReporter.Report(IReporter.ReportWindows.LOG, _
                             String.Format("ERROR: Channel must be <= {0}", MAX_BREDR_CHANNEL))
            Status = 0

        ElseIf (Power > MAX_POWER_LEVEL) Then
            mReporter.Report(IReporter.ReportWindows.LOG, _
                             String.Format("ERROR: Power must be <= {0}", MAX_POWER_LEVEL))
            Status = 0
        End If

        ' Validation runs after the stop, so an invalid parameter still ends a running radio test.
        ' A failed stop also skips the start.
        If (Status = 1) Then

            Status = Global.TestEngine.teRadTxCwStart(TestEngine.TestEngineHandle, Channel, Power)

            If (Status = 1) Then
                ReportBrEdrChannelFrequency(Channel)
                ' Recording this test as running and setting the flag makes the next
                ' StopIfRequired, from any test, stop this transmission.
                mRadStopRequired = True
                mRunningTxTest = Me
            End If

        End If


        Return Status

    End Function

End Class
