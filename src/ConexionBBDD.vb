Imports System.Configuration
Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' What ConexionAccess and ConexionSQL share: the connection named in the calling program's
''' connectionStrings and one SQL text per export, which both engines read alike. Each export is a
''' derived table whose columns carry the field names of its dictCampos, so the filters' SQL can be
''' appended to its WHERE 1=1 as it stands.
''' </summary>
Public MustInherit Class ConexionBBDD
    Implements IRepositorio, IDatosConexion

    ''' <summary>
    ''' The connection type; its ToString is also the name the constructor looks up in the calling
    ''' program's connectionStrings, so each enum member used here needs an entry of exactly that
    ''' name.
    ''' </summary>
    Private ReadOnly m_TipoConexion As EnumDataExtractor.eTipoConexion
    Private ReadOnly m_RutaLog As String
    ''' <summary>
    ''' The engine's own keys for the database and the password inside the connection string, as
    ''' passed by ConexionAccess and ConexionSQL; they are used both to read the two values out and
    ''' to write them back.
    ''' </summary>
    Private ReadOnly claveBaseDeDatos As String
    Private ReadOnly clavePassword As String
    ''' <summary>
    ''' The configured entry, kept whole: its ProviderName picks the DbProviderFactory in Consultar,
    ''' and its ConnectionString is the template that GetCadenaDeConexion rebuilds on each call.
    ''' </summary>
    Private ReadOnly cadena As ConnectionStringSettings

    Protected Sub New(tipo As EnumDataExtractor.eTipoConexion, rutaLog As String, _claveBaseDeDatos As String, _clavePassword As String)
        m_TipoConexion = tipo
        m_RutaLog = rutaLog
        claveBaseDeDatos = _claveBaseDeDatos
        clavePassword = _clavePassword
        ' Without an entry of that name, cadena is Nothing and the next line throws, so
        ' construction fails before any query can run.
        cadena = ConfigurationManager.ConnectionStrings(tipo.ToString)
        Dim partes As New DbConnectionStringBuilder With {.ConnectionString = cadena.ConnectionString}
        ' Each value is taken only when its key is present; otherwise BaseDeDatos or Password
        ' stays Nothing. ConexionAccess reads BaseDeDatos right after this constructor to find the
        ' data folder.
        If partes.ContainsKey(claveBaseDeDatos) Then BaseDeDatos = CStr(partes(claveBaseDeDatos))
        If partes.ContainsKey(clavePassword) Then Password = CStr(partes(clavePassword))
    End Sub

#Region "IDatosConexion"
    ''' <summary>
    ''' Both properties are writable after construction, and GetCadenaDeConexion writes them back
    ''' into the connection string each time, so a change takes effect on the next query.
    ''' </summary>
    Public Property BaseDeDatos As String Implements IDatosConexion.BaseDeDatos
    Public Property Password As String Implements IDatosConexion.Password

    Public ReadOnly Property RutaLog As String Implements IDatosConexion.RutaLog
        Get
            Return m_RutaLog
        End Get
    End Property

    Public ReadOnly Property TipoConexion As EnumDataExtractor.eTipoConexion Implements IDatosConexion.TipoConexion
        Get
            Return m_TipoConexion
        End Get
    End Property

    Public Function GetCadenaDeConexion() As String Implements IDatosConexion.GetCadenaDeConexion
        ' Starts again from the configured string rather than from a built one, so the other keys,
        ' such as the provider, are kept. Setting a key to Nothing removes it, so an entry without
        ' a password gets none added.
        Dim partes As New DbConnectionStringBuilder With {.ConnectionString = cadena.ConnectionString}
        partes(claveBaseDeDatos) = BaseDeDatos
        partes(clavePassword) = Password
        Return partes.ConnectionString
    End Function
