Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.Util

Public Class PcmToneStereoTest : Inherits PcmToneBase

    ''' <summary>
    ''' The values 0 to 2 are sent to the device as they are. The Description strings are only
    ''' display text.
    ''' </summary>
    Private Enum Channels As UShort
        <DescriptionAttribute("Both (L & R)")> LEFT_AND_RIGHT = 0
        <DescriptionAttribute("Left only")> LEFT = 1
        <DescriptionAttribute("Right only")> RIGHT = 2
    End Enum

    Public Sub New()
        MyBase.New("PCM TONE STEREO")
        ' This becomes Parameters(3). The values 0, 1 and 2 pick both channels, left or right, and
        ' are passed directly.
        MyBase.Parameters.Add(New TestParameter("Channel(s)", CInt(Channels.LEFT_AND_RIGHT), TestParameter.eDataType.Enumeration, GetType(Channels)))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' All four values come straight from the parameter list. With the defaults this sends
        ' frequency index 2 (1000 Hz), amplitude 6, DC offset 0 and channel selection 0 (both).
        Return Global.TestEngine.radiotestPcmToneStereo(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value), CUShort(MyBase.Parameters(2).Value), CUShort(MyBase.Parameters(3).Value))
    End Function

End Class
