''' <summary>
''' ConexionAccess and ConexionSQL on the stand-in database, each test with its own rows.
''' </summary>
Public Class RepositorioTests
    Private Const FILAS_VENTAS As String =
        "INSERT INTO Usuarios VALUES (5, 50, 'Luis'); " &
        "INSERT INTO Ventas (IdVenta, Anio, Fecha, IdVendedor) VALUES (2, 2026, '2026-02-03 09:00:00', 5); " &
        "INSERT INTO Ventas (IdVenta, Anio, Fecha, IdVendedor) VALUES (1, 2026, '2026-02-01 10:20:30', 5); " &
        "INSERT INTO VentasLineas (IdVenta, NLinea, Unidades) VALUES (1, 2, 4); " &
        "INSERT INTO VentasLineas (IdVenta, NLinea, Unidades) VALUES (1, 1, 3); " &
        "INSERT INTO VentasLineas (IdVenta, NLinea, Unidades) VALUES (2, 1, 1)"

    ''' <summary>
    ''' The first two arguments of ObtenerLineasVentas are always Nothing here. Each spec becomes a
    ''' one-filter list, or Nothing when not given.
    ''' </summary>
    Private Shared Function Ventas(tipo As EnumDataExtractor.eTipoConexion, Optional mktplace As String = Nothing, Optional custom As String = Nothing) As List(Of FicheroVentasDetalleCabecera)
        Dim repo = ConexionBBDDFactory.ObtieneRepositorio(tipo)
        Dim campos = New FicheroVentas().dictCampos
        ' Filters resolve names such as IdVenta, NLinea and FechaVenta against the FicheroVentas
        ' field codes.
        Dim lista = Function(spec As String) If(spec Is Nothing, Nothing, New List(Of FiltroGenerico) From {New FiltroGenerico(spec, campos)})
        Return repo.ObtenerLineasVentas(Nothing, Nothing, lista(mktplace), lista(custom))
    End Function

    <Fact>
    Public Sub DatosDeLaFarmaciaONadaSinEmpresa()
        Entorno.NuevaBaseDatos("UPDATE Empresa SET RazonSocial = 'Farmacia Sol', NIF = 'B87654321', NFarmacia = 12, IdComunidadAutonoma = 13, CP = '28002', " &
                               "NumLicencia = 'L-9', MarketplaceUsuario = 'usuario', MarketplaceClave = 'clave'")
        Dim df = ConexionBBDDFactory.ObtieneRepositorio(EnumDataExtractor.eTipoConexion.SQLServer).ObtenerDatosFarmacia()
        ' NFarmacia comes back as text and IdComunidadAutonoma as a number.
        Assert.Equal({"Farmacia Sol", "B87654321", "12", "28002", "usuario", "clave"}, {df.NombreFarmacia, df.NIF, df.NFarmacia, df.CodigoPostal, df.UsuarioMarketplace, df.ClaveMarketplace})
        Assert.Equal(13, df.IdComunidad)
        ' NumLicencia is returned only in encrypted form, which DecryptData turns back into L-9.
        Assert.Equal("L-9", Utils.DecryptData(df.IdQuaretroEncriptado))
        Entorno.Ejecutar("DELETE FROM Empresa")
        ' With no company row, ObtenerDatosFarmacia returns Nothing, checked here through the
        ' Access repository.
        Assert.Null(ConexionBBDDFactory.ObtieneRepositorio(EnumDataExtractor.eTipoConexion.Access).ObtenerDatosFarmacia())
    End Sub

    <Theory>
    <InlineData(EnumDataExtractor.eTipoConexion.SQLServer)>
    <InlineData(EnumDataExtractor.eTipoConexion.Access)>
    Public Sub VentasAgrupadasEnCabecerasConSusLineasEnOrden(tipo As EnumDataExtractor.eTipoConexion)
        Entorno.NuevaBaseDatos(FILAS_VENTAS)
        Dim cabeceras = Ventas(tipo)
        ' Headers come ordered by IdVenta even though sale 2 was inserted first.
        Assert.Equal({1, 2}, cabeceras.Select(Function(c) c.IdVenta))
        Dim primera = cabeceras(0)
        ' FechaVenta is dd/MM/yy HH:mm:ss and Hora repeats the time. NombreVendedor is the
        ' Usuarios name for IdVendedor 5.
        Assert.Equal({"01/02/26 10:20:30", "10:20:30", "Luis"}, {primera.FechaVenta, primera.Hora, primera.NombreVendedor})
        ' Lines come ordered by NLinea, and the Unidades column is read into UnidadesVendidas.
        Assert.Equal({1, 2}, primera.lineasItem.Select(Function(l) l.NLinea))
        Assert.Equal({3, 4}, primera.lineasItem.Select(Function(l) l.UnidadesVendidas))
        Assert.Single(cabeceras(1).lineasItem)
    End Sub

    <Fact>
    Public Sub UnFiltroDeCadaListaAcotaLasFilas()
        Entorno.NuevaBaseDatos(FILAS_VENTAS)
        Assert.Equal({1}, Ventas(EnumDataExtractor.eTipoConexion.SQLServer, mktplace:="(IdVenta,=,1)").Select(Function(c) c.IdVenta))
        ' A filter in the first list narrows the headers to sale 1. A filter in the second list
        ' then narrows that sale's lines to NLinea 2.
        Dim acotadas = Ventas(EnumDataExtractor.eTipoConexion.SQLServer, mktplace:="(IdVenta,=,1)", custom:="(NLinea,=,2)")
        Assert.Equal({2}, acotadas.Single().lineasItem.Select(Function(l) l.NLinea))
        Assert.Equal({1, 2}, Ventas(EnumDataExtractor.eTipoConexion.Access, custom:="(NLinea,=,1)").Select(Function(c) c.IdVenta))
    End Sub

    ''' <summary>
    ''' A date-only "=" matches the whole day in SQL Server and only midnight in Access.
    ''' </summary>
    <Theory>
    <InlineData(EnumDataExtractor.eTipoConexion.SQLServer, New Integer() {1})>
    <InlineData(EnumDataExtractor.eTipoConexion.Access, New Integer() {})>
    Public Sub FiltroDeFechaEnCadaDialecto(tipo As EnumDataExtractor.eTipoConexion, igualAlDia As Integer())
        Entorno.NuevaBaseDatos(FILAS_VENTAS)
        ' Sale 1 is at 10:20:30 on 1 February, so only the SQL Server whole-day match finds it.
        Assert.Equal(igualAlDia, Ventas(tipo, custom:="(FechaVenta,=,01/02/26)").Select(Function(c) c.IdVenta))
        ' Observaciones is never set, so nulo keeps both sales in each dialect.
        Assert.Equal({1, 2}, Ventas(tipo, custom:="(Observaciones,nulo)").Select(Function(c) c.IdVenta))
        Assert.Equal({1}, Ventas(tipo, custom:="(FechaVenta,<,02/02/26)").Select(Function(c) c.IdVenta))
        Assert.Equal({2}, Ventas(tipo, custom:="(FechaVenta,>=,02/02/26)").Select(Function(c) c.IdVenta))
        ' A date with a time compares to the second: 10:20:31 is just after sale 1.
        Assert.Equal({1}, Ventas(tipo, custom:="(FechaVenta,<,01/02/26 10:20:31)").Select(Function(c) c.IdVenta))
    End Sub

    <Fact>
    Public Sub StockConImpuestoPorTipoYNombresDeAplicaPunto()
        ' An article with TipoImpuesto 2, Inclusion 1, Exclusion 3 and UltCotejo on 1 February
        ' 2026.
        Entorno.NuevaBaseDatos("INSERT INTO Impuestos VALUES (2025, 0, 1, 2, 3, 0, 0, 0, 0); " &
                               "INSERT INTO Articulos (IdArticulo, CNArticulo, TipoImpuesto, Inclusion, Exclusion, UltCotejo) VALUES (1, '654321', 2, 1, 3, '2026-02-01 00:00:00')")
        Dim articulo = ConexionBBDDFactory.ObtieneRepositorio(EnumDataExtractor.eTipoConexion.Access).ObtenerLineasStock(Nothing, Nothing, Nothing, Nothing).Single()
        ' For TipoImpuesto 2 the test expects Impuesto 10 and RecEquiv 1.4. Inclusion and
        ' Exclusion come back as texts, and UltCotejo as dd/MM/yy.
        Assert.Equal(10D, articulo.Impuesto)
        Assert.Equal(1.4D, articulo.RecEquiv)
        Assert.Equal({"Incluido en la Oferta del SNS", "Excluido S.S. con Excepciones", "01/02/26"}, {articulo.InclusionSS, articulo.ExclusionSS, articulo.UltCotejo})
    End Sub
End Class
