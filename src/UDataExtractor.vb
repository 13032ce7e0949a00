' Runs one export request from start to end. It parses the JSON input, checks a per-product call
' interval kept in an XML config file, and validates the licence against a remote service. It then
' works out which field ids and export types the call may see, writes each type's rows as
' password-protected zipped JSON, and returns a JSON status. ExtractData runs the steps in a fixed
' order: each step either fills instance fields (repo, dMarketplace, confLatencia, confCad,
' docConf) that later steps read, or sets salida, which stops the chain. The ten generators share
' one pattern: header, marketplace and caller filters, repository query, JSON limited to visible
' fields, zip.
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Xml
Imports Ionic.Zip
Imports Newtonsoft.Json.Serialization
Imports System.Reflection

''' <summary>
''' All per-request state lives in instance fields, which are reset at the start of each
''' ExtractData, so one instance serves one request at a time. The two lock fields are Shared and so
''' apply across every instance in the process.
''' </summary>
Public Class UDataExtractor
#Region "Variables de clase"
    ''' <summary>
    ''' Set on each call from the config node UW: the exact text 1 gives Access and anything else
    ''' gives SQLServer. It selects both the repository and the external-process checker.
    ''' </summary>
    Private TipoConexion As EnumDataExtractor.eTipoConexion
    ''' <summary>
    ''' Nothing until the config has been read; Utils.Log receives it as IDatosConexion when it
    ''' implements that interface.
    ''' </summary>
    Private repo As IRepositorio
    Private param As ParamEntrada
    ''' <summary>
    ''' Last call time per product and call id. It is deserialized from the config node lat, updated
    ''' by TestLatencia and written back only when the call is allowed.
    ''' </summary>
    Private confLatencia As List(Of LatConfig)
    ''' <summary>
    ''' Read from the decrypted ab node; the entry that matches this product and call supplies vCar
    ''' to TestLatencia. ParseParametroApi may change that entry and re-encrypt the list into the
    ''' same node.
    ''' </summary>
    Private confCad As List(Of CadConfig)
    ''' <summary>
    ''' Filled by TestLicencia only on a positive licence reply. Its pack name, renewal date, field
    ''' list, filter list and zip password feed every later step.
    ''' </summary>
    Private dMarketplace As DatosMarketplace
    ''' <summary>
    ''' Holds the first answer decided by a failing step, and each checkpoint in ExtractData stops
    ''' once it is set. It is replaced by 01 when at least one zip was produced.
    ''' </summary>
    Private salida As RespuestaSalida
    ''' <summary>
    ''' Full paths of the zip files built during this call; the temporary JSON files are deleted as
    ''' soon as each zip is saved, so they never appear here.
    ''' </summary>
    Private lFilePathJson As List(Of String)
    ''' <summary>
    ''' Name, zip path and type of each produced file, returned in the 01 answer; an entry is added
    ''' at the same point as its path in lFilePathJson.
    ''' </summary>
    Private lFileOut As List(Of FicheroSalida)
    ''' <summary>
    ''' Filters for the file being generated right now; each generator overwrites both lists before
    ''' it queries.
    ''' </summary>
    Private filtrosMktplace As List(Of FiltroGenerico)
    Private filtrosCustom As List(Of FiltroGenerico)
    ''' <summary>
    ''' Loaded under lockConfFile and kept so that ParseParametroApi can later write the ab node
    ''' back to the same file.
    ''' </summary>
    Private docConf As XmlDocument
    ''' <summary>
    ''' The ab node, or Nothing when the file has none; ParseParametroApi creates it when it is
    ''' needed.
    ''' </summary>
    Private nodCar As XmlNode
    Private filePath = "C:\QuaretroWin\Programa\ZenbeVia_config.xml"
    ''' <summary>
    ''' Placeholders: {0} is the encrypted id from the repository, {1} the MD5 hash of the formatted
    ''' CIF, {2} the padded product id.
    ''' </summary>
    Private urlTemplate As String = "https://licencias.example/indexm.php?format=xml&method=loginApi_extractor_v1&id={0}&cif={1}&a={2}"
    ''' <summary>
    ''' Cache behind equivCamposFicheros, filled on first read.
    ''' </summary>
    Private _equivCamposFicheros As Dictionary(Of Integer, EnumDataExtractor.TipoFichero)
    ''' <summary>
    ''' Shared, so every instance locks the same object; the string values only serve as lock
    ''' identities.
    ''' </summary>
    Private Shared ReadOnly lockConfFile As String = "LOCK_CONFFILE"
    Private Shared ReadOnly lockParseParamApi As String = "LOCK_PARSEPARAMAPI"
#End Region

#Region "atributos"
#End Region

#Region "public functions"
    Public ReadOnly Property equivCamposFicheros As Dictionary(Of Integer, EnumDataExtractor.TipoFichero)
        Get
            ' Built once per instance, on first use, from one new instance of each of the ten
            ' export types. It maps each field id to the file type that owns it, and
            ' ParseFicherosGenerar uses the map to decide which files a call produces.
            If _equivCamposFicheros Is Nothing Then
                _equivCamposFicheros = Utils.GenerarEquivCamposFicheros(New List(Of IFicheroExportacion) From {
                                                                             New FicheroVentas,
                                                                             New FicheroCompras,
                                                                             New FicheroStock,
                                                                             New FicheroPedidos,
                                                                             New FicheroBolsas,
                                                                             New FicheroCarteras,
                                                                             New FicheroEncargos,
                                                                             New FicheroClientes,
                                                                             New FicheroTransmisiones,
                                                                             New FicheroPromociones
                                                                             })
            End If
            Return _equivCamposFicheros
        End Get
    End Property
    ''' <summary>
    ''' Función principal del programa donde se controla que el programa realice los pasos en el orden correcto y se generen registros de log en el caso de que se produzcan errores
    ''' </summary>
    ''' <param name="parametros">Parámetros de entrada del programa</param>
    ''' <returns>Respuesta de salida del programa</returns>
    Public Function ExtractData(parametros As String) As String
        Dim respuesta As String
        ' Clears whatever a previous call left on this instance. The flow tests salida for Nothing
        ' and lFilePathJson for emptiness, so stale values would change the answer.
        ResetFields()
        Try
            ' IdLlamada and IdProducto come back zero-padded, so every later comparison with
            ' config and licence data uses the padded forms.
            param = ParseParametrosEntrada(parametros)
            If param Is Nothing Then
                Exit Try
            End If
            ' When the interval has passed, this step also stores this call's time in the config
            ' file. A call that fails later in the chain still counts for the next interval check.
            ReadConfFile_TestLatencia()
            If salida IsNot Nothing Then
                Exit Try
            End If
            ' Needs repo from the config step, which ends the call with 02 when the config could not
            ' be read.
            Dim datosFarmacia = repo.ObtenerDatosFarmacia()
            If datosFarmacia Is Nothing Then
                salida = New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
                Exit Try
            End If
            ' Returns Nothing on success, after filling dMarketplace; any other result (02, 03,
            ' 04, 05 or 07) is the final answer.
            salida = TestLicencia(datosFarmacia.IdQuaretroEncriptado, datosFarmacia.NIF, param.IdProducto)
            If salida IsNot Nothing Then
                Exit Try
            End If
            ' Written only after the licence has passed; the result line near the end is logged
            ' for every call.
            Utils.LogHistoryCall(String.Format("{0} {1} {2}", param.IdProducto, param.IdLlamada, param.Filtros), True)
            ' Field ids this call may expose, read from the marketplace ConfigApi. The result is
            ' Nothing when parsing fails, including when IdLlamada is not listed.
            Dim listaIdsCamposVisibles = ParseIdLlamada()
            If listaIdsCamposVisibles Is Nothing OrElse Not listaIdsCamposVisibles.Any() Then
                salida = New RespuestaSalida With {.CodResp = "06", .DescripResp = "Datos de acceso incorrectos: IdLlamada incorrecto"}
                Exit Try
            End If

            ' When another process is running, this sets salida to 10 with the checker's message,
            ' and no files are built.
            If ProcesoExternoEnEjecucion() Then
                Exit Try
            End If

            ' Distinct file types that own at least one visible field id; for example, visible ids
            ' that all belong to VENTAS produce only the sales file.
            Dim lFichGen = ParseFicherosGenerar(listaIdsCamposVisibles)
            If lFichGen Is Nothing OrElse Not lFichGen.Any() Then
                salida = New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
                Exit Try
            End If
            ' A generator that produces a zip appends to lFilePathJson and lFileOut. One that
            ' finds no visible field for its type, or fails, adds nothing, and the loop moves on.
            For Each fich In lFichGen
                Select Case fich
                    Case EnumDataExtractor.TipoFichero.VENTAS
                        GenerarFicheroVentas(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.ALBARANES
                        GenerarFicheroCompras(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.ARTICULOS
                        GenerarFicheroStock(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.BOLSAS
                        GenerarFicheroBolsas(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.PEDIDOS
                        GenerarFicheroPedidos(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.CARTERAS
                        GenerarFicheroCarteras(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.ENCARGOS
                        GenerarFicheroEncargos(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.CLIENTES
                        GenerarFicheroClientes(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.TRANSMISIONES
                        GenerarFicheroTransmisiones(param, datosFarmacia, listaIdsCamposVisibles)
                    Case EnumDataExtractor.TipoFichero.PROMOCIONES
                        GenerarFicheroPromociones(param, datosFarmacia, listaIdsCamposVisibles)
                End Select
                ' A generator sets salida only when it rejects the filters. The zips already built
                ' in this call are deleted, their paths dropped so that the answer stays 08, and no
                ' further files are made.
                If salida IsNot Nothing Then
                    Utils.DeleteFiles(lFilePathJson)
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' An unexpected failure is logged together with the raw input, and the answer is then
            ' built from whatever zips and salida the call had reached.
            Utils.Log(ex.ToString & " " & parametros, TryCast(repo, IDatosConexion))
        End Try
        ' At least one zip wins over any earlier salida and returns the zip password as Clave.
        ' dMarketplace is always set here, because building a zip needed it.
        If lFilePathJson IsNot Nothing AndAlso lFilePathJson.Any Then
            salida = New RespuestaSalida With {.CodResp = "01", .DescripResp = "Solicitud completada", .Clave = dMarketplace.ClaveApi, .Ficheros = lFileOut}
        ElseIf salida Is Nothing Then
            salida = New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
        End If
        ' Stays empty if logging or serialization fails, so the caller then receives an empty
        ' string instead of JSON.
        respuesta = String.Empty
        Try
            Utils.LogHistoryCall(String.Format("{0} {1}", salida.CodResp, salida.DescripResp), False)
            respuesta = JsonConvert.SerializeObject(salida, New JsonSerializerSettings() With {.MissingMemberHandling = MissingMemberHandling.Ignore, .Formatting = Newtonsoft.Json.Formatting.Indented})
        Catch ex As Exception
            Utils.Log(ex.ToString & " " & parametros & " " & respuesta, TryCast(repo, IDatosConexion))
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Ejecuta en un proceso separado al principal la función de extracción de información
    ''' </summary>
    ''' <param name="parametros">Parámetros de entrada del programa</param>
    ''' <returns>Tarea de extracción de información</returns>
    Public Function ExtractDataTask(parametros As String) As Task(Of Object)
        Try
            ' The task's result is the JSON string from ExtractData, boxed as Object; Nothing is
            ' returned only when starting the task throws.
            Return Task.Factory.StartNew(Of Object)(Function() ExtractData(parametros))
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Return Nothing
    End Function
#End Region

#Region "private functions"
    ''' <summary>
    ''' Runs at the start of every ExtractData. The output lists are recreated empty rather than
    ''' cleared. TipoConexion is not touched because the config step sets it again before anything
    ''' reads it, and a failure in that step ends the call first.
    ''' </summary>
    Private Sub ResetFields()
        repo = Nothing
        param = Nothing
        confLatencia = Nothing
        confCad = Nothing
        dMarketplace = Nothing
        salida = Nothing
        lFilePathJson = New List(Of String)
        lFileOut = New List(Of FicheroSalida)
        filtrosMktplace = Nothing
        filtrosCustom = Nothing
        docConf = Nothing
        nodCar = Nothing
    End Sub

#Region "Generacion de ficheros"
    ''' <summary>
    ''' Builds the VENTAS file: a header from marketplace data, the current time and the NIF and
    ''' postal code of datosFarmacia, then filters from the marketplace parameter and from the
    ''' caller, rows from the repository, and finally a zip whose JSON shows only visible fields. A
    ''' rejected caller filter sets salida to 08 and ends the method before the query; any other
    ''' failure is logged and leaves no file.
    ''' </summary>
    Private Sub GenerarFicheroVentas(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        ' For example, IdLlamada 02, type VENTAS and IdProducto 0012 give 02VENTAS0012.json, and
        ' the zip becomes 02VENTAS0012.zip.
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.VENTAS), entrada.IdProducto)
        Try

            Dim ficV As New FicheroVentas
            ' Without marketplace data the pack name and renewal date stay empty; Tipo holds the
            ' enum member's name.
            ficV.cabecera = New FicheroVentasCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.VENTAS)
            }
            If df IsNot Nothing Then
                ficV.cabecera.NIF = df.NIF
                ficV.cabecera.CP = df.CodigoPostal
            End If
            ' Runs once for every generated file, each time re-reading ParametroApi and saving the
            ' ab node again.
            filtrosMktplace = ParseParametroApi(ficV)
            ' Cleared first so that, when Filtros is empty, the previous file's caller filters are
            ' never reused.
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficV, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    ' Only filters that survived ParseFiltrosCustom are tested here. Filters on
                    ' unknown or hidden fields were already dropped there and are ignored instead
                    ' of rejected.
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ' filtrosMktplace may be empty, and filtrosCustom is Nothing when the caller sent no
            ' filters.
            ficV.Items = repo.ObtenerLineasVentas(entrada, df, filtrosMktplace, filtrosCustom)
            ' dictCampos maps a field id to a tuple whose first item is the property name. When no
            ' visible id belongs to this type, no file is written, though the query above has
            ' already run.
            If ficV.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                ' These names go to DynamicContractResolver, so the JSON carries only the visible
                ' properties.
                Dim lListaCabecera = (From x In ficV.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficV, lListaCabecera)
                    ' An empty name means CreateFicheroJsonZip failed and has already logged it,
                    ' so nothing is reported for this file.
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.VENTAS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the ALBARANES type, with rows from
    ''' ObtenerLineasCompras and the stricter filter test described below.
    ''' </summary>
    Private Sub GenerarFicheroCompras(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ALBARANES), entrada.IdProducto)
        Try
            Dim ficC As New FicheroCompras
            ficC.cabecera = New FicheroComprasCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ALBARANES)
            }
            If df IsNot Nothing Then
                ficC.cabecera.NIF = df.NIF
                ficC.cabecera.CP = df.CodigoPostal
            End If
            ' The marketplace filters are rebuilt for this file's dictCampos, so a field name
            ' resolves against this type's fields, not the previous file's.
            filtrosMktplace = ParseParametroApi(ficC)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficC, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    ' Stricter than the other types: any filter marked invalid rejects the
                    ' purchases file, even one with a non-empty cadenaFiltro. cadenaFiltro is read
                    ' first, since its getter is what clears cadValida.
                    If filtrosCustom.Any(Function(x) x.cadenaFiltro IsNot Nothing AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ' The result is reported with type ALBARANES, the same name used for its JSON file.
            ficC.Items = repo.ObtenerLineasCompras(entrada, df, filtrosMktplace, filtrosCustom)
            If ficC.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficC.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficC, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.ALBARANES})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the ARTICULOS type, with rows from
    ''' ObtenerLineasStock.
    ''' </summary>
    Private Sub GenerarFicheroStock(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ARTICULOS), entrada.IdProducto)
        Try
            Dim ficS As New FicheroStock
            ficS.cabecera = New FicheroStockCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ARTICULOS)
            }
            If df IsNot Nothing Then
                ficS.cabecera.NIF = df.NIF
                ficS.cabecera.CP = df.CodigoPostal
            End If
            ' filtrosMktplace is replaced here, never merged with the filters of the previous
            ' file.
            filtrosMktplace = ParseParametroApi(ficS)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficS, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ' Runs only after both filter lists are settled and no earlier generator has set
            ' salida.
            ficS.Items = repo.ObtenerLineasStock(entrada, df, filtrosMktplace, filtrosCustom)
            If ficS.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficS.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficS, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.ARTICULOS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the BOLSAS type, with rows from ObtenerLineasBolsas.
    ''' </summary>
    Private Sub GenerarFicheroBolsas(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.BOLSAS), entrada.IdProducto)
        Try
            Dim ficB As New FicheroBolsas
            ficB.cabecera = New FicheroBolsasCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.BOLSAS)
            }
            If df IsNot Nothing Then
                ficB.cabecera.NIF = df.NIF
                ficB.cabecera.CP = df.CodigoPostal
            End If

            filtrosMktplace = ParseParametroApi(ficB)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficB, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            ' Returning here leaves salida set, which makes ExtractData delete the zips built so
            ' far and stop the loop.
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficB.Items = repo.ObtenerLineasBolsas(entrada, df, filtrosMktplace, filtrosCustom)
            If ficB.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficB.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficB, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.BOLSAS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the PEDIDOS type, with rows from
    ''' ObtenerLineasPedidos.
    ''' </summary>
    Private Sub GenerarFicheroPedidos(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.PEDIDOS), entrada.IdProducto)
        Try

            Dim ficP As New FicheroPedidos
            ficP.cabecera = New FicheroPedidosCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.PEDIDOS)
            }
            If df IsNot Nothing Then
                ficP.cabecera.NIF = df.NIF
                ficP.cabecera.CP = df.CodigoPostal
            End If

            filtrosMktplace = ParseParametroApi(ficP)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficP, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If

            ficP.Items = repo.ObtenerLineasPedidos(entrada, df, filtrosMktplace, filtrosCustom)
            ' Checks visibility against this type's own dictCampos, so ids that belong to other
            ' types do not count.
            If ficP.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficP.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficP, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.PEDIDOS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the CARTERAS type, with rows from
    ''' ObtenerLineasCarteras.
    ''' </summary>
    Private Sub GenerarFicheroCarteras(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.CARTERAS), entrada.IdProducto)
        Try
            Dim ficC As New FicheroCarteras
            ficC.cabecera = New FicheroCarterasCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.CARTERAS)
            }
            If df IsNot Nothing Then
                ficC.cabecera.NIF = df.NIF
                ficC.cabecera.CP = df.CodigoPostal
            End If
            filtrosMktplace = ParseParametroApi(ficC)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficC, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficC.Items = repo.ObtenerLineasCarteras(entrada, df, filtrosMktplace, filtrosCustom)
            If ficC.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficC.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficC, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.CARTERAS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the ENCARGOS type, with rows from
    ''' ObtenerLineasEncargos.
    ''' </summary>
    Private Sub GenerarFicheroEncargos(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ENCARGOS), entrada.IdProducto)
        Try
            Dim ficE As New FicheroEncargos
            ficE.cabecera = New FicheroEncargosCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.ENCARGOS)
            }
            If df IsNot Nothing Then
                ficE.cabecera.NIF = df.NIF
                ficE.cabecera.CP = df.CodigoPostal
            End If
            filtrosMktplace = ParseParametroApi(ficE)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficE, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficE.Items = repo.ObtenerLineasEncargos(entrada, df, filtrosMktplace, filtrosCustom)
            If ficE.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficE.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficE, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.ENCARGOS})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the CLIENTES type, with rows from
    ''' ObtenerLineasClientes.
    ''' </summary>
    Private Sub GenerarFicheroClientes(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.CLIENTES), entrada.IdProducto)
        Try
            Dim ficC As New FicheroClientes
            ficC.cabecera = New FicheroClientesCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.CLIENTES)
            }
            If df IsNot Nothing Then
                ficC.cabecera.NIF = df.NIF
                ficC.cabecera.CP = df.CodigoPostal
            End If
            filtrosMktplace = ParseParametroApi(ficC)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficC, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficC.Items = repo.ObtenerLineasClientes(entrada, df, filtrosMktplace, filtrosCustom)
            If ficC.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficC.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficC, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.CLIENTES})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the TRANSMISIONES type, with rows from
    ''' ObtenerLineasTransmisiones.
    ''' </summary>
    Private Sub GenerarFicheroTransmisiones(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.TRANSMISIONES), entrada.IdProducto)
        Try
            Dim ficT As New FicheroTransmisiones
            ficT.cabecera = New FicheroTransmisionesCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.TRANSMISIONES)
            }
            If df IsNot Nothing Then
                ficT.cabecera.NIF = df.NIF
                ficT.cabecera.CP = df.CodigoPostal
            End If
            filtrosMktplace = ParseParametroApi(ficT)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficT, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficT.Items = repo.ObtenerLineasTransmisiones(entrada, df, filtrosMktplace, filtrosCustom)
            If ficT.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficT.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficT, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.TRANSMISIONES})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
    ''' <summary>
    ''' Same steps as GenerarFicheroVentas for the PROMOCIONES type, with rows from
    ''' ObtenerLineasPromociones.
    ''' </summary>
    Private Sub GenerarFicheroPromociones(entrada As ParamEntrada, df As DatosFarmacia, listaIdsCamposVisibles As List(Of Integer))
        Dim filename As String = String.Empty
        Dim nombreJson As String = CreateNombreFicheroJson(entrada.IdLlamada, System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.PROMOCIONES), entrada.IdProducto)
        Try
            Dim ficP As New FicheroPromociones
            ficP.cabecera = New FicheroPromocionesCabecera With {
                .Nombre_pack = If(dMarketplace IsNot Nothing, dMarketplace.NombrePack, String.Empty),
                .Fecha_renov = If(dMarketplace IsNot Nothing, dMarketplace.ProximaRenovacion, String.Empty),
                .Fecha = DateTime.Now.ToString(FormatosFecha.FECHAHORACOMPLETA),
                .Tipo = System.Enum.GetName(GetType(EnumDataExtractor.TipoFichero), EnumDataExtractor.TipoFichero.PROMOCIONES)
            }
            If df IsNot Nothing Then
                ficP.cabecera.NIF = df.NIF
                ficP.cabecera.CP = df.CodigoPostal
            End If
            filtrosMktplace = ParseParametroApi(ficP)
            filtrosCustom = Nothing
            If Not String.IsNullOrEmpty(param.Filtros) Then
                filtrosCustom = ParseFiltrosCustom(ficP, listaIdsCamposVisibles)
                If filtrosCustom IsNot Nothing Then
                    If filtrosCustom.Any(Function(x) String.IsNullOrEmpty(x.cadenaFiltro) AndAlso Not x.cadValida) Then
                        salida = New RespuestaSalida With {.CodResp = "08", .DescripResp = "Fichero no generado, filtros incorrectos"}
                    End If
                End If
            End If
            If salida IsNot Nothing Then
                Exit Sub
            End If
            ficP.Items = repo.ObtenerLineasPromociones(entrada, df, filtrosMktplace, filtrosCustom)
            If ficP.dictCampos.Any(Function(x) listaIdsCamposVisibles.Contains(x.Key)) Then
                Dim lListaCabecera = (From x In ficP.dictCampos Where listaIdsCamposVisibles.Contains(x.Key) Select x.Value.Item1).ToList
                If lListaCabecera IsNot Nothing AndAlso lListaCabecera.Any Then
                    filename = CreateFicheroJsonZip(nombreJson, ficP, lListaCabecera)
                    If Not String.IsNullOrEmpty(filename) Then
                        lFilePathJson.Add(filename)
                        lFileOut.Add(New FicheroSalida With {.Nombre = nombreJson, .RutaZip = filename, .Tipo = EnumDataExtractor.TipoFichero.PROMOCIONES})
                    End If
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
        End Try
    End Sub
