Namespace XapHelperClr

    ''' <summary>
    ''' Tells the chip type from the two halves of the chip ID. Chips from Aura on carry their
    ''' family ID in the upper half, which names the type; a Xap chip has an upper half of 0.
    ''' </summary>
    Public Class XapHelper

        ''' <summary>
        ''' Numbered in order of release, so a comparison such as ">= Jalapeno" selects that chip
        ''' and every later one. A Xap chip, or one not in the table, is type 0.
        ''' </summary>
        Public Enum ChipTypes As Byte
            Aura = 40
            Nahum5021 = 41
            Jalapeno = 42
            Jalapeno2 = 43
            CYW4343x_A0 = 44
            CYW4343x_A2 = 45
            CYW4373 = 46
            Atlas48 = 48
            Atlas49 = 49
        End Enum

        ''' <summary>
        ''' Chips from this type on reach the host through Q-HCI.
        ''' </summary>
        Private Const FIRST_QHCI_TYPE As ChipTypes = ChipTypes.CYW4373

        Private ReadOnly mChipType As ChipTypes

        Public Sub New(ByVal aLow As UShort, ByVal aHigh As UShort)
            If aHigh <= Byte.MaxValue AndAlso [Enum].IsDefined(GetType(ChipTypes), CByte(aHigh)) Then
                mChipType = CType(aHigh, ChipTypes)
            End If
        End Sub

        Public ReadOnly Property ChipType As ChipTypes
            Get
                Return mChipType
            End Get
        End Property

        Public ReadOnly Property UsesQHci As Boolean
            Get
                Return mChipType >= FIRST_QHCI_TYPE
            End Get
        End Property

    End Class

End Namespace
