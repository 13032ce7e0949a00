' Enumerations used across the extractor. eTipoConexion selects the SQL dialect in FiltroGenerico
' and the implementation in ProcesoExternoFactory, and the explicit NoDefinido = 0 members are
' each enum's default value.
Partial Public Class EnumDataExtractor
#Region "Proceso Externo"
    Enum eTipoProceso
        HuecoFarmaExport
        SondaStockExport
        SondaVencimExport
        ProcesoExterno
    End Enum
    Enum eTipoConexion
        Access
        SQLServer
        Sqlite
    End Enum
#End Region

#Region "Pedidos Sin Lineas"
    Enum eTipoPedSinLineas
        NoDefinido = 0
        SinEntregar = 1
        Pendiente = 2
    End Enum

#End Region

#Region "Maquinas Expendedoras"
    Enum eTipoMaquinaExpendedora
        NoDefinido = 0
        FoodTaste = 1
        CafeManero = 2
    End Enum

#End Region
End Class
