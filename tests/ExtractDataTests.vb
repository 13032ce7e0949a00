Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' ExtractData up to the licence check, which cannot pass here.
''' </summary>
Public Class ExtractDataTests
    ''' <summary>
    ''' Product 1 and call 1. After the licence step, the code stores them padded as 0001 and 01.
    ''' </summary>
    Private Const PETICION As String = "{""IdProducto"":""1"",""IdLlamada"":""1""}"

    ''' <summary>
    ''' These tests look only at the response code; the rest of RespuestaSalida is ignored.
    ''' </summary>
    Private Shared Function Codigo(respuesta As String) As String
        Return JsonConvert.DeserializeObject(Of RespuestaSalida)(respuesta).CodResp
    End Function

    ''' <summary>
    ''' Each call uses a new UDataExtractor, so whatever carries over between calls lives in the
    ''' config file or in shared state such as ConexionBBDDFactory.TipoConexion.
    ''' </summary>
    Private Shared Function Extraer(Optional peticion As String = PETICION) As String
        Return Codigo(New UDataExtractor().ExtractData(peticion))
    End Function

    <Fact>
    Public Sub PeticionVaciaIlegibleOSinConfiguracion()
        Entorno.NuevaBaseDatos()
        Entorno.EscribirConfig("0")
        ' An empty body and a truncated JSON both give 02, and so does a valid request once the
        ' config file is gone.
        Assert.Equal("02", Extraer(""))
        Assert.Equal("02", Extraer("{IdProducto"))
        File.Delete(Entorno.CONFIG)
        Assert.Equal("02", Extraer())
    End Sub

    <Theory>
    <InlineData("1", EnumDataExtractor.eTipoConexion.Access)>
    <InlineData("0", EnumDataExtractor.eTipoConexion.SQLServer)>
    Public Sub SinServidorDeLicencias04YLaSegundaLlamada09(uw As String, tipo As EnumDataExtractor.eTipoConexion)
        Entorno.NuevaBaseDatos()
        Entorno.EscribirConfig(uw)
        ' No licence server answers, so the call stops at the licence check with 04. By then it
        ' has set the connection type from UW and recorded the call in lat.
        Assert.Equal("04", Extraer())
        Assert.Equal(tipo, ConexionBBDDFactory.TipoConexion)
        ' lat holds a JSON list of LatConfig. The request's 1 and 1 come back as 0001 and 01 in a
        ' single entry.
        Dim llamadas = JsonConvert.DeserializeObject(Of List(Of LatConfig))(Entorno.LeerConfig().DocumentElement("lat").InnerText)
        Assert.Equal({"0001", "01"}, {llamadas.Single().IdProducto, llamadas.Single().IdLlamada})
        ' Repeating the same product and call straight away gives 09, while a different IdLlamada
        ' is not held back and reaches the licence check again.
        Assert.Equal("09", Extraer())
        Assert.Equal("04", Extraer("{""IdProducto"":""1"",""IdLlamada"":""2""}"))
    End Sub

    <Fact>
    Public Sub IntervaloGuardadoEnAb()
        Entorno.NuevaBaseDatos()
        ' A lat entry ten seconds old. The ab value is an encrypted list of CadConfig giving N for
        ' the same product and call.
        Dim hace10s = JsonConvert.SerializeObject({New LatConfig With {.IdProducto = "0001", .IdLlamada = "01", .LastCall = Now.AddSeconds(-10)}})
        Dim intervalo = Function(n As Integer) Utils.EncryptData(JsonConvert.SerializeObject({New CadConfig With {.IdProducto = "0001", .IdLlamada = "01", .N = n}}))
        ' With N 30, a call ten seconds old is still too recent and gets 09; with N 5 it passes to
        ' the licence check and gets 04.
        Entorno.EscribirConfig("0", hace10s, intervalo(30))
        Assert.Equal("09", Extraer())
        Entorno.EscribirConfig("0", hace10s, intervalo(5))
        Assert.Equal("04", Extraer())
        ' Without ab the 5 minutes apply.
        Entorno.EscribirConfig("0", hace10s)
        Assert.Equal("09", Extraer())
    End Sub

    <Fact>
    Public Sub SinEmpresa02()
        ' Without the company row, the request gets 02 before any licence step.
        Entorno.NuevaBaseDatos("DELETE FROM Empresa")
        Entorno.EscribirConfig("0")
        Assert.Equal("02", Extraer())
    End Sub

    <Fact>
    Public Sub LaTareaDaLaMismaRespuesta()
        Entorno.NuevaBaseDatos()
        Entorno.EscribirConfig("0")
        ' The task's Result is the same JSON text. The config is rewritten before the direct call
        ' so the lat entry left by the first call does not turn the second into 09.
        Dim porTarea = CStr(New UDataExtractor().ExtractDataTask(PETICION).Result)
        Entorno.EscribirConfig("0")
        Assert.Equal(New UDataExtractor().ExtractData(PETICION), porTarea)
        Assert.Equal("04", Codigo(porTarea))
    End Sub

    <Theory>
    <InlineData("1", "05")>
    <InlineData("2", "07")>
    <InlineData("3", "03")>
    <InlineData("9", "02")>
    Public Sub RechazoDelServidorDeLicencias(codigoRechazo As String, esperado As String)
        Entorno.NuevaBaseDatos()
        Entorno.EscribirConfig("0")
        ' The listener must exist before the call so the licence request reaches it. Using closes
        ' it before the next InlineData case runs.
        Using servidor As New LicenciaRechazada(codigoRechazo)
            Assert.Equal(esperado, Extraer())
            ' The licence query carries cif= with the company NIF passed through Utils.EncryptMD5.
            ' Refusal code 1 gives 05, 2 gives 07, 3 gives 03 and 9 gives 02.
            Assert.Contains("cif=" & Utils.EncryptMD5("B12345678"), servidor.Consulta)
        End Using
    End Sub

    ''' <summary>
    ''' Answers the licence URL from a server on this machine with a refusal: res 0 and the code.
    ''' </summary>
    Private Class LicenciaRechazada
        Implements IWebRequestCreate, IDisposable

        ''' <summary>
        ''' RegisterPrefix returns False when the prefix already has a creator, so it succeeds once
        ''' per run. Later instances are reached through the shared actual field instead.
        ''' </summary>
        Private Shared registrado As Boolean
        ''' <summary>
        ''' The listener Create forwards to. It is Nothing outside a Using block, and then requests
        ''' keep their own address.
        ''' </summary>
        Private Shared actual As LicenciaRechazada
        Private ReadOnly servidor As New HttpListener
        Private ReadOnly puerto As Integer
        Public Consulta As String

        Public Sub New(codigoRechazo As String)
            ' Binding to port 0 lets the system choose a free port. That port is read, released
            ' and then given to the HttpListener.
            Dim libre As New Sockets.TcpListener(IPAddress.Loopback, 0)
            libre.Start()
            puerto = CType(libre.LocalEndpoint, IPEndPoint).Port
            libre.Stop()
            servidor.Prefixes.Add($"http://localhost:{puerto}/")
            servidor.Start()
            ' BeginGetContext is called once, so only the first request in a test is answered.
            servidor.BeginGetContext(Sub(r)
                                         Dim contexto = servidor.EndGetContext(r)
                                         Consulta = contexto.Request.Url.Query
                                         ' A refusal: res 0 plus the given code inside login_user.
                                         Dim cuerpo = Text.Encoding.UTF8.GetBytes($"<?xml version=""1.0""?><respuesta><login_user><res>0</res><code>{codigoRechazo}</code></login_user></respuesta>")
                                         contexto.Response.OutputStream.Write(cuerpo, 0, cuerpo.Length)
                                         contexto.Response.Close()
                                     End Sub, Nothing)
            actual = Me
            If Not registrado Then registrado = WebRequest.RegisterPrefix("https://licencias.example/", Me)
        End Sub

        ''' <summary>
        ''' Rewrites a request under the registered prefix to the same path and query on this
        ''' machine's port. This is how Consulta sees the query the code built.
        ''' </summary>
        Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            If actual Is Nothing Then Return WebRequest.CreateDefault(uri)
            Return WebRequest.CreateDefault(New Uri($"http://localhost:{actual.puerto}{uri.PathAndQuery}"))
        End Function

        ''' <summary>
        ''' Clearing actual first makes Create stop forwarding before the listener closes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            actual = Nothing
            servidor.Close()
        End Sub
    End Class
End Class
