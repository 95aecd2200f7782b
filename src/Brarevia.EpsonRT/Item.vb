''' <summary>
''' Articoli sullo scontrino
''' </summary>
Public Class Item

#Region " Constructor "

    ''' <summary>
    ''' Kept private so callers must pass a description, which also sets the line kind.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Friend Sub New(ByVal itemDescription As String, ByVal itemQuantity As Integer, ByVal itemPrice As Decimal, ByVal itemVat As Integer)
        Me.Description = itemDescription
        Me.Quantity = itemQuantity
        Me.Price = itemPrice
        Me.Vat = itemVat
        Me.ItemUDGType = ItemUDGTypeValues.YPrintedItem
    End Sub

    ''' <summary>
    ''' Quantity, Price and Vat keep their field defaults (0, zero, 1) here, so only ItemUDGType
    ''' tells a text line from a sold item.
    ''' </summary>
    Friend Sub New(ByVal itemDescription As String)
        Me.Description = itemDescription
        Me.ItemUDGType = ItemUDGTypeValues.NPrintedItem
    End Sub

#End Region

#Region " Properties "

    Friend ReadOnly ItemUDGType As ItemUDGTypeValues = ItemUDGTypeValues.YPrintedItem
    Public ReadOnly Description As String = String.Empty

#Region " YPrintedItem Properties "

    Public ReadOnly Quantity As Integer = 0
    Public ReadOnly Price As Decimal = Decimal.Zero
    Public ReadOnly Vat As Integer = 1

#End Region

#End Region

#Region " Enums "

    Friend Enum ItemUDGTypeValues As Integer
        YPrintedItem = 0
        NPrintedItem = 1
    End Enum

#End Region

End Class
