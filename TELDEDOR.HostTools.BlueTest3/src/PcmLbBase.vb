Imports System.ComponentModel
Imports TELDEDOR.HostTools.Common.TestControl

Public MustInherit Class PcmLbBase : Inherits Test

    ''' <summary>
    ''' Whether the chip drives the PCM clock and sync (master) or takes them from outside (slave).
    ''' </summary>
    Private Enum PcmMode As UShort
        <DescriptionAttribute("Slave")> SLAVE = 0
        <DescriptionAttribute("Master")> MASTER = 1
    End Enum

    Protected Sub New(ByVal aName As String)
        MyBase.New(aName)
        ' Parameters(0); subclasses add their own after it.
        MyBase.Parameters.Add(New TestParameter("PCM mode", CInt(PcmMode.MASTER), TestParameter.eDataType.Enumeration, GetType(PcmMode)))
    End Sub

End Class
