' Base for PCM tone tests. It registers three parameters in a fixed order, frequency, amplitude
' and DC offset, at positions 0, 1 and 2, and subclasses read them by index.
Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl
Imports TELDEDOR.HostTools.Common.Util

Public MustInherit Class PcmToneBase : Inherits Test

    ''' <summary>
    ''' The values are indexes sent to the device; the descriptions carry the Hz text shown to the
    ''' user.
    ''' </summary>
    Private Enum Frequency As UShort
        <DescriptionAttribute("250")> FREQ_250_HZ = 0
        <DescriptionAttribute("500")> FREQ_500_HZ = 1
        <DescriptionAttribute("1000")> FREQ_1000_HZ = 2
        <DescriptionAttribute("2000")> FREQ_2000_HZ = 3
        <DescriptionAttribute("4000")> FREQ_4000_HZ = 4
        <DescriptionAttribute("8000")> FREQ_8000_HZ = 5
    End Enum

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
        ' The defaults are index 2 (1000 Hz), amplitude 6 and offset 0.
        MyBase.Parameters.Add(New TestParameter("Frequency (Hz)",
                                                CLng(Frequency.FREQ_1000_HZ),
                                                TestParameter.eDataType.Enumeration,
                                                GetType(Frequency)))
        MyBase.Parameters.Add(New TestParameter("Amplitude (0-8)", 6, TestParameter.eDataType.Enumeration))
        MyBase.Parameters.Add(New TestParameter("DC offset", 0, TestParameter.eDataType.Enumeration))
    End Sub

End Class
