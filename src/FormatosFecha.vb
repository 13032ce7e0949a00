''' <summary>
''' Holds three day-first date format patterns as compile-time string constants.
''' </summary>
Public Class FormatosFecha
    Public Const FECHACORTA As String = "dd/MM/yy"
    Public Const FECHAMESANIOLARGO As String = "MM/yyyy"
    Public Const FECHAHORACOMPLETA As String = "dd/MM/yy HH:mm:ss"
End Class
