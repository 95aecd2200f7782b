' Holds one immutable line for output. It is either a priced item with description, quantity,
' price and VAT, or a text-only line whose numeric fields keep their initializer defaults.
Option Explicit On
Option Strict On

Public Class Item

    Friend Enum ItemTypeEnum
        Item
        Text
    End Enum

    Friend ReadOnly ItemType As ItemTypeEnum = ItemTypeEnum.Item
    Public ReadOnly Description As String = String.Empty
    Public ReadOnly Quantity As Integer = 0
    Public ReadOnly Price As Decimal = 0
    Public ReadOnly Vat As Integer = 1

    ''' <summary>
    ''' Being private, this constructor forces every instance through one of the two Friend
    ''' constructors below.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Sub New(ByVal sDescription As String, ByVal iQuantity As Integer, ByVal dPrice As Decimal, ByVal iVat As Integer)
        Me.Description = sDescription
        Me.Quantity = iQuantity
        Me.Price = dPrice
        Me.Vat = iVat
        Me.ItemType = ItemTypeEnum.Item
    End Sub

    ''' <summary>
    ''' Only Description and ItemType are set here, so a text line always carries Quantity 0, Price
    ''' 0 and Vat 1.
    ''' </summary>
    Friend Sub New(ByVal sText As String)
        Me.Description = sText
        Me.ItemType = ItemTypeEnum.Text
    End Sub

End Class
