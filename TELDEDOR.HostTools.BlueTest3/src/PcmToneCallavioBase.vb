' Base for the PCM tone test with a selectable interface. It registers only frequency at position
' 0 and amplitude at position 1, with no DC offset.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.Util

Public MustInherit Class PcmToneCallavioBase : Inherits Test

    ''' <summary>
    ''' Offers four frequencies, indexes 0 to 3, up to 2000 Hz; each value is the index sent to the
    ''' device.
    ''' </summary>
    Private Enum Frequency As UShort
        <DescriptionAttribute("250")> FREQ_250_HZ = 0
        <DescriptionAttribute("500")> FREQ_500_HZ = 1
        <DescriptionAttribute("1000")> FREQ_1000_HZ = 2
        <DescriptionAttribute("2000")> FREQ_2000_HZ = 3
    End Enum

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
        MyBase.Parameters.Add(New TestParameter("Frequency (Hz)",
                                                CLng(Frequency.FREQ_1000_HZ),
                                                TestParameter.eDataType.Enumeration,
                                                GetType(Frequency)))
        MyBase.Parameters.Add(New TestParameter("Amplitude (0-8)", 6, TestParameter.eDataType.Enumeration))
    End Sub

End Class
