''' <summary>
''' Plain data holder with no logic for one element of FicheroEncargos.Items. Its 24 properties
''' match the fields in the FicheroEncargos catalog by name and order, but the seven date fields are
''' held as String rather than DateTime, and this class does no conversion.
''' </summary>
Public Class FicheroEncargosLineas
    Public Property IdEncargo As Integer
    Public Property NumeroEncargo As Integer
    Public Property Fecha As String
    Public Property CNArticulo As String
    Public Property Denominacion As String
    Public Property Unidades As Integer
    Public Property IdVendedor As Integer?
    Public Property CodVendedor As Integer?
    Public Property NombreVendedor As String
    Public Property IdCliente As Integer?
    Public Property Motivo As String
    Public Property IdProveedor As Integer
    Public Property CodProveedor As Integer
    Public Property NombreProveedor As String
    Public Property Estado As String
    Public Property FEntrega As String
    Public Property DiasCaducidad As Integer
    Public Property AlertaDev As String
    Public Property FPedido As String
    Public Property FRecepcion As String
    Public Property FVenta As String
    Public Property FCaducidad As String
    Public Property FDevolucion As String
    Public Property Observaciones As String

End Class
