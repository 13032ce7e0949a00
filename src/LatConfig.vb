''' <summary>
''' Pairs a product and call identifier with the Date of the last call.
''' </summary>
Public Class LatConfig
    Public Property IdProducto As String
    Public Property IdLlamada As String
    Public Property LastCall As Date
End Class
