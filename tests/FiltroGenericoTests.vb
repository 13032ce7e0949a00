''' <summary>
''' The SQL that FiltroGenerico writes for each rule, in the dialect of the last repository asked
''' for (ConexionBBDDFactory.TipoConexion).
''' </summary>
Public Class FiltroGenericoTests
    ''' <summary>
    ''' A rule may name a field by name or by number. The field's type decides how the value is
    ''' parsed and quoted.
    ''' </summary>
    Private Shared ReadOnly campos As New Dictionary(Of Integer, Tuple(Of String, Type)) From {
        {1, Tuple.Create(Of String, Type)("Nombre", GetType(String))},
        {2, Tuple.Create(Of String, Type)("Fecha", GetType(DateTime))},
        {3, Tuple.Create(Of String, Type)("Hora", GetType(TimeSpan))},
        {4, Tuple.Create(Of String, Type)("Unidades", GetType(Integer))},
        {5, Tuple.Create(Of String, Type)("Precio", GetType(Decimal?))}
    }

    ''' <summary>
    ''' The returned repository is discarded. The call only sets the dialect that the FiltroGenerico
    ''' constructor reads, so it must come first.
    ''' </summary>
    Private Shared Function Filtro(spec As String, Optional tipo As EnumDataExtractor.eTipoConexion = EnumDataExtractor.eTipoConexion.SQLServer) As FiltroGenerico
        ConexionBBDDFactory.ObtieneRepositorio(tipo)
        Return New FiltroGenerico(spec, campos)
    End Function

    Private Shared Function Sql(spec As String, tipo As EnumDataExtractor.eTipoConexion) As String
        Return Filtro(spec, tipo).cadenaFiltro
    End Function

    <Fact>
    Public Sub NuloYContieneEnCadaDialecto()
        ' nulo becomes ISNULL(field) in Access and IS NULL in SQL Server, and code 2 resolves to
        ' the field Fecha.
        Assert.Equal("AND ISNULL(Nombre)", Sql("(Nombre,nulo)", EnumDataExtractor.eTipoConexion.Access))
        Assert.Equal("AND Nombre IS NULL", Sql("(Nombre,nulo)", EnumDataExtractor.eTipoConexion.SQLServer))
        Assert.Equal("AND ISNULL(Fecha)", Sql("(2,nulo)", EnumDataExtractor.eTipoConexion.Access))
        ' In Access, contiene brackets the field name. A single quote inside the value is dropped,
        ' so A'na becomes Ana.
        Assert.Equal("AND [Nombre] LIKE '%Ana%'", Sql("(Nombre,contiene,A'na)", EnumDataExtractor.eTipoConexion.Access))
        Assert.Equal("AND Nombre LIKE '%Ana%'", Sql("(1,contiene,Ana)", EnumDataExtractor.eTipoConexion.SQLServer))
    End Sub

    <Fact>
    Public Sub FliminfCuentaAniosAtrasDesdeElUnoDeEnero()
        ' fliminf N goes back N years from 1 January of this year; for 2026 and N 2 that is 1
        ' January 2024. SQL Server gets it as '01/01/24'.
        Dim anio = Now.Year - 2
        Assert.Equal($"AND Format(Fecha,'yyyyMMddhhnnss') >= Format(#01/01/{anio} 00:00:00#,'yyyyMMddhhnnss')", Sql("(2,fliminf,2)", EnumDataExtractor.eTipoConexion.Access))
        Assert.Equal($"AND Fecha >= '01/01/{anio Mod 100:00}'", Sql("(2,fliminf,2)", EnumDataExtractor.eTipoConexion.SQLServer))
    End Sub

    <Fact>
    Public Sub FechaEnCadaFormaAceptada()
        Const ACCESS As EnumDataExtractor.eTipoConexion = EnumDataExtractor.eTipoConexion.Access
        Const SQLSERVER As EnumDataExtractor.eTipoConexion = EnumDataExtractor.eTipoConexion.SQLServer
        ' Input dates are day/month/year: 01/02/26 is 1 February 2026, which the Access literal
        ' writes month first as #02/01/2026#.
        Assert.Equal("AND Format(Fecha,'yyyyMMddhhnnss') >= Format(#02/01/2026#,'yyyyMMddhhnnss')", Sql("(Fecha,>=,01/02/26)", ACCESS))
        Assert.Equal("AND Format(Fecha,'yyyyMMddhhnnss') < Format(#02/01/2026 10:20:30#,'yyyyMMddhhnnss')", Sql("(Fecha,<,01/02/26 10:20:30)", ACCESS))
        ' A month/year value stays #02/2026# in Access. In SQL Server it becomes the first of that
        ' month, 01/02/26.
        Assert.Equal("AND Format(Fecha,'yyyyMMddhhnnss') = Format(#02/2026#,'yyyyMMddhhnnss')", Sql("(Fecha,=,02/2026)", ACCESS))
        ' In SQL Server, = compares formatted text, so a date-only value matches the whole day. <=
        ' with a date only is widened to 23:59:59, and > and < keep the bare date.
        Assert.Equal("AND FORMAT(Fecha, 'dd/MM/yy') = '01/02/26'", Sql("(Fecha,=,01/02/26)", SQLSERVER))
        Assert.Equal("AND Fecha <= '01/02/26 23:59:59'", Sql("(Fecha,<=,01/02/26)", SQLSERVER))
        Assert.Equal("AND Fecha > '01/02/26'", Sql("(Fecha,>,01/02/26)", SQLSERVER))
        Assert.Equal("AND FORMAT(Fecha, 'dd/MM/yy HH:mm:ss') = '01/02/26 10:20:30'", Sql("(Fecha,=,01/02/26 10:20:30)", SQLSERVER))
        Assert.Equal("AND Fecha < '01/02/26 10:20:30'", Sql("(Fecha,<,01/02/26 10:20:30)", SQLSERVER))
        Assert.Equal("AND Fecha >= '01/02/26'", Sql("(Fecha,>=,02/2026)", SQLSERVER))
    End Sub

    <Fact>
    Public Sub HoraListaYCodigoNumerico()
        ' Access hours keep only hour and minute, padded to two digits: 1:30:45 becomes 01:30.
        Assert.Equal("AND Hora >= '01:30'", Sql("(Hora,>=,1:30:45)", EnumDataExtractor.eTipoConexion.Access))
        ' A |-separated value becomes IN, and the empty piece after the trailing | is dropped.
        ' Text items are quoted and integers are not.
        Assert.Equal("AND Nombre IN ('a','b')", Sql("(Nombre,=,a|b|)", EnumDataExtractor.eTipoConexion.SQLServer))
        Assert.Equal("AND Unidades IN (1,2)", Sql("(4,=,1|2)", EnumDataExtractor.eTipoConexion.SQLServer))
        Assert.Equal("AND Unidades >= 10", Sql("(4,>=,10)", EnumDataExtractor.eTipoConexion.SQLServer))
        ' Integer values are parsed, so 007 is written as 7.
        Assert.Equal("AND Unidades = 7", Sql("(Unidades,=,007)", EnumDataExtractor.eTipoConexion.SQLServer))
        ' Code 9 is not in the map, so the rule adds no SQL.
        Assert.Equal("", Sql("(9,=,1)", EnumDataExtractor.eTipoConexion.SQLServer))
    End Sub

    <Theory>
    <InlineData("(Nombre,like,x)")>
    <InlineData("(4,entre,1)")>
    <InlineData("(Unidades,=,abc)")>
    <InlineData("(Precio,>,1x)")>
    <InlineData("(Fecha,=,2026-02-01)")>
    <InlineData("(Hora,=,25 horas)")>
    Public Sub OperadorOValorMaloInvalidaElFiltro(spec As String)
        ' Unknown operators (like, entre), a value that does not parse as the field's type, an ISO
        ' date and a non-time hour all leave cadenaFiltro empty and cadValida False.
        Dim f = Filtro(spec)
        Assert.Equal("", f.cadenaFiltro)
        Assert.False(f.cadValida)
    End Sub

    <Fact>
    Public Sub ComillaDeUnTextoSeDuplica()
        ' A quote inside a text is doubled, as in O''Neil. Quotes wrapping the whole value are
        ' removed first, so 'abc' gives 'abc'.
        Assert.Equal("AND Nombre = 'O''Neil'", Sql("(Nombre,=,O'Neil)", EnumDataExtractor.eTipoConexion.SQLServer))
        Assert.Equal("AND Nombre = 'abc'", Sql("(Nombre,=,'abc')", EnumDataExtractor.eTipoConexion.SQLServer))
    End Sub
End Class
