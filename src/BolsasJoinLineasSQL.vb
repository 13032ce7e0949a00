' Flat row shape for a query that joins each bag with its lines: the bag-level totals, user and
' supplier repeat on every line row. Nullable user and supplier ids and codes let a row have
' neither, and UltModifBolsa is kept as text.
Imports Newtonsoft.Json

Public Class BolsasJoinLineasSQL
    Property NumeroBolsa As Integer
    Property IdBolsa As Integer
    Property NombreBolsa As String
    Property IdUsuario As Integer?
    Property CodUsuario As Integer?
    Property NombreUsuario As String
    Property Lineas As Integer
    Property Unidades As Integer
    Property PVPBolsa As Decimal
    Property PVAlbBolsa As Decimal
    Property PCBolsa As Decimal
    Property UltModifBolsa As String
    Property IdProveedor As Integer?
    Property CodProveedor As Integer?
    Property NombreProveedor As String
    Property NumeroLinea As Integer
    Property CNArticulo As String
    Property Denominacion As String
    Property Cantidad As Integer
    Property Bonificadas As Integer
    Property PVP As Decimal
    Property PVAlb As Decimal
    Property PC As Decimal
    Property PCTotal As Decimal
    Property MgPc As Decimal
End Class
