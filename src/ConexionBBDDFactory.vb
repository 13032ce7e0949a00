''' <summary>
''' Creates the repository implementation for a requested connection type. It also records that type
''' in shared state, so other code can later read it through TipoConexion.
''' </summary>
Public Class ConexionBBDDFactory

    Private Shared m_TipoConexion As EnumDataExtractor.eTipoConexion

    ''' <summary>
    ''' Devuelve la clase de conexion correspondiente a la solicitada
    ''' </summary>    
    Public Shared Function ObtieneRepositorio(ByVal TipoConex As EnumDataExtractor.eTipoConexion) As IRepositorio

        Dim oRepositorio As IRepositorio = Nothing

        Try
            ' The type is saved before the Select, so it is recorded even when no case matches.
            m_TipoConexion = TipoConex

            Select Case TipoConex
                Case EnumDataExtractor.eTipoConexion.Access
                    oRepositorio = New ConexionAccess
                Case EnumDataExtractor.eTipoConexion.SQLServer
                    oRepositorio = New ConexionSQL
            End Select
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try

        ' The result is Nothing for any type other than Access or SQLServer, or when a constructor
        ' throws (that exception is logged).
        Return oRepositorio

    End Function

    Public Shared ReadOnly Property TipoConexion As EnumDataExtractor.eTipoConexion
        Get
            Return m_TipoConexion
        End Get
    End Property

End Class
