''' <summary>
''' Holds a data directory path and a numeric N_Puesto, with no behavior.
''' </summary>
Public Class DatosLocal
    Public Property Dir_Datos As String
    Public N_Puesto As Long
End Class
