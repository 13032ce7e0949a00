''' <summary>
''' Repository over the pharmacy's Access database (Jet, through OleDb).
''' </summary>
Public Class ConexionAccess
    Inherits ConexionBBDD

    Private ReadOnly datosLocal As DatosLocal

    Public Sub New()
        MyBase.New(EnumDataExtractor.eTipoConexion.Access, Constants.RUTALOGUW, "Data Source", "Jet OLEDB:Database Password")
        datosLocal = New DatosLocal With {.Dir_Datos = IO.Path.GetDirectoryName(BaseDeDatos)}
    End Sub

    ''' <summary>
    ''' The folder of the Access database.
    ''' </summary>
    Public Function GetDirDatos() As String
        Return datosLocal.Dir_Datos
    End Function

    Public Function GetEjercicioActual() As Integer?
        Return ObtenerDatosImpuestos()?.EjercicioActual
    End Function

    Protected Overrides Function FormatoHora(campo As String) As String
        Return "FORMAT(" & campo & ", 'hh:nn:ss')"
    End Function
End Class
