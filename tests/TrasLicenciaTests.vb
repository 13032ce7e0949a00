Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' The steps of ExtractData behind the licence check, started by TrasLicencia.
''' </summary>
Public Class TrasLicenciaTests
    ''' <summary>
    ''' This request is shared by all tests. Iniciar overwrites Filtros every time, so each test
    ''' must start through Iniciar.
    ''' </summary>
    Private Shared ReadOnly peticion As New ParamEntrada With {.IdProducto = "0001", .IdLlamada = "01"}

    Private Shared Function Iniciar(configApi As String, Optional filtros As String = Nothing, Optional parametroApi As String = Nothing,
                                    Optional tipo As EnumDataExtractor.eTipoConexion = EnumDataExtractor.eTipoConexion.SQLServer) As TrasLicencia
        ' UW 1 selects Access and 0 selects SQL Server.
        Entorno.EscribirConfig(If(tipo = EnumDataExtractor.eTipoConexion.Access, "1", "0"))
        peticion.Filtros = filtros
        ' The marketplace data as the licence reply fills it. ClaveApi is the password that
        ' LeerZip uses to open each output zip.
        Return New TrasLicencia(peticion, tipo, New DatosMarketplace With {.NombrePack = "Pack", .ProximaRenovacion = "01/01/27", .ConfigApi = configApi, .ClaveApi = "clave-api", .ParametroApi = parametroApi})
    End Function

    ''' <summary>
    ''' The Items array from the single JSON entry of the output zip.
    ''' </summary>
    Private Shared Function Items(fichero As FicheroSalida) As JArray
        Return CType(Entorno.LeerZip(fichero.RutaZip, "clave-api")("Items"), JArray)
    End Function

    ''' <summary>
    ''' Derived line values: BOLSAS MgPc 40 fits (PVP 10 − PC 6) / PVP 10 × 100, and TRANSMISIONES
    ''' Faltas 2 is Pedidas 5 − Servidas 3.
    ''' </summary>
    <Theory>
    <InlineData(EnumDataExtractor.TipoFichero.VENTAS, "INSERT INTO Ventas (IdVenta, Anio, Fecha) VALUES (7, 2026, '2026-02-01 10:20:30'); INSERT INTO VentasLineas (IdVenta, NLinea, Unidades) VALUES (7, 1, 3)", 10020, "Anio", "2026", 11020, "NLinea", "1")>
    <InlineData(EnumDataExtractor.TipoFichero.ALBARANES, "INSERT INTO Albaranes (IdAlbaran, NReferenciaAlb) VALUES (7, 'R-1'); INSERT INTO AlbaranesLineas (IdAlbaran, NLinea, Recibidas) VALUES (7, 1, 4)", 20080, "NReferenciaAlb", "R-1", 21070, "Recibidas", "4")>
    <InlineData(EnumDataExtractor.TipoFichero.ARTICULOS, "INSERT INTO Articulos (IdArticulo, CNArticulo, Denominacion) VALUES (7, '654321', 'Crema')", 30020, "Denominacion", "Crema", 0, Nothing, Nothing)>
    <InlineData(EnumDataExtractor.TipoFichero.PEDIDOS, "INSERT INTO Pedidos (IdPedido, NumeroPedido, Fecha) VALUES (7, 12, '2026-02-01 09:00:00'); INSERT INTO PedidosLineas (IdPedido, NumeroLinea, Pedidas) VALUES (7, 1, 5)", 50020, "NumeroPedido", "12", 51050, "Pedidas", "5")>
    <InlineData(EnumDataExtractor.TipoFichero.BOLSAS, "INSERT INTO Bolsas (IdBolsa, NombreBolsa) VALUES (7, 'Verano'); INSERT INTO BolsasLineas (IdBolsa, NumeroLinea, Cantidad, PVP, PC) VALUES (7, 1, 2, 10, 6)", 40030, "NombreBolsa", "Verano", 41110, "MgPc", "40")>
    <InlineData(EnumDataExtractor.TipoFichero.CARTERAS, "INSERT INTO Carteras (IdCartera, NombreCartera) VALUES (7, 'Solar'); INSERT INTO CarterasLineas (IdCartera, NumeroLinea, Cantidad) VALUES (7, 1, 6)", 60030, "NombreCartera", "Solar", 61050, "Cantidad", "6")>
    <InlineData(EnumDataExtractor.TipoFichero.ENCARGOS, "INSERT INTO Encargos (IdEncargo, Motivo) VALUES (7, 'Falta')", 70110, "Motivo", "Falta", 0, Nothing, Nothing)>
    <InlineData(EnumDataExtractor.TipoFichero.CLIENTES, "INSERT INTO Clientes (IdCliente, Nombre) VALUES (7, 'Ana')", 80030, "Nombre", "Ana", 0, Nothing, Nothing)>
    <InlineData(EnumDataExtractor.TipoFichero.TRANSMISIONES, "INSERT INTO Transmisiones (IdTransmision, TipoTransmision) VALUES ('T7', 'Pedido'); INSERT INTO TransmisionesLineas (IdTransmision, IdArticulo, Pedidas, Servidas) VALUES ('T7', 1, 5, 3)", 90050, "TipoTransmision", "Pedido", 91060, "Faltas", "2")>
    <InlineData(EnumDataExtractor.TipoFichero.PROMOCIONES, "INSERT INTO Promociones (IdPromocion, NombrePromo) VALUES (7, '2x1')", 100010, "NombrePromo", "2x1", 0, Nothing, Nothing)>
    Public Sub CadaTipoSeExportaConSoloLosCamposVisibles(tipo As EnumDataExtractor.TipoFichero, filas As String, codigo As Integer, campo As String, valor As String,
                                                        codigoLinea As Integer, campoLinea As String, valorLinea As String)
        Entorno.NuevaBaseDatos(filas)
        ' Call 01 gets the header code and, for types with lines, one line code after '-'; call 02
        ' is listed but not requested. For VENTAS this gives 01*10020-11020,02*10010.
        Dim paso = Iniciar("01*" & codigo & If(campoLinea Is Nothing, "", "-" & codigoLinea) & ",02*10010")
        paso.Ejecutar()
        ' A successful run leaves salida as Nothing.
        Assert.Null(paso.salida)
        Dim fichero = paso.lFileOut.Single()
        Assert.Equal(tipo, fichero.Tipo)
        ' The JSON name is the call id, the type name and the product id, for example
        ' 01VENTAS0001.json.
        Assert.Equal("01" & tipo.ToString & "0001.json", fichero.Nombre)
        ' The path kept for cleanup is the same zip path the output record holds.
        Assert.Equal({fichero.RutaZip}, paso.lFilePathJson)
        Dim json = Entorno.LeerZip(fichero.RutaZip, "clave-api")
        ' In each case the header carries the type, the company's NIF and CP, and the pack name,
        ' whatever codes were chosen.
        Assert.Equal({tipo.ToString, "B12345678", "28001", "Pack"}, {"Tipo", "NIF", "CP", "Nombre_pack"}.Select(Function(c) json("cabecera")(c).ToString))
        Dim item = CType(json("Items").Single(), JObject)
        Assert.Equal(valor, item(campo).ToString)
        If campoLinea Is Nothing Then
            ' The item holds only the chosen field. lineasItem appears only when a line code was
            ' chosen, and then holds only that line field.
            Assert.Equal({campo}, item.Properties().Select(Function(p) p.Name))
        Else
            Assert.Equal({campo, "lineasItem"}, item.Properties().Select(Function(p) p.Name))
            Dim linea = CType(item("lineasItem").Single(), JObject)
            Assert.Equal({campoLinea}, linea.Properties().Select(Function(p) p.Name))
            Assert.Equal(valorLinea, linea(campoLinea).ToString)
        End If
    End Sub

    <Fact>
    Public Sub IdLlamadaQueNoEstaEnConfigApi06()
        Entorno.NuevaBaseDatos()
        ' configApi lists only call 02, so call 01 has no visible codes and the run ends with 06
        ' with no file made.
        Dim paso = Iniciar("02*10010")
        paso.Ejecutar()
        Assert.Equal("06", paso.salida.CodResp)
        Assert.Empty(paso.lFileOut)
    End Sub

    <Fact>
    Public Sub FiltrosDeLaPeticion()
        Entorno.NuevaBaseDatos("INSERT INTO Ventas (IdVenta, Anio) VALUES (7, 2025); INSERT INTO Ventas (IdVenta, Anio) VALUES (8, 2026); " &
                               "INSERT INTO VentasLineas (IdVenta, NLinea) VALUES (7, 1); INSERT INTO VentasLineas (IdVenta, NLinea) VALUES (8, 1); " &
                               "INSERT INTO Articulos (IdArticulo, Stock) VALUES (1, 5)")
        ' The request filter keeps only sale 8.
        Dim valido = Iniciar("01*10010-30040", "(IdVenta,>=,8)")
        valido.Ejecutar()
        Assert.Equal({"8"}, Items(valido.lFileOut.First()).Select(Function(i) i("IdVenta").ToString))
        ' Sales are made first; the stock filter is then rejected and the sales zip is deleted,
        ' with its path, so that ExtractData answers 08 and not 01.
        Dim rechazado = Iniciar("01*10010-30040", "(IdVenta,>=,8)&(Stock,como,5)")
        rechazado.Ejecutar()
        Assert.Equal("08", rechazado.salida.CodResp)
        Assert.Empty(rechazado.lFilePathJson)
        ' The output record stays in lFileOut even though its zip file has been deleted.
        Assert.False(File.Exists(rechazado.lFileOut.Single().RutaZip))
    End Sub

    <Fact>
    Public Sub EnAlbaranesCualquierFiltroInvalidoRechaza()
        Entorno.NuevaBaseDatos("INSERT INTO Albaranes (IdAlbaran) VALUES (7); INSERT INTO AlbaranesLineas (IdAlbaran, NLinea) VALUES (7, 1)")
        ' siete cannot be read as an integer id, so the filter is invalid. Albaranes rejects with
        ' 08 and records no output.
        Dim paso = Iniciar("01*20010", "(IdAlbaran,=,siete)")
        paso.Ejecutar()
        Assert.Equal("08", paso.salida.CodResp)
        Assert.Empty(paso.lFileOut)
    End Sub

    <Fact>
    Public Sub ParametroApiFiltraYGuardaElIntervalo()
        Entorno.NuevaBaseDatos("INSERT INTO Clientes (IdCliente, Nombre) VALUES (7, 'Ana'); INSERT INTO Clientes (IdCliente, Nombre) VALUES (8, 'Eva')")
        ' Call 02's filter does not touch call 01. Call 01's filter keeps names containing va, and
        ' the trailing 90 is saved in ab for product 0001, call 01.
        Dim paso = Iniciar("01*80030", parametroApi:="02*(IdCliente,=,7)*01*(Nombre,contiene,va)*CA*90")
        paso.Ejecutar()
        Assert.Equal({"Eva"}, Items(paso.lFileOut.Single()).Select(Function(i) i("Nombre").ToString))
        ' ab is decrypted into a list of CadConfig, the same form ExtractDataTests writes.
        Dim intervalos = JsonConvert.DeserializeObject(Of List(Of CadConfig))(Utils.DecryptData(Entorno.LeerConfig().DocumentElement("ab").InnerText))
        Assert.Equal({"0001", "01", "90"}, {intervalos.Single().IdProducto, intervalos.Single().IdLlamada, intervalos.Single().N.ToString})
    End Sub

    <Fact>
    Public Sub CierreDeEjercicioEnAccess()
        Entorno.NuevaBaseDatos("INSERT INTO Clientes (IdCliente, Nombre) VALUES (7, 'Ana')")
        ' The marker lives in Txt under the folder that GetDirDatos returns.
        Dim marca = New ConexionAccess().GetDirDatos() & "\Txt\CEj_2026_Act.proc"
        ' Without the marker, the Access run exports normally.
        Dim libre = Iniciar("01*80030", tipo:=EnumDataExtractor.eTipoConexion.Access)
        libre.Ejecutar()
        Assert.Null(libre.salida)
        Assert.Single(libre.lFileOut)
        ' The closing process holds its marker file open.
        Entorno.CrearConNombreLiteral(marca)
        ' FileShare.None keeps the marker locked while a second run starts. That run answers 10
        ' with the closing message and exports nothing.
        Using New FileStream(marca, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
            Dim ocupado = Iniciar("01*80030", tipo:=EnumDataExtractor.eTipoConexion.Access)
            ocupado.Ejecutar()
            Assert.Equal("10", ocupado.salida.CodResp)
            Assert.StartsWith("Se esta ejecutando el cierre de ejercicio", ocupado.salida.DescripResp)
            Assert.Empty(ocupado.lFileOut)
        End Using
    End Sub
End Class
