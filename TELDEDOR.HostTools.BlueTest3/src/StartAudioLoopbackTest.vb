Imports TELDEDOR.HostTools.Common.TestControl

''' <summary>
''' Opens a source and a sink and connects them. The loop is recorded before the first open, so
''' StopLoopback also closes what a failed start left open.
''' </summary>
Public Class StartAudioLoopbackTest : Inherits AudioLoopbackTest

    Public Sub New()
        MyBase.New("START AUDIO LOOPBACK")
        ' PerformTest reads these parameters by index 0 to 3, so source, source channel, sink and
        ' sink channel must stay in this order.
        MyBase.Parameters.Add(New TestParameter("Source", CInt(StreamDevice.CODEC), TestParameter.eDataType.Enumeration, GetType(StreamDevice)))
        MyBase.Parameters.Add(New TestParameter("Source channel(s)", 0, TestParameter.eDataType.Decimal16))
        MyBase.Parameters.Add(New TestParameter("Sink", CInt(StreamDevice.CODEC), TestParameter.eDataType.Enumeration, GetType(StreamDevice)))
        MyBase.Parameters.Add(New TestParameter("Sink channel(s)", 0, TestParameter.eDataType.Decimal16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Dim lSource As StreamDevice = CUShort(MyBase.Parameters(0).Value)
        Dim lSourceChannel As UShort = CUShort(MyBase.Parameters(1).Value)
        Dim lSink As StreamDevice = CUShort(MyBase.Parameters(2).Value)
        Dim lSinkChannel As UShort = CUShort(MyBase.Parameters(3).Value)

        ' Both channels are checked before any device is opened. The sink check runs only if the
        ' source check returned 1, and the first code other than 1 is returned unchanged.
        Dim Ret As Integer = CheckChannelParam(lSource, lSourceChannel)
        If Ret = 1 Then Ret = CheckChannelParam(lSink, lSinkChannel)
        If Ret <> 1 Then Return Ret

        Dim lp As New AudioLoopData(lSourceChannel, lSinkChannel)
        mAudioLoops.Add(lp)

        ' Each ByRef id argument receives the id the library writes. The source and sink ids then
        ' feed teAudioConnect, which writes lp.TransformId.
        Ret = Global.TestEngine.teAudioOpenSource(TestEngine.TestEngineHandle, lSource, lSourceChannel, lp.SourceId)
        ' A failed source open returns at once, so the sink is never opened. A failed sink open
        ' likewise skips the connect.
        If Ret <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to open audio source for channel {0}.", lSourceChannel))
            Return Ret
        End If
        Ret = Global.TestEngine.teAudioOpenSink(TestEngine.TestEngineHandle, lSink, lSinkChannel, lp.SinkId)
        If Ret <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to open audio sink for channel {0}.", lSinkChannel))
            Return Ret
        End If
        Ret = Global.TestEngine.teAudioConnect(TestEngine.TestEngineHandle, lp.SourceId, lp.SinkId, lp.TransformId)
        ' A connect failure is only logged, and its code still reaches the caller as the return
        ' value.
        If Ret <> 1 Then
            mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to connect audio between source channel {0} and sink channel {1}.", lSourceChannel, lSinkChannel))
        End If

        Return Ret
    End Function

End Class
