Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class AudioTest : Inherits Test

    Protected Enum StreamDevice As UShort
        <DescriptionAttribute("PCM")> PCM = 1
        <DescriptionAttribute("I2S")> I2S = 2
        <DescriptionAttribute("CODEC")> CODEC = 3
        <DescriptionAttribute("SPDIF")> SPDIF = 5
        <DescriptionAttribute("Digital mic")> DIGITAL_MIC = 6
    End Enum

    ''' <summary>
    ''' Only the CODEC and digital mic limit uses this constant. The PCM limit of 3 and the limit of
    ''' 1 for other devices are literals in CheckChannelParam.
    ''' </summary>
    Protected Const MAX_CHANNEL_VALUE As UShort = 2

    ''' <summary>
    ''' Returns 1 when the channel is valid. Otherwise it reports the error and returns 0. The
    ''' limits are: CODEC and digital mic at most 2, PCM timeslot at most 3, everything else at most
    ''' 1.
    ''' </summary>
    Protected Function CheckChannelParam(ByVal aDevice As StreamDevice, ByVal aChannel As UShort) As Integer

        ' Ret starts at 1 and drops to 0 only when the one limit chosen for the device is
        ' exceeded. So each call logs at most one error.
        Dim Ret As Integer = 1

        If aDevice = StreamDevice.CODEC OrElse aDevice = StreamDevice.DIGITAL_MIC Then
            If aChannel > MAX_CHANNEL_VALUE Then
                Ret = 0
                ' aDevice.ToString gives the member name, such as DIGITAL_MIC, not the Description
                ' text "Digital mic".
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel(s) must be <= {0} for {1}.", MAX_CHANNEL_VALUE, aDevice.ToString))
            End If
        ElseIf aDevice = StreamDevice.PCM Then
            If aChannel > 3 Then
                Ret = 0
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel(s) (timeslot) must be <= {0} for {1}.", 3, aDevice.ToString))
            End If
        Else
            ' This branch takes I2S, SPDIF and any other number cast to StreamDevice. For example,
            ' I2S with channel 2 returns 0 and logs "must be <= 1 for I2S".
            If aChannel > 1 Then
                Ret = 0
                mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Channel(s) (timeslot) must be <= {0} for {1}.", 1, aDevice.ToString))
            End If
        End If

        Return Ret
    End Function

    Protected Sub New(ByVal aTestName As String)
        MyBase.New(aTestName)
    End Sub

End Class
