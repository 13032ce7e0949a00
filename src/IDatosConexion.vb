Imports System.Data.Common

''' <summary>
''' Variables comunes a las conexiones
''' </summary>
''' <remarks></remarks>
Public Interface IDatosConexion
    Function GetCadenaDeConexion() As String
    ReadOnly Property RutaLog As String
    ReadOnly Property TipoConexion As EnumDataExtractor.eTipoConexion
    Property BaseDeDatos As String
    Property Password As String
End Interface
