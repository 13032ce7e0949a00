''' <summary>
''' Groups public string constants used as shared settings: four date and date-time format patterns,
''' two absolute folder paths and three short node identifiers.
''' </summary>
Public Class Constants
    Public Const FORMATOFECHA As String = "MM/dd/yyyy"
    Public Const FORMATOFECHAHORA_ACCES As String = "yyyyMMddhhnnss"
    Public Const FORMATOFECHAHORA_ACCES_STR As String = "MM/dd/yyyy HH:mm:ss"
    Public Const FORMATOMESANU As String = "MM/yyyy"

    Public Const RUTALOGUW As String = "C:\FarmaWin\"
    Public Const RUTALOGU360 As String = "C:\QuaretroWin\Programa\"

    Public Const NODO1 As String = "UW"
    Public Const NODO2 As String = "lat"
    Public Const NODO3 As String = "ab"

End Class
