''' <summary>
''' Groups eight auto-implemented properties into a plain data holder with no validation or
''' behavior.
''' </summary>
Public Class DatosFarmacia
    Public Property IdQuaretroEncriptado As String
    Public Property NIF As String
    Public Property NFarmacia As String
    Public Property NombreFarmacia As String
    ''' <summary>
    ''' The only Integer property, so it reads 0 when unset, while the String properties read
    ''' Nothing.
    ''' </summary>
    Public Property IdComunidad As Integer
    Public Property CodigoPostal As String
    Public Property UsuarioMarketplace As String
    Public Property ClaveMarketplace As String
End Class
