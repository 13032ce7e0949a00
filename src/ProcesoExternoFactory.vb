''' <summary>
''' Maps a connection type to an IProcesoExterno implementation: Access yields
''' ProcesoExternosAccess, while SQLServer or any other value returns Nothing, as does a logged
''' constructor failure.
''' </summary>
Public Class ProcesoExternoFactory
    Public Function CreateClass(ByVal TipoConex As EnumDataExtractor.eTipoConexion) As IProcesoExterno
        Dim instObjeto As IProcesoExterno = Nothing
        Try
            Select Case TipoConex
                Case EnumDataExtractor.eTipoConexion.Access
                    instObjeto = New ProcesoExternosAccess()
                Case EnumDataExtractor.eTipoConexion.SQLServer
            End Select
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Return instObjeto
    End Function
End Class
