Namespace Global.Utilities

    ''' <summary>
    ''' One line of a receipt, as PrintReceipt hands it on to Sale or SaleAndDisplay.
    ''' </summary>
    Public Class Item
        Public Department As String
        Public Price As Decimal
        Public productName As String
        Public Qty As Decimal
        Public Percent As Decimal
    End Class

End Namespace
