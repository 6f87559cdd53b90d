Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Plays a tone on one sink device and channel after validating the channel, passing frequency and
''' amplitude straight through.
''' </summary>
Public Class StartAudioToneTest : Inherits AudioTest

    Public Sub New()
        MyBase.New("START AUDIO TONE")
        MyBase.Parameters.Add(New TestParameter("Sink", CInt(StreamDevice.CODEC), TestParameter.eDataType.Enumeration, GetType(StreamDevice)))
        MyBase.Parameters.Add(New TestParameter("Channel(s)", 0, TestParameter.eDataType.Decimal16))
        MyBase.Parameters.Add(New TestParameter("Frequency (Hz)", 1000, TestParameter.eDataType.Decimal16))
        MyBase.Parameters.Add(New TestParameter("Amplitude (0-8)", 6, TestParameter.eDataType.Decimal16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim lSink As StreamDevice = CUShort(MyBase.Parameters(0).Value)
        Dim lChannel As UShort = CUShort(MyBase.Parameters(1).Value)

        Dim Ret As Integer = CheckChannelParam(lSink, lChannel)
        ' The tone starts only when CheckChannelParam returned 1; otherwise that code is returned.
        ' Frequency and amplitude go through CUShort, so a value above 65535 or below 0 raises
        ' OverflowException rather than wrapping.
        If Ret = 1 Then
            Ret = Global.TestEngine.teAudioStartTone(TestEngine.TestEngineHandle, lSink, lChannel, CUShort(MyBase.Parameters(2).Value), CUShort(MyBase.Parameters(3).Value))
        End If

        Return Ret
    End Function

End Class
