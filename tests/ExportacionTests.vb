Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each of the ten export types must appear in this list: the equivalence map has to hold exactly
''' as many codes as all ten dictCampos together.
''' </summary>
Public Class ExportacionTests
    <Fact>
    Public Sub CadaCodigoDeLosDiezFicherosLlevaASuTipo()
        Dim ficheros As New List(Of IFicheroExportacion) From {New FicheroVentas, New FicheroCompras, New FicheroStock, New FicheroPedidos, New FicheroBolsas,
                                                             New FicheroCarteras, New FicheroEncargos, New FicheroClientes, New FicheroTransmisiones, New FicheroPromociones}
        Dim equivalencias = New UDataExtractor().equivCamposFicheros
        Assert.Equal(ficheros.Sum(Function(f) f.dictCampos.Count), equivalencias.Count)
        For Each fichero In ficheros
            For Each codigo In fichero.dictCampos.Keys
                ' Together with the count check, this lookup ties every code of every file to that
                ' file's own tipoFichero.
                Assert.Equal(fichero.tipoFichero, equivalencias(codigo))
            Next
        Next
    End Sub

    <Fact>
    Public Sub ElResolverDejaSoloLosCamposElegidosYLasLineas()
        Dim ventas As New FicheroVentas With {
            .cabecera = New FicheroVentasCabecera With {.Tipo = "VENTAS", .NIF = "B1"},
            .Items = New List(Of FicheroVentasDetalleCabecera) From {New FicheroVentasDetalleCabecera With {
                .IdVenta = 7, .Anio = 2026, .lineasItem = New List(Of FicheroVentasDetalleLineas) From {New FicheroVentasDetalleLineas With {.IdVenta = 7, .NLinea = 1}}}}
        }
        ' Only Anio and NLinea are chosen, yet the test expects cabecera, Items and lineasItem to
        ' stay. The header also keeps Tipo, so the choice narrows only the leaf fields of items
        ' and lines, not the structure or the header.
        Dim json = JObject.Parse(JsonConvert.SerializeObject(ventas, New JsonSerializerSettings With {.ContractResolver = New DynamicContractResolver(New List(Of String) From {"Anio", "NLinea"})}))
        Assert.Equal({"cabecera", "Items"}, json.Properties().Select(Function(p) p.Name))
        Assert.Equal("VENTAS", json("cabecera")("Tipo").ToString)
        Dim venta = CType(json("Items")(0), JObject)
        Assert.Equal({"Anio", "lineasItem"}, venta.Properties().Select(Function(p) p.Name))
        Assert.Equal({"NLinea"}, CType(venta("lineasItem")(0), JObject).Properties().Select(Function(p) p.Name))
    End Sub
End Class
