''' <summary>
''' Tests the Utils helpers, the tax table in DatosImpuestos and AplicaPunto names; each test builds
''' its own input and checks the result with xUnit asserts. The log test first calls
''' Entorno.Preparar and creates the log folder, then checks both the files written and the files
''' removed.
''' </summary>
Public Class UtilsTests
    <Fact>
    Public Sub CifradoIdaYVuelta()
        ' The ciphertext must differ from the input, and DecryptData must give the same JSON text
        ' back.
        Dim cifrado = Utils.EncryptData("[{""N"":90}]")
        Assert.NotEqual("[{""N"":90}]", cifrado)
        Assert.Equal("[{""N"":90}]", Utils.DecryptData(cifrado))
        ' Text that is not base64 comes back as it is.
        Assert.Equal("sin cifrar", Utils.DecryptData("sin cifrar"))
    End Sub

    <Fact>
    Public Sub EncryptMD5DeUnTextoConocido()
        ' This is the standard MD5 test vector for "abc", so the digest is lowercase hexadecimal.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Utils.EncryptMD5("abc"))
    End Sub

    <Fact>
    Public Sub LogsYBorradoDelHistoricoDeDosMesesAtrasOMas()
        Entorno.Preparar()
        ' The clean-up lists the folder by the code's own name of it.
        Directory.CreateDirectory("C:\QuaretroWin\Datos\Log")
        Dim hoy = DateTime.Now
        ' The path keeps its mixed separators so the names match the ones the code builds; each
        ' name ends in the month and two-digit year, counted back from today.
        Dim fichero = Function(meses As Integer) "C:\QuaretroWin\Datos\Log/UDataExtractorHC" & hoy.AddMonths(-meses).ToString("MMyy") & ".txt"
        ' Files 0 and 1 months old must survive; 2 months must go, and 14 months checks a file
        ' from an earlier year.
        For Each meses In {0, 1, 2, 14}
            Entorno.CrearConNombreLiteral(fichero(meses))
        Next
        ' This one call must both write the entry to the current file and delete the old files.
        Utils.LogHistoryCall("0001 01", True)
        Assert.True(File.Exists(fichero(0)))
        Assert.True(File.Exists(fichero(1)))
        Assert.False(File.Exists(fichero(2)))
        Assert.False(File.Exists(fichero(14)))
        Assert.Contains("0001 01", File.ReadAllText(Utils.RutaActualHistoryCallUDE))
        Utils.Log("error de prueba", New ConexionSQL)
        Assert.Contains("error de prueba", File.ReadAllText(Constants.RUTALOGU360 & "UDataExtractor.log"))
    End Sub

    <Fact>
    Public Sub IvaPorCodigoDeTipo()
        Dim impuestos As New DatosImpuestos With {.IVA0 = 0, .IVA1 = 4, .IVA2 = 10, .IVA3 = 21, .RecargoEq0 = 0, .RecargoEq1 = 0.5D, .RecargoEq2 = 1.4D, .RecargoEq3 = 5.2D}
        Assert.Equal(21D, impuestos.GetIVA(3))
        Assert.Equal(4D, impuestos.GetIVA(1))
        ' An unknown code gives 0 here, while the SQL form below gives IVA3.
        Assert.Equal(0D, impuestos.GetIVA(7))
        ' In SQL any code other than 0, 1 and 2 takes IVA3.
        Assert.Equal("IIF(t = 0, 0.00, IIF(t = 1, 4.00, IIF(t = 2, 10.00, 21.00))) AS Impuesto", impuestos.GetIvaSQL("Impuesto", "t"))
        ' The surcharge values go through the same nesting, each written with two decimals.
        Assert.Equal("IIF(t = 0, 0.00, IIF(t = 1, 0.50, IIF(t = 2, 1.40, 5.20))) AS RecEquiv", impuestos.GetRecSQL("RecEquiv", "t"))
    End Sub

    <Fact>
    Public Sub NombreDeAplicaPuntoPorIdYTipo()
        Dim punto As New AplicaPunto
        Assert.Equal("Incluido en la Oferta del SNS", punto.GetNombre(1, AplicaPunto.eTipoCaracteristica.IncluidoSS))
        Assert.Equal("Excluido Oferta SNS", punto.GetNombre(1, AplicaPunto.eTipoCaracteristica.ExcluidoSS))
        ' An id with no name gives an empty string rather than an error.
        Assert.Equal("", punto.GetNombre(8, AplicaPunto.eTipoCaracteristica.IncluidoSS))
    End Sub
End Class
