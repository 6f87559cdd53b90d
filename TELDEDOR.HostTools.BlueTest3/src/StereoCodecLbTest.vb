' Runs a stereo codec loopback with a chosen sample rate and route, and is offered only when the
' connected chip is family 1.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.Util

Public Class StereoCodecLbTest : Inherits Test

    Private Enum Route As UShort
        <DescriptionAttribute("Mic->Spk direct")> MIC_TO_SPEAKER_DIRECT = 0
        <DescriptionAttribute("MicR->SpkL&R")> MIC_R_TO_SPEAKER_L_AND_R = 1
        <DescriptionAttribute("MicL->SpkL&R")> MIC_L_TO_SPEAKER_L_AND_R = 2
        <DescriptionAttribute("Mic->Spk crossed")> MIC_TO_SPEAKER_CROSSED = 3
    End Enum


    ''' <summary>
    ''' These are real rates in Hz, not indexes. The largest, 44100, still fits the CUShort
    ''' conversion in PerformTest.
    ''' </summary>
    Private ReadOnly SAMPLE_RATES() As Long = New Long() {8000, 11025, 16000, 22050, 24000, 32000, 44100}
    ''' <summary>
    ''' Fixed at construction, so the Device must be connected and its family read before this test
    ''' is created; otherwise family 0 disables the test.
    ''' </summary>
    Private ReadOnly mSupported As Boolean

    Public Sub New()
        MyBase.New("STEREO CODEC LB")
        ' This parameter's value is the rate itself in Hz, unlike Route, whose value is the enum
        ' index.
        MyBase.Parameters.Add(New TestParameter("Sample Rate (Hz)", SAMPLE_RATES(0), TestParameter.eDataType.Enumeration, SAMPLE_RATES))
        MyBase.Parameters.Add(New TestParameter("Route", CInt(Route.MIC_TO_SPEAKER_DIRECT), TestParameter.eDataType.Enumeration, GetType(Route)))
        mSupported = (TestEngine.ChipFamily = 1) 'Only supported by Xap devices
    End Sub

    Public Overrides Function GetExecuteValidity() As Boolean
        Return mSupported
    End Function

    Public Overrides Function PerformTest() As Integer
        ' The rate goes first and the route second, both converted to UShort.
        Return Global.TestEngine.radiotestStereoCodecLB(TestEngine.TestEngineHandle, CUShort(MyBase.Parameters(0).Value), CUShort(MyBase.Parameters(1).Value))
    End Function

End Class