#End Region

#Region "helpers"
    ''' <summary>
    ''' Plain concatenation without separators; for example, 02, PEDIDOS and 0012 give
    ''' 02PEDIDOS0012.json. The same name becomes the entry name inside the zip.
    ''' </summary>
    Private Function CreateNombreFicheroJson(Idllamada As String, TipoFichero As String, IdProducto As String)
        Return Idllamada & TipoFichero & IdProducto & ".json"
    End Function
    ''' <summary>
    ''' Writes info as indented JSON into a fixed data folder, zips it under the same base name with
    ''' the marketplace key as password, then deletes the JSON in every case. Returns the zip path,
    ''' or, after logging, an empty string when any step fails.
    ''' </summary>
    Private Function CreateFicheroJsonZip(nombreFicheroJson As String, info As Object, visibleProps As List(Of String)) As String
        Dim ficheroZip As String = String.Empty
        ' Path.GetFileName keeps only the name, so the JSON always lands directly in the folder.
        Dim filePathJson As String = "C:\QuaretroWin\Datos\Ficheros" & "\" & Path.GetFileName(nombreFicheroJson)
        Try
            If Not IO.Directory.Exists("C:\QuaretroWin\Datos\Ficheros") Then
                IO.Directory.CreateDirectory("C:\QuaretroWin\Datos\Ficheros")
            End If
            ' FileMode.Create overwrites any JSON of the same name left by an earlier call.
            Using fs As IO.FileStream = IO.File.Open(filePathJson, IO.FileMode.Create)
                Using sw As StreamWriter = New StreamWriter(fs)
                    Using jw As JsonTextWriter = New JsonTextWriter(sw)
                        Dim serializer As New JsonSerializer
                        serializer.MissingMemberHandling = MissingMemberHandling.Ignore
                        serializer.Formatting = Newtonsoft.Json.Formatting.Indented
                        ' Limits the output to the visible property names;
                        ' ReferenceLoopHandling.Ignore skips back references instead of throwing.
                        serializer.ContractResolver = New DynamicContractResolver(visibleProps)
                        serializer.ReferenceLoopHandling = ReferenceLoopHandling.Ignore
                        serializer.Serialize(jw, info)
                    End Using
                End Using
            End Using
            ficheroZip = "C:\QuaretroWin\Datos\Ficheros" & "\" & Path.GetFileNameWithoutExtension(nombreFicheroJson) & ".zip"
            Using zp = New ZipFile
                ' Set before AddFile so the entry added next is protected with the clave_api value
                ' from the licence reply; the 01 answer returns the same value as Clave.
                zp.Password = dMarketplace.ClaveApi
                ' An empty directory path puts the entry at the root of the zip under its file
                ' name.
                zp.AddFile("C:\QuaretroWin\Datos\Ficheros\" & nombreFicheroJson, "")
                zp.Save(ficheroZip)
            End Using
        Catch ex As Exception
            Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
            ficheroZip = String.Empty
        Finally
            Try
                ' Runs on success and on failure, so no plain JSON stays in the folder; a failed
                ' delete is only logged.
                File.Delete(filePathJson)
            Catch ex As Exception
                Utils.Log(ex.ToString, TryCast(repo, IDatosConexion))
            End Try
        End Try
        Return ficheroZip
    End Function
    ''' <summary>
    ''' Everything here runs under lockConfFile, so instances in the same process read and save the
    ''' file one at a time. Any failure is logged and ends the call with 02.
    ''' </summary>
    Private Sub ReadConfFile_TestLatencia()
        Try
            SyncLock lockConfFile
                docConf = New XmlDocument()
                ' A missing or malformed file throws here, and the outer handler answers 02.
                docConf.LoadXml(File.ReadAllText(filePath))
                ' A missing UW node throws as well and ends the call with 02.
                TipoConexion = If(docConf.DocumentElement.SelectSingleNode("UW").InnerText <> "1", EnumDataExtractor.eTipoConexion.SQLServer, EnumDataExtractor.eTipoConexion.Access)
                repo = ConexionBBDDFactory.ObtieneRepositorio(TipoConexion)
                nodCar = docConf.DocumentElement.SelectSingleNode("ab")
                ' When the ab node has content, the interval may come from confCad; otherwise
                ' TestLatencia uses its five-minute default.
                If nodCar IsNot Nothing AndAlso Not String.IsNullOrEmpty(nodCar.InnerText) Then
                    Dim valCfj As String = Utils.DecryptData(nodCar.InnerText)
                    Dim vCar As Integer? = Nothing
                    Try
                        ' A decrypted value that is not valid JSON for the list is logged, the
                        ' node is emptied and saved, and the check goes on with the default
                        ' interval.
                        Me.confCad = JsonConvert.DeserializeObject(Of List(Of CadConfig))(valCfj, New JsonSerializerSettings() With {.MissingMemberHandling = MissingMemberHandling.Ignore})
                    Catch ex As Exception
                        Utils.Log(ex.ToString, TryCast(Me.repo, IDatosConexion))
                        Try
                            docConf.DocumentElement.SelectSingleNode("ab").InnerText = String.Empty
                            docConf.Save(filePath)
                        Catch ex1 As Exception
                            Utils.Log(ex1.ToString, TryCast(Me.repo, IDatosConexion))
                        End Try
                    End Try

                    ' Only an entry that matches both the padded product id and the call id
                    ' supplies vCar, which TestLatencia reads as seconds. For example, an entry
                    ' holding 30 allows a call every 30 seconds instead of every five minutes.
                    If Me.confCad IsNot Nothing AndAlso Me.confCad.Any(Function(x) x.IdProducto = Me.param.IdProducto AndAlso x.IdLlamada = Me.param.IdLlamada) Then
                        vCar = Me.confCad.Where(Function(x) x.IdProducto = Me.param.IdProducto AndAlso x.IdLlamada = Me.param.IdLlamada).FirstOrDefault.N
                    End If
                    ' A missing lat node throws here and ends the call with 02.
                    Me.salida = TestLatencia(docConf.DocumentElement.SelectSingleNode("lat").InnerText, vCar)
                    If Me.salida Is Nothing Then
                        ' Saved only when the call is allowed, so a rejected call leaves the
                        ' stored time unchanged and does not move its own window forward.
                        Dim confLat As String = JsonConvert.SerializeObject(Me.confLatencia,
                                             New JsonSerializerSettings() With {
                                                 .MissingMemberHandling = MissingMemberHandling.Ignore,
                                                 .Formatting = Newtonsoft.Json.Formatting.Indented
                                             })
                        docConf.DocumentElement.SelectSingleNode("lat").InnerText = confLat
                        docConf.Save(filePath)
                    End If
                Else
                    ' Without ab content, no vCar is passed, and the five-minute default applies.
                    salida = TestLatencia(docConf.DocumentElement.SelectSingleNode("lat").InnerText)
                    If Me.salida Is Nothing Then
                        Dim confLat As String = JsonConvert.SerializeObject(Me.confLatencia,
                                             New JsonSerializerSettings() With {
                                                 .MissingMemberHandling = MissingMemberHandling.Ignore,
                                                 .Formatting = Newtonsoft.Json.Formatting.Indented
                                             })
                        docConf.DocumentElement.SelectSingleNode("lat").InnerText = confLat
                        docConf.Save(filePath)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' Any failure inside the lock, including a failed save, gives 02 and stops ExtractData
            ' before the licence check.
            Utils.Log(ex.ToString)
            salida = New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
        End Try
    End Sub
    ''' <summary>
    ''' Compares now with the last stored call for this product and call id: with vCar the required
    ''' gap is vCar seconds, without it five minutes. It returns 09 when the call is too early and
    ''' Nothing when it is allowed, after stamping the entry with now. It returns 02 when the stored
    ''' JSON cannot be read. A pair seen for the first time is added with now and allowed.
    ''' </summary>
    Private Function TestLatencia(valConfLat As String, Optional vCar As Integer? = Nothing) As RespuestaSalida
        Dim salidaAux As RespuestaSalida = Nothing
        Try
            confLatencia = JsonConvert.DeserializeObject(Of List(Of LatConfig))(valConfLat, New JsonSerializerSettings() With {.MissingMemberHandling = MissingMemberHandling.Ignore})
            If confLatencia IsNot Nothing AndAlso confLatencia.Any(Function(x) x.IdProducto.Equals(param.IdProducto) AndAlso x.IdLlamada.Equals(param.IdLlamada)) Then
                Dim objLat = confLatencia.Where(Function(x) x.IdProducto.Equals(param.IdProducto) AndAlso x.IdLlamada.Equals(param.IdLlamada)).FirstOrDefault
                If vCar Is Nothing Then
                    ' For example, with LastCall at 10:00 a call at 10:03 is before 10:05 and gets
                    ' 09; a call at 10:05 or later passes.
                    If DateTime.Now.CompareTo(objLat.LastCall.AddMinutes(5)) < 0 Then
                        salidaAux = New RespuestaSalida With {.CodResp = "09", .DescripResp = "No se ha superado el tiempo que debe transcurrir entre una llamada y la siguiente"}
                    Else
                        confLatencia.Where(Function(x) x.IdProducto.Equals(param.IdProducto) AndAlso x.IdLlamada.Equals(param.IdLlamada)).FirstOrDefault().LastCall = DateTime.Now
                    End If
                Else
                    ' For example, with vCar 30 and LastCall 10:00:00, a call at 10:00:20 gets 09
                    ' and one at 10:00:30 passes.
                    If DateTime.Now.CompareTo(objLat.LastCall.AddSeconds(vCar.Value)) < 0 Then
                        salidaAux = New RespuestaSalida With {.CodResp = "09", .DescripResp = "No se ha superado el tiempo que debe transcurrir entre una llamada y la siguiente"}
                    Else
                        confLatencia.Where(Function(x) x.IdProducto.Equals(param.IdProducto) AndAlso x.IdLlamada.Equals(param.IdLlamada)).FirstOrDefault().LastCall = DateTime.Now
                    End If
                End If
            Else
                If confLatencia Is Nothing Then
                    confLatencia = New List(Of LatConfig)
                End If
                ' Entries are never removed, so the stored list grows by one for each new product
                ' and call pair.
                confLatencia.Add(New LatConfig() With {.IdProducto = param.IdProducto, .IdLlamada = param.IdLlamada, .LastCall = DateTime.Now})
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
            salidaAux = New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
        End Try
        Return salidaAux
    End Function
    ''' <summary>
    ''' Asks the licence service about this id, hashed CIF and product. It returns Nothing only on a
    ''' positive reply, after filling dMarketplace, and otherwise returns the answer for the caller.
    ''' </summary>
    Private Function TestLicencia(IdQuaretroEncriptado As String, cif As String, IdProducto As String) As RespuestaSalida
        ' Default answer for every reply the code does not map: an empty res, an unknown code, or
        ' a known code outside the three cases below.
        Dim rSalida As New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
        Dim response As HttpWebResponse = Nothing
        Try
            ' FormatearCIF runs first, so the hash is taken over the form without dashes.
            Dim hashCif As String = Utils.EncryptMD5(FormatearCIF(cif))
            Dim idUnyops As String = IdQuaretroEncriptado
            Dim request As HttpWebRequest = WebRequest.Create(String.Format(urlTemplate, idUnyops, hashCif, IdProducto))
            ' GetResponse raises WebException for error status codes and for network failures;
            ' these are logged, response stays Nothing, and the answer below is 04.
            response = request.GetResponse()
        Catch ex As WebException
            Utils.Log(ex.ToString, Nothing)
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
            Return New RespuestaSalida With {.CodResp = "02", .DescripResp = "Fichero no generado"}
        End Try
        Try
            If response IsNot Nothing Then
                If response.StatusCode = HttpStatusCode.OK Then
                    Using sr As New StreamReader(response.GetResponseStream())
                        Dim docx As XDocument = XDocument.Parse(sr.ReadToEnd())
                        ' A missing login_user or res leaves ster empty and the answer 02; a
                        ' non-numeric res or code throws, is logged and also gives 02.
                        Dim elem As XElement = docx.Root.Element("login_user")
                        Dim ster As String = elem?.Element("res")?.Value
                        If Not String.IsNullOrEmpty(ster) Then
                            ' res 0 means refusal, with the reason in code; any other number is
                            ' taken as success.
                            If Integer.Parse(ster) = 0 Then
                                Dim scodeval As Integer = Integer.Parse(elem?.Element("code")?.Value)
                                If Not [Enum].IsDefined(GetType(EnumDataExtractor.LicenceResultCode), scodeval) Then
                                    Return rSalida
                                Else
                                    Select Case CType(scodeval, EnumDataExtractor.LicenceResultCode)
                                        Case EnumDataExtractor.LicenceResultCode.AuthenticationError
                                            Return New RespuestaSalida With {.CodResp = "05", .DescripResp = "Datos de acceso incorrectos"}
                                        Case EnumDataExtractor.LicenceResultCode.UserDisabled
                                            Return New RespuestaSalida With {.CodResp = "07", .DescripResp = "Datos de acceso incorrectos: Usuario no activo"}
                                        Case EnumDataExtractor.LicenceResultCode.NotLicensed
                                            Return New RespuestaSalida With {.CodResp = "03", .DescripResp = "Licencia caducada o no válida"}
                                    End Select
                                End If
                            Else
                                Dim cnt As XElement = elem?.Element("contrato")

                                ' Each value is Nothing when its element is absent. parametro_api
                                ' is read from the accented element name when that element exists,
                                ' otherwise from the plain one.
                                dMarketplace = New DatosMarketplace With {
                                    .idContrato = elem?.Element("id_contrato")?.Value,
                                    .idPack = elem?.Element("id_pack")?.Value,
                                    .NombrePack = elem?.Element("nombre_pack")?.Value,
                                    .FechaActivacion = elem?.Element("fecha_activacion")?.Value,
                                    .ProximaRenovacion = elem?.Element("prox_renov")?.Value,
                                    .ConfigApi = elem?.Element("config_api")?.Value,
                                    .ClaveApi = elem?.Element("clave_api")?.Value,
                                    .ParametroApi = If(elem?.Element("parámetro_api") Is Nothing, elem?.Element("parametro_api")?.Value, elem?.Element("parámetro_api")?.Value)
                                }

                                Return Nothing
                            End If
                        End If
                    End Using
                Else
                    ' A response other than OK that did not throw is also answered as no
                    ' connection.
                    Return New RespuestaSalida With {.CodResp = "04", .DescripResp = "No hay conexión"}
                End If
            Else
                Return New RespuestaSalida With {.CodResp = "04", .DescripResp = "No hay conexión"}
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Return rSalida
    End Function
    Private Function ParseParametrosEntrada(entrada As String) As ParamEntrada
        Dim pEntrada As ParamEntrada = Nothing
        Try
            ' Empty input, or input without both ids, returns Nothing, which ends the call with 02.
            If Not String.IsNullOrEmpty(entrada) Then
                pEntrada = JsonConvert.DeserializeObject(Of ParamEntrada)(entrada, New JsonSerializerSettings() With {.MissingMemberHandling = MissingMemberHandling.Ignore})
                ' For example, IdLlamada 2 becomes 02 and IdProducto 12 becomes 0012; longer
                ' values are kept unchanged.
                pEntrada.IdLlamada = pEntrada.IdLlamada.PadLeft(2, "0"c)
                pEntrada.IdProducto = pEntrada.IdProducto.PadLeft(4, "0"c)
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
            pEntrada = Nothing
        End Try
        Return pEntrada
    End Function
    ''' <summary>
    ''' Reads the visible field ids for this call from ConfigApi, a list of call ids each followed
    ''' by dash-separated field ids. For example, 01*3-5-7,02*4-8 split on * and comma gives 01,
    ''' 3-5-7, 02, 4-8; skipping to 02 and taking two leaves 4-8, so the result is 4 and 8.
    ''' </summary>
    Private Function ParseIdLlamada() As List(Of Integer)
        Dim retLista As List(Of Integer) = Nothing
        Try
            If Not String.IsNullOrEmpty(dMarketplace?.ConfigApi) Then
                Dim valStr = dMarketplace.ConfigApi.Split(New String() {"*", ","}, StringSplitOptions.RemoveEmptyEntries).ToList()
                ' If IdLlamada is not listed, nothing is left after the skip, Last throws, and the
                ' method logs and returns Nothing, which ExtractData answers with 06. If IdLlamada
                ' is the last item, Last returns that item itself, so its own value is parsed as
                ' the id list. A non-numeric id fails at CInt in the same logged way.
                Dim subLlamada = valStr.SkipWhile(Function(x) x <> param.IdLlamada).Take(2).Last().Split(New String() {"-"}, StringSplitOptions.RemoveEmptyEntries)
                retLista = subLlamada.Select(Function(x) CInt(x)).ToList()
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Return retLista
    End Function
    ''' <summary>
    ''' Splits Filtros on &amp; and keeps a filter only when its campo is numeric, or names a field
    ''' of this file type whose id is visible. For example, with only ids 4 and 8 visible, a filter
    ''' on the field with id 9 is dropped without notice. The result is never Nothing, but it may be
    ''' empty.
    ''' </summary>
    Private Function ParseFiltrosCustom(fich As IFicheroExportacion, listaIdsCamposVisibles As List(Of Integer)) As List(Of FiltroGenerico)
        Dim FiltrosTotal As New List(Of FiltroGenerico)
        Try
            ' A split or construction failure is logged, and the filters built before it still go
            ' through the checks below.
            Dim lcadAux = param.Filtros.Split(New String() {"&"}, StringSplitOptions.RemoveEmptyEntries).ToList()
            If lcadAux IsNot Nothing AndAlso lcadAux.Any Then
                For Each cad In lcadAux
                    Dim objFilter As New FiltroGenerico(Trim(cad), fich.dictCampos)
                    FiltrosTotal.Add(objFilter)
                Next
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Dim filtrosValidos As New List(Of FiltroGenerico)
        Try
            If FiltrosTotal IsNot Nothing AndAlso FiltrosTotal.Any Then
                For Each filter As FiltroGenerico In FiltrosTotal
                    ' Numeric campo values skip the visibility test and are kept as they are.
                    If Not IsNumeric(filter.campo) Then
                        If fich.dictCampos.Any(Function(x) x.Value.Item1.Equals(filter.campo)) Then
                            ' Looks up the id of the first field whose name equals campo and
                            ' requires that id in the visible list.
                            If listaIdsCamposVisibles.Contains((From x In fich.dictCampos Where x.Value.Item1.Equals(filter.campo)).FirstOrDefault().Key) Then
                                filtrosValidos.Add(filter)
                            End If
                        End If
                    Else
                        filtrosValidos.Add(filter)
                    End If
                Next
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
        Return filtrosValidos
    End Function
    ''' <summary>
    ''' Turns the marketplace ParametroApi into filters for this call, and may update this call's
    ''' entry in confCad. Splitting on * and - gives a flat token list, which Aggregate walks in
    ''' pairs: because the lambda returns aggr, each step sees the previous token as seed and the
    ''' current one as aggr. A token after one equal to IdLlamada becomes a filter; a numeric token
    ''' after CA is stored in this product's and call's confCad entry and re-encrypted for the ab
    ''' node.
    ''' </summary>
    Private Function ParseParametroApi(fich As IFicheroExportacion) As List(Of FiltroGenerico)
        Dim FiltrosTotal As New List(Of FiltroGenerico)
        Try
            SyncLock lockParseParamApi
                Dim snCadena As String
                If Not String.IsNullOrEmpty(dMarketplace?.ParametroApi) Then
                    Dim arrayCampos = dMarketplace.ParametroApi.Split(New String() {"*", "-"}, StringSplitOptions.RemoveEmptyEntries).ToList()
                    ' Starts from the current ab text, so the node is written back unchanged when
                    ' no CA pair appears.
                    snCadena = If(nodCar IsNot Nothing, nodCar.InnerText, String.Empty)
                    If arrayCampos IsNot Nothing AndAlso arrayCampos.Any Then
                        Dim lCamposPApi As New List(Of String)
                        ' For example, with tokens 02, X, CA, 60 and IdLlamada 02, the pair 02,X
                        ' adds X, the pair X,CA does nothing, and the pair CA,60 stores 60. A list
                        ' with a single token never runs the lambda.
                        arrayCampos.Aggregate(Function(seed, aggr)
                                                  If seed = param.IdLlamada Then
                                                      lCamposPApi.Add(aggr)
                                                  ElseIf seed = "CA" AndAlso Not String.IsNullOrEmpty(aggr) AndAlso IsNumeric(aggr) Then
                                                      If Me.confCad Is Nothing Then
                                                          Me.confCad = New List(Of CadConfig)
                                                      End If
                                                      If Not Me.confCad.Any(Function(x) x.IdProducto = Me.param.IdProducto AndAlso x.IdLlamada = Me.param.IdLlamada) Then
                                                          Me.confCad.Add(New CadConfig() With {.IdProducto = Me.param.IdProducto, .IdLlamada = Me.param.IdLlamada, .N = CInt(aggr)})
                                                      Else
                                                          Me.confCad.Where(Function(x) x.IdProducto = Me.param.IdProducto AndAlso x.IdLlamada = Me.param.IdLlamada).FirstOrDefault.N = CInt(aggr)
                                                      End If
                                                      ' The config was already read for this call, so the
                                                      ' new value is first used by the next call's
                                                      ' interval check.
                                                      Dim vCadD As String = JsonConvert.SerializeObject(Me.confCad, New JsonSerializerSettings() With {
                                                            .MissingMemberHandling = MissingMemberHandling.Ignore,
                                                            .Formatting = Newtonsoft.Json.Formatting.Indented})
                                                      snCadena = Utils.EncryptData(vCadD)
                                                  End If
                                                  Return aggr
                                              End Function)
                        If lCamposPApi.Any() Then
                            For Each s In lCamposPApi
                                FiltrosTotal.Add(New FiltroGenerico(Trim(s), fich.dictCampos))
                            Next
                        End If
                        ' Creates an empty ab node the first time one is needed; the save that
                        ' follows fills it.
                        If nodCar Is Nothing Then
                            Dim nodo_cmd As XmlNode = docConf.CreateNode(XmlNodeType.Element, "ab", String.Empty)
                            nodCar = docConf.DocumentElement.AppendChild(nodo_cmd)
                            docConf.Save(filePath)
                        End If
                        ' Runs for every generated file of the call and saves the config file each
                        ' time.
                        docConf.DocumentElement.SelectSingleNode("ab").InnerText = snCadena
                        docConf.Save(filePath)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' Failures are only logged, and the filters collected so far are still returned.
            Utils.Log(ex.ToString)
        End Try
        Return FiltrosTotal
    End Function
    ''' <summary>
    ''' Returns Nothing only when the lookup throws; an empty list means no visible id belongs to
    ''' any file type. ExtractData answers 02 in both cases.
    ''' </summary>
    Private Function ParseFicherosGenerar(listaIdsCamposVisibles As List(Of Integer)) As List(Of EnumDataExtractor.TipoFichero)
        Dim listaFiles As List(Of EnumDataExtractor.TipoFichero) = Nothing
        Try
            listaFiles = equivCamposFicheros.Where(Function(x) listaIdsCamposVisibles.Contains(x.Key)).Select(Function(y) y.Value).Distinct().ToList()
        Catch ex As Exception
            Utils.Log(ex.ToString(), Nothing)
        End Try
        Return listaFiles
    End Function
    ''' <summary>
    ''' Removes dashes, takes the digits, and replaces the digit run in the text with Format applied
    ''' to it, using a zero-padded copy of itself as the pattern. The pad width is the absolute
    ''' value of 9 minus the original length minus the digit count. For example, B-86 has length 4
    ''' and digits 86, so the width is |9-4-2| = 3 and the pattern is 086.
    ''' </summary>
    Private Function FormatearCIF(CIF As String) As String
        '   Sale ———0086
        '   Entra ——-86
        Dim NumCif As String
        NumCif = Replace(CIF, "-", "")            ' Extrae los guiones
        Dim numAux As String = ExtraerNumStr(NumCif)
        ' Replace changes every occurrence of the digit string, not only the first.
        NumCif = Replace(NumCif, numAux, Format(numAux, numAux.PadLeft(Math.Abs(9 - Len(CIF) - Len(numAux)), "0"c)))
        Return NumCif
    End Function
    ''' <summary>
    ''' Keeps, in their order, the characters that are digits, plus commas or dots when asked. For
    ''' example, B-12.3 gives 123, or 12.3 with ConPuntos. The input is trimmed first, and empty
    ''' input gives an empty string.
    ''' </summary>
    Private Function ExtraerNumStr(Cadenatexto As String, Optional ConPuntos As Boolean = False, Optional ConComas As Boolean = False) As String
        Dim ABC As String
        ABC = "0123456789"
        If ConComas Then
            ABC = ABC & ","
        End If
        If ConPuntos Then
            ABC = ABC & "."
        End If
        Cadenatexto = Trim(Cadenatexto)
        If Len(Cadenatexto) = 0 Then
            Return ""
        End If
        Dim Llevar As String = ""
        For iL = 1 To Len(Cadenatexto)
            ' InStr is 1-based and returns 0 when the character is not in the allowed set.
            If InStr(ABC, Mid(Cadenatexto, iL, 1)) <> 0 Then
                Llevar = Llevar & Mid(Cadenatexto, iL, 1)
            End If
        Next
        Return Llevar
    End Function
    ''' <summary>
    ''' Asks the checker for this connection type whether an external process is running; a
    ''' non-empty message means yes and becomes the 10 answer. When the factory returns Nothing or
    ''' the check throws, the function returns its default False and generation goes ahead.
    ''' </summary>
    Private Function ProcesoExternoEnEjecucion() As Boolean
        Try
            Dim fact As New ProcesoExternoFactory()
            Dim objExt As IProcesoExterno = fact.CreateClass(Me.TipoConexion)
            If objExt IsNot Nothing Then
                Dim msg As String = objExt.Comprobar()
                ProcesoExternoEnEjecucion = Not msg = String.Empty
                If ProcesoExternoEnEjecucion Then
                    salida = New RespuestaSalida With {.CodResp = "10", .DescripResp = msg}
                End If
            End If
        Catch ex As Exception
            Utils.Log(ex.ToString, Nothing)
        End Try
    End Function
#End Region
#End Region

End Class
