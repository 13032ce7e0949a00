''' <summary>
''' Plain property bag holding two string identifiers and an integer N.
''' </summary>
Public Class CadConfig
    Public Property IdProducto As String
    Public Property IdLlamada As String
    Public Property N As Integer
End Class
