' Declares two nested enumerations: licence result codes with explicit values 0 to 3, and file
' kinds numbered implicitly from 0 to 9 in declaration order.
Partial Public Class EnumDataExtractor

    Public Enum LicenceResultCode
        OK = 0
        AuthenticationError = 1
        UserDisabled = 2
        NotLicensed = 3
    End Enum

    Public Enum TipoFichero
        VENTAS
        ALBARANES
        ARTICULOS
        PEDIDOS
        BOLSAS
        CARTERAS
        ENCARGOS
        CLIENTES
        TRANSMISIONES
        PROMOCIONES
    End Enum

End Class
