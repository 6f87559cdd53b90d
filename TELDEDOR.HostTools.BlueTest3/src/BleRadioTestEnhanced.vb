Option Strict On
Option Explicit On
Option Infer Off
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.TesterInterface

''' <summary>
''' Base for the LE enhanced tests. It adds the LE test end with its packet count report and the
''' 2M PHY channel warning.
''' </summary>
Public MustInherit Class BleRadioTestEnhanced
    Inherits BleRadioTest

    Public Sub New(ByVal aName As String)
        MyBase.New(aName)
    End Sub

    Protected Overrides Function TestEndAndReport() As Integer
        Dim Status As Integer
        Dim NumRxPackets As UInt16

        ' NumRxPackets is filled by the engine call. It is only reported when Status is 1.
        Status = Global.TestEngine.hciLeTestEnd(TestEngine.TestEngineHandle, NumRxPackets)

        If (Status = 1) Then
            ' Test has ended and result code received
            If (mLastGoodCommand = TestCommands.TEST_RX) Then
                ' Last successful command was a receiver test.
                ' Therefore, display the number of packets received.
                mReporter.Report(, String.Format("Received packet count: {0}", NumRxPackets))
            End If
            ' Only a successful end clears the RX state. A second end after an RX test
            ' therefore prints no count, and a failed end leaves RX recorded so the next end
            ' still reports.
            mLastGoodCommand = TestCommands.TEST_END
        End If

        Return Status
    End Function

    Protected Sub WarnIf2LePhyNotApplicable(ByVal aChannel As Byte, ByVal aPhy As Byte)
        ' BT 5 spec disallows the use of the 2M PHY for LE channels 0, 12 and 39 for
        ' end user scenarios in order to maintain spectrum usage compliance.
        ' If the 2M PHY is selected for these channels, display a warning as the
        ' test operator should consider using a different PHY.
        If (aPhy = 2) Then
            ' PHY value 2 is PHY_2M in both the TX and RX PHY enums. This only warns; the
            ' caller still starts the test.
            Select Case aChannel
                Case 0, 12, 39
                    mReporter.Report(IReporter.ReportWindows.LOG, _
                        "WARNING: The 2M PHY option is not supported for channels 0, 12 and 39 in end user scenarios, as per the BT specification. Therefore, product certification testing should not be performed with the 2M PHY on these channels.")
            End Select

        End If

    End Sub

End Class
