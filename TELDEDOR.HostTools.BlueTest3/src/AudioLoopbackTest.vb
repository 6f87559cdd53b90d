' Keeps a shared list of audio loop records and tears them down through the test engine. Each
' record pairs a source and a sink channel with the source, sink and transform IDs opened for
' them. StopLoopback disconnects the transform before closing the source and the sink, and it
' always empties the list afterwards.
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class AudioLoopbackTest : Inherits AudioTest
    Protected Class AudioLoopData

        Public SourceChannelId As UShort
        Public SinkChannelId As UShort

        Public SourceId As UShort
        Public SinkId As UShort
        Public TransformId As UShort

        ''' <summary>
        ''' All IDs start at 0, which StopLoopback treats as nothing opened, so a record can be
        ''' added before any handle exists.
        ''' </summary>
        Public Sub New(ByVal aSourceChannelId As UShort, ByVal aSinkChannelId As UShort)

            SourceChannelId = aSourceChannelId
            SinkChannelId = aSinkChannelId

            SourceId = 0
            SinkId = 0
            TransformId = 0

        End Sub

    End Class

    ''' <summary>
    ''' This list is shared, so every instance of every subclass sees and adds to the same set of
    ''' loops.
    ''' </summary>
    Protected Shared mAudioLoops As New List(Of AudioLoopData)

    Protected Sub New(ByVal aTestName As String)
        MyBase.New(aTestName)
    End Sub

    Protected Function StopLoopback() As Integer
        Dim Ret As Integer = 1

        ' An empty list leaves Ret at 1, so success is reported. Once any call returns a value
        ' other than 1, the rest of that record is skipped and the loop exits.
        For Each lp As AudioLoopData In mAudioLoops
            If Ret = 1 AndAlso lp.TransformId > 0 Then
                Ret = Global.TestEngine.teAudioDisconnect(TestEngine.TestEngineHandle, lp.TransformId)
                If Ret <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to disconnect audio between source channel {0} and sink channel {1}.", lp.SourceChannelId, lp.SinkChannelId))
                End If
            End If
            If Ret = 1 AndAlso lp.SourceId > 0 Then
                Ret = Global.TestEngine.teAudioCloseSource(TestEngine.TestEngineHandle, lp.SourceId)
                If Ret <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to close audio source for channel {0}.", lp.SourceChannelId))
                End If
            End If
            If Ret = 1 AndAlso lp.SinkId > 0 Then
                Ret = Global.TestEngine.teAudioCloseSink(TestEngine.TestEngineHandle, lp.SinkId)
                If Ret <> 1 Then
                    mReporter.Report(IReporter.ReportWindows.LOG, String.Format("ERROR: Failed to close audio sink for channel {0}.", lp.SinkChannelId))
                End If
            End If
            If Ret <> 1 Then Exit For

        Next
        mAudioLoops.Clear()

        Return Ret
    End Function

End Class
