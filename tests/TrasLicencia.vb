Imports System.Reflection

''' <summary>
''' Starts an UDataExtractor where ExtractData stands once the licence has been accepted: the
''' request, the repository for the connection type, the config file as read, and the marketplace
''' data as the licence reply fills it. Ejecutar then calls the private steps that ExtractData calls
''' after the check, in its order.
''' </summary>
Public Class TrasLicencia
    ''' <summary>
    ''' Every value is set and read through the extractor's private fields and methods by
    ''' reflection. A renamed member therefore fails only when it is reached at run time.
    ''' </summary>
    Private ReadOnly extractor As New UDataExtractor

    ''' <summary>
    ''' ResetFields runs before the fields are set, so it cannot clear them. nodCar is the ab node,
    ''' or Nothing when the config has none.
    ''' </summary>
    Public Sub New(param As ParamEntrada, tipo As EnumDataExtractor.eTipoConexion, marketplace As DatosMarketplace)
        Llamar("ResetFields")
        Dim docConf = Entorno.LeerConfig()
        Poner("param", param)
        Poner("TipoConexion", tipo)
        Poner("repo", ConexionBBDDFactory.ObtieneRepositorio(tipo))
        Poner("docConf", docConf)
        Poner("nodCar", docConf.DocumentElement.SelectSingleNode("ab"))
        Poner("dMarketplace", marketplace)
    End Sub

    Public Sub Ejecutar()
        Dim param = CType(Leer("param"), ParamEntrada)
        ' The company data is read once and passed to every generator.
        Dim datosFarmacia = CType(Leer("repo"), IRepositorio).ObtenerDatosFarmacia()
        ' ParseIdLlamada returns the field codes visible to this call. An empty or missing list
        ' gives 06 before anything is generated.
        Dim visibles = CType(Llamar("ParseIdLlamada"), List(Of Integer))
        If visibles Is Nothing OrElse Not visibles.Any() Then
            Poner("salida", New RespuestaSalida With {.CodResp = "06"})
            Return
        End If
        ' When another process is running, the steps stop here. Any reply that check sets is left
        ' in salida.
        If CBool(Llamar("ProcesoExternoEnEjecucion")) Then Return
        ' Each file type is generated by a private GenerarFichero method whose name comes from
        ' Generador.
        For Each tipo As EnumDataExtractor.TipoFichero In CType(Llamar("ParseFicherosGenerar", visibles), List(Of EnumDataExtractor.TipoFichero))
            Llamar("GenerarFichero" & Generador(tipo), param, datosFarmacia, visibles)
            ' A generator signals failure by setting salida. Every zip made so far is then deleted
            ' and no later type is generated.
            If salida IsNot Nothing Then
                Utils.DeleteFiles(lFilePathJson)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' ALBARANES and ARTICULOS map to Compras and Stock. Other types use their enum name in proper
    ''' case, so VENTAS calls GenerarFicheroVentas.
    ''' </summary>
    Private Shared Function Generador(tipo As EnumDataExtractor.TipoFichero) As String
        Select Case tipo
            Case EnumDataExtractor.TipoFichero.ALBARANES
                Return "Compras"
            Case EnumDataExtractor.TipoFichero.ARTICULOS
                Return "Stock"
            Case Else
                Return StrConv(tipo.ToString, VbStrConv.ProperCase)
        End Select
    End Function

    Public ReadOnly Property salida As RespuestaSalida
        Get
            Return CType(Leer("salida"), RespuestaSalida)
        End Get
    End Property

    Public ReadOnly Property lFilePathJson As List(Of String)
        Get
            Return CType(Leer("lFilePathJson"), List(Of String))
        End Get
    End Property

    Public ReadOnly Property lFileOut As List(Of FicheroSalida)
        Get
            Return CType(Leer("lFileOut"), List(Of FicheroSalida))
        End Get
    End Property

    ''' <summary>
    ''' Only non-public instance methods are found, and the arguments are passed as an array. Their
    ''' count and types must match the private signature.
    ''' </summary>
    Private Function Llamar(metodo As String, ParamArray argumentos As Object()) As Object
        Return GetType(UDataExtractor).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(extractor, argumentos)
    End Function

    Private Sub Poner(campo As String, valor As Object)
        GetType(UDataExtractor).GetField(campo, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(extractor, valor)
    End Sub

    Private Function Leer(campo As String) As Object
        Return GetType(UDataExtractor).GetField(campo, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(extractor)
    End Function
End Class
