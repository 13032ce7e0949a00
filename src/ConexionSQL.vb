''' <summary>
''' Repository over the pharmacy's SQL Server database (SqlClient).
''' </summary>
Public Class ConexionSQL
    Inherits ConexionBBDD

    Public Sub New()
        MyBase.New(EnumDataExtractor.eTipoConexion.SQLServer, Constants.RUTALOGU360, "Initial Catalog", "Password")
    End Sub

    Protected Overrides Function FormatoHora(campo As String) As String
        Return "FORMAT(" & campo & ", 'HH:mm:ss')"
    End Function
End Class
