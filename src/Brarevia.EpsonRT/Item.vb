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
        Me.ItemType = ItemTypeEnum.Item
    End Sub

    ''' <summary>
    ''' Quantity, Price and Vat keep their field defaults (0, zero, 1) here, so only ItemType
    ''' tells a text line from a sold item.
    ''' </summary>
    Friend Sub New(ByVal itemDescription As String)
        Me.Description = itemDescription
        Me.ItemType = ItemTypeEnum.Text
    End Sub

#End Region

#Region " Properties "

    Friend ReadOnly ItemType As ItemTypeEnum = ItemTypeEnum.Item
    Public ReadOnly Description As String = String.Empty

#Region " Item Properties "

    Public ReadOnly Quantity As Integer = 0
    Public ReadOnly Price As Decimal = Decimal.Zero
    Public ReadOnly Vat As Integer = 1

#End Region

#End Region

#Region " Enums "

    Friend Enum ItemTypeEnum As Integer
        Item = 0
        Text = 1
    End Enum

#End Region

End Class