#End Region

    ''' <summary>
    ''' The engine's expression for the time of day of a date column, as HH:mm:ss text.
    ''' </summary>
    Protected MustOverride Function FormatoHora(campo As String) As String

#Region "Lectura"
    ''' <summary>
    ''' Runs the query and maps each row onto a new T by column name. A date read into a String
    ''' property is written dd/MM/yy, or dd/MM/yy HH:mm:ss when it carries a time; NULL gives Nothing.
    ''' </summary>
    Private Function Consultar(Of T As New)(sql As String) As List(Of T)
        ' A fresh connection is opened and disposed for each call. All rows are read into the list
        ' before it closes, so callers never hold an open reader.
        Dim lista As New List(Of T)
        Using conexion As DbConnection = DbProviderFactories.GetFactory(cadena.ProviderName).CreateConnection()
            conexion.ConnectionString = GetCadenaDeConexion()
            conexion.Open()
            Using comando As DbCommand = conexion.CreateCommand()
                comando.CommandText = sql
                Using lector As DbDataReader = comando.ExecuteReader()
                    While lector.Read()
                        Dim fila As New T
                        For i = 0 To lector.FieldCount - 1
                            ' The property is looked up by column alias, ignoring case, for every
                            ' cell. A column with no matching property is skipped, and a property
                            ' with no column keeps its default: Nothing for String and nullable
                            ' types, 0 for Integer and Decimal.
                            Dim prop As PropertyInfo = GetType(T).GetProperty(lector.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                            ' A NULL column leaves the property at its default instead of calling
                            ' Convertir.
                            If prop IsNot Nothing AndAlso Not lector.IsDBNull(i) Then
                                prop.SetValue(fila, Convertir(lector.GetValue(i), prop.PropertyType))
                            End If
                        Next
                        lista.Add(fila)
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Private Shared Function Convertir(valor As Object, tipo As Type) As Object
        ' Only a DateTime going into a String property is formatted here. A value at midnight has
        ' TimeOfDay zero and gets the short form; one at half past two in the afternoon gets the
        ' full form with 14:30:00.
        If tipo Is GetType(String) AndAlso TypeOf valor Is DateTime Then
            Dim fecha = CDate(valor)
            Return fecha.ToString(If(fecha.TimeOfDay = TimeSpan.Zero, FormatosFecha.FECHACORTA, FormatosFecha.FECHAHORACOMPLETA), CultureInfo.InvariantCulture)
        End If
        ' For a Nullable target, GetUnderlyingType returns the inner type, because ChangeType
        ' cannot convert to Nullable itself. For other targets it returns Nothing, and If falls
        ' back to tipo. For example, a Short column read into an Integer? property becomes an
        ' Integer. A Decimal 1.5 read into a String becomes "1.5" under the invariant culture,
        ' whatever the machine's locale.
        Return Convert.ChangeType(valor, If(Nullable.GetUnderlyingType(tipo), tipo), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Wraps the export's derived table, appends the marketplace filters and then the request's
    ''' filters as FiltroGenerico writes them, and reads the rows in the given order.
    ''' </summary>
    Private Function LeerExportacion(Of T As New)(consulta As String, orden As String, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of T)
        Try
            ' The export's SELECT becomes a derived table aliased T, so the filters name its
            ' column aliases rather than the base tables' columns. Each filter's text must bring
            ' its own leading connector, such as AND, because nothing is inserted between filters
            ' but a space.
            Dim sql As New Text.StringBuilder("SELECT * FROM (" & consulta & ") AS T WHERE 1=1")
            ' The marketplace filters come first, then the request's. Either list may be Nothing
            ' and is then skipped.
            For Each filtros In {lfiltrosMktplace, filtrosCustom}
                If filtros IsNot Nothing Then
                    For Each filtro In filtros
                        Dim cadenaFiltro As String = filtro.cadenaFiltro
                        ' Filters with a Nothing or empty cadenaFiltro add nothing to the SQL.
                        If Not String.IsNullOrEmpty(cadenaFiltro) Then sql.Append(" " & cadenaFiltro)
                    Next
                End If
            Next
            ' ORDER BY goes after all filters and applies to the outer query. The header-and-lines
            ' exports order by header id and line, which Agrupar relies on to keep lines in
            ' sequence. For sales the result reads SELECT * FROM (…) AS T WHERE 1=1 … ORDER BY
            ' IdVenta, NLinea.
            Return Consultar(Of T)(sql.Append(" ORDER BY " & orden).ToString)
        Catch ex As Exception
            ' Any failure is logged against this instance: the connection, the SQL text or a
            ' conversion in Consultar. The method then returns Nothing rather than an empty list,
            ' so callers tell a failed read from an empty one by Nothing.
            Utils.Log(ex.ToString, Me)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A new T with the same-named properties of origen.
    ''' </summary>
    Private Shared Function Copiar(Of T As New)(origen As Object) As T
        Dim destino As New T
        For Each prop In GetType(T).GetProperties()
            ' Source properties are found ignoring case, but the types must match exactly in the
            ' check below. So an Integer on the row is not copied into an Integer? on the target,
            ' and that target property keeps its default without any error.
            Dim propOrigen = origen.GetType().GetProperty(prop.Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            ' Read-only target properties are skipped. This includes lineasItem if it were made
            ' read-only, which Agrupar would then fail to set.
            If propOrigen IsNot Nothing AndAlso prop.CanWrite AndAlso prop.PropertyType Is propOrigen.PropertyType Then
                prop.SetValue(destino, propOrigen.GetValue(origen))
            End If
        Next
        Return destino
    End Function

    ''' <summary>
    ''' Groups the joined rows by header id, in the order read, into headers that carry their lines
    ''' in lineasItem.
    ''' </summary>
    Private Shared Function Agrupar(Of TFila, TCabecera As New, TLinea As New)(filas As List(Of TFila), idCabecera As Func(Of TFila, Object)) As List(Of TCabecera)
        ' Nothing from a failed LeerExportacion is passed through unchanged, so the ObtenerLineas
        ' methods return Nothing in that case too.
        If filas Is Nothing Then Return Nothing
        ' GroupBy yields the groups in the order each key first appears, and keeps the rows within
        ' each group in read order. For example, rows with ids 7, 7, 9 give two headers, the first
        ' holding two lines. The key is boxed as Object but grouped by value equality.
        Return filas.GroupBy(idCabecera).Select(Function(g)
                                                    ' The header fields are copied from the first row of
                                                    ' the group. Every joined row of one header repeats
                                                    ' the same header columns, so any row would give the
                                                    ' same result.
                                                    Dim cabecera = Copiar(Of TCabecera)(g.First())
                                                    ' TCabecera must declare a public writable property
                                                    ' named exactly lineasItem, matched here with case,
                                                    ' of type List(Of TLinea). Otherwise this line
                                                    ' throws. It runs outside LeerExportacion's Try, so
                                                    ' the exception reaches the caller of the
                                                    ' ObtenerLineas method.
                                                    GetType(TCabecera).GetProperty("lineasItem").SetValue(cabecera, g.Select(Function(f) Copiar(Of TLinea)(f)).ToList())
                                                    Return cabecera
                                                End Function).ToList()
    End Function

    ''' <summary>
    ''' The tax rates of the current exercise, the latest in the table.
    ''' </summary>
    Protected Function ObtenerDatosImpuestos() As DatosImpuestos
        Try
            ' The subquery keeps only rows of the highest Ejercicio. If several share it, the
            ' first one read is taken. An empty table gives Nothing, which GetEjercicioActual in
            ' ConexionAccess passes on as a Nothing year.
            Return Consultar(Of DatosImpuestos)("SELECT Ejercicio AS EjercicioActual, IVA0, IVA1, IVA2, IVA3, RecargoEq0, RecargoEq1, RecargoEq2, RecargoEq3 " &
                                               "FROM Impuestos WHERE Ejercicio = (SELECT MAX(Ejercicio) FROM Impuestos)").FirstOrDefault()
        Catch ex As Exception
            Utils.Log(ex.ToString, Me)
            Return Nothing
        End Try
    End Function
#End Region

#Region "IRepositorio"
    Public Function ObtenerDatosFarmacia() As DatosFarmacia Implements IRepositorio.ObtenerDatosFarmacia
        Try
            ' The same row is read twice, into two types. Consultar fills each type only with the
            ' columns it has properties for, so the company fields and the marketplace credentials
            ' come from the lowest IdEmpresa.
            Const sql As String = "SELECT IdComunidadAutonoma, CP, RazonSocial, NIF, NFarmacia, NumLicencia, MarketplaceUsuario, MarketplaceClave FROM Empresa ORDER BY IdEmpresa"
            Dim empresa = Consultar(Of ConfiguracionEmpresa)(sql).FirstOrDefault()
            Dim funcional = Consultar(Of ConfiguracionFuncional)(sql).FirstOrDefault()
            ' This check comes after both reads because both come from the same query. When
            ' empresa has a row, funcional has one too.
            If empresa Is Nothing Then Return Nothing
            Return New DatosFarmacia With {
                .NombreFarmacia = empresa.RazonSocial,
                .NIF = empresa.NIF,
                .NFarmacia = If(empresa.NFarmacia.HasValue, empresa.NFarmacia.Value.ToString(CultureInfo.InvariantCulture), Nothing),
                .IdComunidad = empresa.IdComunidadAutonoma,
                .CodigoPostal = empresa.CP,
                .UsuarioMarketplace = funcional.MarketplaceUsuario,
                .ClaveMarketplace = funcional.MarketplaceClave,
                .IdQuaretroEncriptado = Utils.EncryptData(If(empresa.NumLicencia, String.Empty))
            }
        Catch ex As Exception
            Utils.Log(ex.ToString, Me)
            Return Nothing
        End Try
    End Function

    Public Function ObtenerLineasVentas(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroVentasDetalleCabecera) Implements IRepositorio.ObtenerLineasVentas
        ' The joins are nested in parentheses, which Jet needs for more than one join and SQL
        ' Server also accepts. The one INNER JOIN drops sales without lines. The LEFT JOINs keep a
        ' line whose client, seller, article or lookup rows are missing, with NULL in those
        ' columns. Categorias is joined twice: once as the category and once as the subcategory.
        ' The time column is written through the engine's own FormatoHora.
        Dim sql As String = "SELECT v.IdVenta AS IdVenta, v.Anio AS Anio, v.Fecha AS FechaVenta, " & FormatoHora("v.Fecha") & " AS Hora, v.Puesto AS Puesto, v.Empresa AS Empresa, " &
            "v.PagoEfectivo AS PagoEfectivo, v.PagoTarjeta AS PagoTarjeta, v.Fidelizacion AS Fidelizacion, v.IdCliente AS IdCliente, c.IdPerfil AS IdPerfil, pf.Nombre AS Perfil, " &
            "c.Marketing AS Marketing, v.IdVendedor AS IdVendedor, u.CodUsuario AS CodVendedor, u.Nombre AS NombreVendedor, v.NumeroTiquet AS NumeroTiquet, v.PvpVenta AS PvpVenta, " &
            "v.PvpFactVenta AS PvpFactVenta, v.ImporteBrutoVenta AS ImporteBrutoVenta, v.DescuentoVenta AS DescuentoVenta, v.ImporteNetoVenta AS ImporteNetoVenta, v.Pago AS Pago, " &
            "v.ImporteFacturadoVenta AS ImporteFacturadoVenta, v.CMV AS CMV, v.Beneficio AS Beneficio, v.PtoFidVenta AS PtoFidVenta, v.PtoFidTotal AS PtoFidTotal, v.Observaciones AS Observaciones, " &
            "l.NLinea AS NLinea, l.Operacion AS Operacion, a.CNArticulo AS CNvendido, a.Denominacion AS DenominacionArtVendido, a.CodigoBarras AS CodigoBarrasArtVendido, l.VL AS VL, " &
            "l.RecetaElectronica AS RecetaElectronica, l.IdReceta AS IdReceta, l.PActivoMarca AS PActivoMarca, l.CNPrescrito AS CNPrescrito, l.DenominacionPrescrita AS DenominacionPrescrita, " &
            "l.IdDispensacion AS IdDispensacion, l.IdEntidad AS IdEntidad, l.CodEntidad AS CodEntidad, l.NombreEntidad AS NombreEntidad, l.IdTipoAportacion AS IdTipoAportacion, " &
            "l.CodigoTipoAportacion AS CodigoTipoAportacion, l.NombreTipoAportacion AS NombreTipoAportacion, l.TsiTipoAportacion AS TsiTipoAportacion, l.PorcenTipoAport AS PorcenTipoAport, " &
            "l.Unidades AS UnidadesVendidas, l.PvpArticulo AS PvpArticulo, l.PvpFactArticulo AS PvpFactArticulo, l.ImporteBruto AS ImporteBruto, l.Descuento AS Descuento, " &
            "l.ImporteNeto AS ImporteNeto, l.ImporteFacturado AS ImporteFacturado, l.CMVLinea AS CMVLinea, l.BeneficioLinea AS BeneficioLinea, l.Factura AS Factura, " &
            "l.StockIni AS StockIni, l.StockFin AS StockFin, l.Impuesto AS Impuesto, a.IdFamilia AS IdFamilia, f.CodFamilia AS CodFamilia, f.Nombre AS NombreFamilia, " &
            "a.IdCategoria AS IdCategoria, ca.CodCategoria AS CodCategoria, ca.Nombre AS NombreCategoria, a.IdSubCategoria AS IdSubCategoria, sc.CodCategoria AS CodSubCategoria, " &
            "sc.Nombre AS NombreSubCategoria, a.CodLaboratorio AS CodLaboratorio, lb.Nombre AS NombreLaboratorio, l.LoteDatamatrix AS LoteDatamatrix, l.CaducidadDatamatrix AS CaducidadDatamatrix " &
            "FROM ((((((((Ventas AS v INNER JOIN VentasLineas AS l ON l.IdVenta = v.IdVenta) LEFT JOIN Clientes AS c ON c.IdCliente = v.IdCliente) " &
            "LEFT JOIN Perfiles AS pf ON pf.IdPerfil = c.IdPerfil) LEFT JOIN Usuarios AS u ON u.IdUsuario = v.IdVendedor) LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo) " &
            "LEFT JOIN Familias AS f ON f.IdFamilia = a.IdFamilia) LEFT JOIN Categorias AS ca ON ca.IdCategoria = a.IdCategoria) LEFT JOIN Categorias AS sc ON sc.IdCategoria = a.IdSubCategoria) " &
            "LEFT JOIN Laboratorios AS lb ON lb.CodLaboratorio = a.CodLaboratorio"
        ' The rows are ordered by sale and line, then grouped on IdVenta into headers with their
        ' lines.
        Return Agrupar(Of VentasJoinLineasSQL, FicheroVentasDetalleCabecera, FicheroVentasDetalleLineas)(LeerExportacion(Of VentasJoinLineasSQL)(sql, "IdVenta, NLinea", lfiltrosMktplace, filtrosCustom), Function(f) f.IdVenta)
    End Function

    Public Function ObtenerLineasCompras(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroComprasDetalleCabecera) Implements IRepositorio.ObtenerLineasCompras
        ' Totals of the note and of each of its four tax-rate groups, over its lines.
        Dim totales As New Text.StringBuilder("SELECT IdAlbaran, COUNT(*) AS NumeroLineas, SUM(Recibidas) AS NumeroUnidades")
        ' Each pass adds five aggregates for one tax type. For example, for type 2, BaseTipo2 is
        ' the sum of PC × Recibidas over the lines with TipoImpuesto = 2, and NLineasTipo2 counts
        ' those lines. A line with a TipoImpuesto outside 0 to 3 counts in NumeroLineas and
        ' NumeroUnidades but in no group.
        For tipo = 0 To 3
            totales.Append($", SUM(IIF(TipoImpuesto = {tipo}, PC * Recibidas, 0)) AS BaseTipo{tipo}, SUM(IIF(TipoImpuesto = {tipo}, PVAlb * Recibidas, 0)) AS PvAlbTipo{tipo}" &
                           $", SUM(IIF(TipoImpuesto = {tipo}, PVP * Recibidas, 0)) AS PVPTipo{tipo}, SUM(IIF(TipoImpuesto = {tipo}, 1, 0)) AS NLineasTipo{tipo}" &
                           $", SUM(IIF(TipoImpuesto = {tipo}, Recibidas, 0)) AS NUnidadesTipo{tipo}")
        Next
        totales.Append(" FROM AlbaranesLineas GROUP BY IdAlbaran")
        ' This builds the 20 outer columns, type by type and field by field in the same order as
        ' the aggregates: t.BaseTipo0 AS BaseTipo0, t.PvAlbTipo0 AS PvAlbTipo0, and so on up to
        ' NUnidadesTipo3. The names must stay equal to the aggregates' aliases and to
        ' FicheroCompras' dictCampos.
        Dim columnasTipos As String = String.Join(", ", From tipo In Enumerable.Range(0, 4)
                                                        From campo In {"BaseTipo", "PvAlbTipo", "PVPTipo", "NLineasTipo", "NUnidadesTipo"}
                                                        Select $"t.{campo}{tipo} AS {campo}{tipo}")
        ' The totals subquery is joined INNER on the note. Each note here already has at least one
        ' line through the first INNER JOIN, so this join drops nothing further. PCTotal and
        ' PVPTotal are computed per line as price × Recibidas.
        Dim sql As String = "SELECT al.IdAlbaran AS IdAlbaran, al.Anio AS Anio, al.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, " &
            "p.Tipo AS TipoProveedor, al.Empresa AS Empresa, al.NReferenciaAlb AS NReferenciaAlb, t.NumeroLineas AS NumeroLineas, t.NumeroUnidades AS NumeroUnidades, " &
            "al.TotalPVP AS TotalPVP, al.TotalPVAlb AS TotalPVAlb, al.TotalPC AS TotalPC, al.TotalMgPC AS TotalMgPC, al.TotalBeneficio AS TotalBeneficio, al.IdUsuario AS IdUsuario, " &
            "u.CodUsuario AS CodUsuario, u.Nombre AS NombreUsuario, al.TipoAlb AS TipoAlb, al.OrigenAlb AS OrigenAlb, al.FechaAlb AS FechaAlb, al.FechaRecepcion AS FechaRecepcion, " &
            "al.FechaTransmision AS FechaTransmision, al.FechaAlta AS FechaAlta, al.NFactura AS NFactura, " & columnasTipos & ", " &
            "l.NLinea AS NLinea, a.CNArticulo AS CNArticulo, a.Denominacion AS DenominacionArticulo, l.Pedidas AS Pedidas, l.Bonificadas AS Bonificadas, l.Recibidas AS Recibidas, " &
            "l.PVP AS PVP, l.PVAlb AS PVAlb, l.PC AS PC, l.PC * l.Recibidas AS PCTotal, l.MgPC AS MgPC, l.PVP * l.Recibidas AS PVPTotal, l.Impuesto AS Impuesto, " &
            "l.RecEquiv AS RecEquiv, a.CodigoBarras AS CodigoBarrasArticulo, l.StockFinal AS StockFinal " &
            "FROM ((((Albaranes AS al INNER JOIN AlbaranesLineas AS l ON l.IdAlbaran = al.IdAlbaran) INNER JOIN (" & totales.ToString & ") AS t ON t.IdAlbaran = al.IdAlbaran) " &
            "LEFT JOIN Proveedores AS p ON p.IdProveedor = al.IdProveedor) LEFT JOIN Usuarios AS u ON u.IdUsuario = al.IdUsuario) LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo"
        ' The rows are grouped by delivery note and ordered by note and line.
        Return Agrupar(Of ComprasJoinLineasSQL, FicheroComprasDetalleCabecera, FicheroComprasDetalleLineas)(LeerExportacion(Of ComprasJoinLineasSQL)(sql, "IdAlbaran, NLinea", lfiltrosMktplace, filtrosCustom), Function(f) f.IdAlbaran)
    End Function

    Public Function ObtenerLineasStock(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroStockLineas) Implements IRepositorio.ObtenerLineasStock
        Try
            ' impuestos supplies the SQL for the Impuesto and RecEquiv columns from
            ' a.TipoImpuesto. If the tax table can't be read, it is Nothing and building the SQL
            ' throws, which the Try below logs before returning Nothing.
            Dim impuestos = ObtenerDatosImpuestos()
            Dim sql As String = "SELECT a.IdArticulo AS IdArticulo, a.CNArticulo AS CNArticulo, a.Denominacion AS Denominacion, a.Empresa AS Empresa, a.Stock AS Stock, a.Minimo AS Minimo, " &
                "a.Lote AS Lote, a.Ten AS Ten, a.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, a.UltCotejo AS UltCotejo, a.Caducidad AS Caducidad, " &
                "a.Ubicacion AS Ubicacion, a.IdFamilia AS IdFamilia, f.CodFamilia AS CodFamilia, f.Nombre AS NombreFamilia, a.IdCategoria AS IdCategoria, ca.CodCategoria AS CodCategoria, " &
                "ca.Nombre AS NombreCategoria, a.IdSubCategoria AS IdSubCategoria, sc.CodCategoria AS CodSubCategoria, sc.Nombre AS NombreSubCategoria, a.Inclusion AS InclusionSS, " &
                "a.Exclusion AS ExclusionSS, a.Tipo AS Tipo, a.Tags AS Tags, a.Observaciones AS Observaciones, a.PVP AS PVP, a.PVPNotific AS PVPNotific, a.PVP2 AS PVP2, a.PValb AS PValb, " &
                "a.PC AS PC, a.PCM AS PCM, a.MgAlb AS MgAlb, a.MgPC AS MgPC, " & impuestos.GetIvaSQL("Impuesto", "a.TipoImpuesto") & ", " & impuestos.GetRecSQL("RecEquiv", "a.TipoImpuesto") & ", " &
                "a.DtoMax AS DtoMax, a.PVPUdMedida AS PVPUdMedida, a.Trabajado AS Trabajado, a.EFP AS EFP, a.Formula AS Formula, a.Vacuna AS Vacuna, a.Fecha_Alta AS Fecha_Alta, " &
                "a.Fecha_Baja AS Fecha_Baja, a.UltEntrada AS UltEntrada, a.UltSalida AS UltSalida, a.CodLaboratorio AS CodLaboratorio, lb.Nombre AS NombreLaboratorio, a.CodGrTer AS CodGrTer, " &
                "a.NombreGrTer AS NombreGrTer, a.UnidadesEnvase AS UnidadesEnvase, a.CodigoBarras AS CodigoBarrasArticulo, a.GrHomogeneo AS GrHomogeneo, a.GrPrecioMen AS GrPrecioMen, a.ArtWeb AS ArtWeb " &
                "FROM ((((Articulos AS a LEFT JOIN Proveedores AS p ON p.IdProveedor = a.IdProveedor) LEFT JOIN Familias AS f ON f.IdFamilia = a.IdFamilia) " &
                "LEFT JOIN Categorias AS ca ON ca.IdCategoria = a.IdCategoria) LEFT JOIN Categorias AS sc ON sc.IdCategoria = a.IdSubCategoria) LEFT JOIN Laboratorios AS lb ON lb.CodLaboratorio = a.CodLaboratorio"
            ' No grouping is done: one row per article, ordered by IdArticulo.
            Dim lineas = LeerExportacion(Of FicheroStockLineas)(sql, "IdArticulo", lfiltrosMktplace, filtrosCustom)
            ' The health-system codes are written as their names.
            Dim punto As New AplicaPunto
            ' When LeerExportacion failed, lineas is Nothing and this loop throws. The Catch then
            ' logs the exception and returns Nothing, as the other exports do on failure.
            For Each linea In lineas
                ' The code read from the column is replaced in place by the name AplicaPunto gives
                ' it. A NULL column stays Nothing.
                If linea.InclusionSS IsNot Nothing Then linea.InclusionSS = punto.GetNombre(CInt(linea.InclusionSS), AplicaPunto.eTipoCaracteristica.IncluidoSS)
                If linea.ExclusionSS IsNot Nothing Then linea.ExclusionSS = punto.GetNombre(CInt(linea.ExclusionSS), AplicaPunto.eTipoCaracteristica.ExcluidoSS)
            Next
            Return lineas
        Catch ex As Exception
            Utils.Log(ex.ToString, Me)
            Return Nothing
        End Try
    End Function

    Public Function ObtenerLineasBolsas(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroBolsasDetalleCabecera) Implements IRepositorio.ObtenerLineasBolsas
        ' The totals subquery counts the lines and sums the units and the amounts per bag. MgPc is
        ' the line margin as a percentage of PVP; for PVP 10 and PC 7 it gives 30. The IIF returns
        ' 0 when PVP is 0, to avoid dividing by zero.
        Dim sql As String = "SELECT b.IdBolsa AS IdBolsa, b.NumeroBolsa AS NumeroBolsa, b.NombreBolsa AS NombreBolsa, b.IdUsuario AS IdUsuario, u.CodUsuario AS CodUsuario, " &
            "u.Nombre AS NombreUsuario, t.Lineas AS Lineas, t.Unidades AS Unidades, t.PVPBolsa AS PVPBolsa, t.PVAlbBolsa AS PVAlbBolsa, t.PCBolsa AS PCBolsa, " &
            "b.UltModifBolsa AS UltModifBolsa, b.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, l.NumeroLinea AS NumeroLinea, " &
            "a.CNArticulo AS CNArticulo, a.Denominacion AS Denominacion, l.Cantidad AS Cantidad, l.Bonificadas AS Bonificadas, l.PVP AS PVP, l.PVAlb AS PVAlb, l.PC AS PC, " &
            "l.PC * l.Cantidad AS PCTotal, IIF(l.PVP = 0, 0, (l.PVP - l.PC) * 100 / l.PVP) AS MgPc " &
            "FROM ((((Bolsas AS b INNER JOIN BolsasLineas AS l ON l.IdBolsa = b.IdBolsa) " &
            "INNER JOIN (SELECT IdBolsa, COUNT(*) AS Lineas, SUM(Cantidad) AS Unidades, SUM(PVP * Cantidad) AS PVPBolsa, SUM(PVAlb * Cantidad) AS PVAlbBolsa, " &
            "SUM(PC * Cantidad) AS PCBolsa FROM BolsasLineas GROUP BY IdBolsa) AS t ON t.IdBolsa = b.IdBolsa) " &
            "LEFT JOIN Usuarios AS u ON u.IdUsuario = b.IdUsuario) LEFT JOIN Proveedores AS p ON p.IdProveedor = b.IdProveedor) LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo"
        Return Agrupar(Of BolsasJoinLineasSQL, FicheroBolsasDetalleCabecera, FicheroBolsasDetalleLineas)(LeerExportacion(Of BolsasJoinLineasSQL)(sql, "IdBolsa, NumeroLinea", lfiltrosMktplace, filtrosCustom), Function(f) f.IdBolsa)
    End Function

    Public Function ObtenerLineasPedidos(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroPedidosDetalleCabecera) Implements IRepositorio.ObtenerLineasPedidos
        ' The order time comes from the same Fecha column through FormatoHora. PCTotal here
        ' multiplies by Pedidas, the ordered units, not by units received.
        Dim sql As String = "SELECT pe.IdPedido AS IdPedido, pe.NumeroPedido AS NumeroPedido, pe.Fecha AS FechaPedido, " & FormatoHora("pe.Fecha") & " AS HoraPedido, " &
            "pe.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, pe.IdUsuario AS IdUsuario, u.CodUsuario AS CodUsuario, u.Nombre AS NombreUsuario, " &
            "t.Lineas AS Lineas, t.Unidades AS Unidades, pe.PvpPedido AS PvpPedido, pe.PVAlbPedido AS PVAlbPedido, pe.PCPedido AS PCPedido, pe.LP AS LP, l.NumeroLinea AS NumeroLinea, " &
            "a.CNArticulo AS CNArticulo, a.Denominacion AS Denominacion, l.Pedidas AS Pedidas, l.Bonificadas AS Bonificadas, l.PVP AS PVP, l.PVAlb AS PVAlb, l.PC AS PC, " &
            "l.PC * l.Pedidas AS PCTotal, l.Impuesto AS Impuesto " &
            "FROM ((((Pedidos AS pe INNER JOIN PedidosLineas AS l ON l.IdPedido = pe.IdPedido) " &
            "INNER JOIN (SELECT IdPedido, COUNT(*) AS Lineas, SUM(Pedidas) AS Unidades FROM PedidosLineas GROUP BY IdPedido) AS t ON t.IdPedido = pe.IdPedido) " &
            "LEFT JOIN Proveedores AS p ON p.IdProveedor = pe.IdProveedor) LEFT JOIN Usuarios AS u ON u.IdUsuario = pe.IdUsuario) LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo"
        Return Agrupar(Of PedidosJoinLineasSQL, FicheroPedidosDetalleCabecera, FicheroPedidosDetalleLineas)(LeerExportacion(Of PedidosJoinLineasSQL)(sql, "IdPedido, NumeroLinea", lfiltrosMktplace, filtrosCustom), Function(f) f.IdPedido)
    End Function

    Public Function ObtenerLineasCarteras(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroCarterasDetalleCabecera) Implements IRepositorio.ObtenerLineasCarteras
        ' PVP is the article's current price, not one stored on the line. When the article is
        ' missing, both PVP and PVPTotal are NULL, and the properties keep their defaults.
        Dim sql As String = "SELECT c.IdCartera AS IdCartera, c.NumeroCartera AS NumeroCartera, c.NombreCartera AS NombreCartera, c.Caracteristicas AS Caracteristicas, " &
            "c.ListasInteractivas AS ListasInteractivas, c.Proveedores AS Proveedores, c.Laboratorios AS Laboratorios, c.Familias AS Familias, c.Categorias AS Categorias, " &
            "l.NumeroLinea AS NumeroLinea, l.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, l.Cantidad AS Cantidad, l.Retenido AS Retenido, " &
            "a.CNArticulo AS CNArticulo, a.Denominacion AS Denominacion, a.PVP AS PVP, a.PVP * l.Cantidad AS PVPTotal " &
            "FROM ((Carteras AS c INNER JOIN CarterasLineas AS l ON l.IdCartera = c.IdCartera) LEFT JOIN Proveedores AS p ON p.IdProveedor = l.IdProveedor) " &
            "LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo"
        Return Agrupar(Of CarterasJoinLineasSQL, FicheroCarterasDetalleCabecera, FicheroCarterasDetalleLineas)(LeerExportacion(Of CarterasJoinLineasSQL)(sql, "IdCartera, NumeroLinea", lfiltrosMktplace, filtrosCustom), Function(f) f.IdCartera)
    End Function

    Public Function ObtenerLineasEncargos(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroEncargosLineas) Implements IRepositorio.ObtenerLineasEncargos
        ' The orders are exported flat, one row each, with no header-and-lines grouping.
        Dim sql As String = "SELECT e.IdEncargo AS IdEncargo, e.NumeroEncargo AS NumeroEncargo, e.Fecha AS Fecha, a.CNArticulo AS CNArticulo, a.Denominacion AS Denominacion, " &
            "e.Unidades AS Unidades, e.IdVendedor AS IdVendedor, u.CodUsuario AS CodVendedor, u.Nombre AS NombreVendedor, e.IdCliente AS IdCliente, e.Motivo AS Motivo, " &
            "e.IdProveedor AS IdProveedor, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, e.Estado AS Estado, e.FEntrega AS FEntrega, e.DiasCaducidad AS DiasCaducidad, " &
            "e.AlertaDev AS AlertaDev, e.FPedido AS FPedido, e.FRecepcion AS FRecepcion, e.FVenta AS FVenta, e.FCaducidad AS FCaducidad, e.FDevolucion AS FDevolucion, " &
            "e.Observaciones AS Observaciones " &
            "FROM ((Encargos AS e LEFT JOIN Articulos AS a ON a.IdArticulo = e.IdArticulo) LEFT JOIN Usuarios AS u ON u.IdUsuario = e.IdVendedor) " &
            "LEFT JOIN Proveedores AS p ON p.IdProveedor = e.IdProveedor"
        Return LeerExportacion(Of FicheroEncargosLineas)(sql, "IdEncargo", lfiltrosMktplace, filtrosCustom)
    End Function

    Public Function ObtenerLineasClientes(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroClientesLineas) Implements IRepositorio.ObtenerLineasClientes
        ' IdPerfil is aliased idPerfil. Consultar maps properties ignoring case, so this still
        ' fills an IdPerfil property, but filters name the column by its alias.
        Dim sql As String = "SELECT c.IdCliente AS IdCliente, c.CodCliente AS CodCliente, c.Nombre AS Nombre, c.Genero AS Genero, c.FNacimiento AS FNacimiento, c.CP AS CP, " &
            "c.FAlta AS FAlta, c.FBaja AS FBaja, c.Telefono AS Telefono, c.Movil AS Movil, c.Email AS Email, c.Direccion AS Direccion, c.Localidad AS Localidad, " &
            "c.Provincia AS Provincia, c.IdPerfil AS idPerfil, pf.Nombre AS Perfil, c.Marketing AS Marketing, c.CIP AS CIP, c.DNI AS DNI, c.PermiteDescuentos AS PermiteDescuentos, " &
            "c.DtoPorDefecto AS DtoPorDefecto, c.UltVenta AS UltVenta, c.Creditos AS Creditos, c.Depositos AS Depositos, c.LOPD AS LOPD, c.Clave AS Clave, " &
            "c.PuntosFidelidad AS PuntosFidelidad, c.EstadoCivil AS EstadoCivil " &
            "FROM Clientes AS c LEFT JOIN Perfiles AS pf ON pf.IdPerfil = c.IdPerfil"
        Return LeerExportacion(Of FicheroClientesLineas)(sql, "IdCliente", lfiltrosMktplace, filtrosCustom)
    End Function

    Public Function ObtenerLineasTransmisiones(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroTransmisionesDetalleCabecera) Implements IRepositorio.ObtenerLineasTransmisiones
        ' No line number is selected, so the lines are ordered by CNArticulo within each
        ' transmission. Faltas is computed as Pedidas − Servidas; for example, 10 ordered and 7
        ' served give 3.
        Dim sql As String = "SELECT tr.IdTransmision AS IdTransmision, tr.FechaTrans AS FechaTrans, p.CodProveedor AS CodProveedor, p.Nombre AS NombreProveedor, " &
            "tr.TipoTransmision AS TipoTransmision, t.Lineas AS Lineas, t.TotalUdsPed AS TotalUdsPed, t.TotalUdsServ AS TotalUdsServ, a.CNArticulo AS CNArticulo, " &
            "a.Denominacion AS Denominacion, l.Pedidas AS Pedidas, l.Servidas AS Servidas, l.Pedidas - l.Servidas AS Faltas, l.Incidencia AS Incidencia " &
            "FROM (((Transmisiones AS tr INNER JOIN TransmisionesLineas AS l ON l.IdTransmision = tr.IdTransmision) " &
            "INNER JOIN (SELECT IdTransmision, COUNT(*) AS Lineas, SUM(Pedidas) AS TotalUdsPed, SUM(Servidas) AS TotalUdsServ FROM TransmisionesLineas GROUP BY IdTransmision) AS t " &
            "ON t.IdTransmision = tr.IdTransmision) LEFT JOIN Proveedores AS p ON p.IdProveedor = tr.IdProveedor) LEFT JOIN Articulos AS a ON a.IdArticulo = l.IdArticulo"
        Return Agrupar(Of TransmisionesJoinLineasSQL, FicheroTransmisionesDetalleCabecera, FicheroTransmisionesDetalleLineas)(LeerExportacion(Of TransmisionesJoinLineasSQL)(sql, "IdTransmision, CNArticulo", lfiltrosMktplace, filtrosCustom), Function(f) f.IdTransmision)
    End Function

    Public Function ObtenerLineasPromociones(param As ParamEntrada, df As DatosFarmacia, lfiltrosMktplace As List(Of FiltroGenerico), filtrosCustom As List(Of FiltroGenerico)) As List(Of FicheroPromocionesLineas) Implements IRepositorio.ObtenerLineasPromociones
        ' The column names already match the properties, so no aliases are needed. The promotions
        ' are ordered by start and then by name.
        Dim sql As String = "SELECT NombrePromo, InicioPromo, FinPromo, HoraInicioPromo, HoraFinPromo, DiasPromo, TipoPromo, ValorPromo, TipoProductosPromo, " &
            "ProductosPromo, LaboratorioPromo, FinExistencias FROM Promociones"
        Return LeerExportacion(Of FicheroPromocionesLineas)(sql, "InicioPromo, NombrePromo", lfiltrosMktplace, filtrosCustom)
    End Function
#End Region

End Class
