''' <summary>
''' Plain data holder with no logic for one detail line: integer identifiers and unit counts, string
''' article code, name and barcode, eight Decimal amounts, and a StockFinal that is Integer? so it
''' can stay without a value.
''' </summary>
Public Class FicheroComprasDetalleLineas

    Public Property IdAlbaran As Integer
    Public Property NLinea As Integer
    Public Property CNArticulo As String
    Public Property DenominacionArticulo As String
    Public Property Pedidas As Integer
    Public Property Bonificadas As Integer
    Public Property Recibidas As Integer
    Public Property PVP As Decimal
    Public Property PVAlb As Decimal
    Public Property PC As Decimal
    Public Property PCTotal As Decimal
    Public Property MgPC As Decimal
    Public Property PVPTotal As Decimal
    Public Property Impuesto As Decimal
    Public Property RecEquiv As Decimal
    Public Property CodigoBarrasArticulo As String
    Public Property StockFinal As Integer?

End Class
