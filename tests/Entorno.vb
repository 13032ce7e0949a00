Imports System.Configuration
Imports System.Data.Common
Imports System.Xml
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The working folder and the stand-in database that the tests share. Under Mono, MONO_IOMAP maps
''' the code's backslash paths below the working folder (C:/QuaretroWin/...) only where a file is
''' opened; File.Exists, File.Move, File.Delete, Directory.Exists, CreateDirectory and GetFiles take
''' such a path as one name. The helpers below put each file where the code's own call looks for it.
''' </summary>
Public Class Entorno
    Public Const CONFIG As String = "C:/QuaretroWin/Programa/ZenbeVia_config.xml"

    ''' <summary>
    ''' Moves the test to a new, empty working folder with the code's folders in it.
    ''' </summary>
    Public Shared Sub Preparar()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ZenbeVia.Tests", Guid.NewGuid().ToString("N"))).FullName
        For Each carpeta In {"Programa", "Datos/Ficheros", "Datos/Log", "Datos/Txt"}
            Directory.CreateDirectory("C:/QuaretroWin/" & carpeta)
        Next
    End Sub

    ''' <summary>
    ''' Writes the config file with node UW and, when given, lat and ab.
    ''' </summary>
    Public Shared Sub EscribirConfig(uw As String, Optional lat As String = "", Optional ab As String = Nothing)
        Dim doc As New XElement("config", New XElement("UW", uw), New XElement("lat", lat))
        If ab IsNot Nothing Then doc.Add(New XElement("ab", ab))
        doc.Save(CONFIG)
    End Sub

    Public Shared Function LeerConfig() As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(CONFIG)
        Return doc
    End Function

    ''' <summary>
    ''' Creates a file under the name as written, where File.Exists looks for it.
    ''' </summary>
    Public Shared Sub CrearConNombreLiteral(ruta As String, Optional contenido As String = "")
        Dim temporal = Path.GetTempFileName()
        File.WriteAllText(temporal, contenido)
        File.Move(temporal, ruta)
    End Sub

    ''' <summary>
    ''' The JSON of the one entry of a zip that the code saved under the name as written.
    ''' </summary>
    Public Shared Function LeerZip(ruta As String, clave As String) As JObject
        Dim copia = Path.GetTempFileName()
        File.Delete(copia)
        File.Move(ruta, copia)
        Try
            Using zip = Ionic.Zip.ZipFile.Read(copia), contenido As New MemoryStream
                Assert.Equal(1, zip.Count)
                zip(0).ExtractWithPassword(contenido, clave)
                Return JObject.Parse(Text.Encoding.UTF8.GetString(contenido.ToArray()))
            End Using
        Finally
            File.Move(copia, ruta)
        End Try
    End Function

    ''' <summary>
    ''' A new stand-in database from stubs/schema.sql, with its company and tax-rate rows, plus the
    ''' given statements.
    ''' </summary>
    Public Shared Sub NuevaBaseDatos(Optional sql As String = Nothing)
        Preparar()
        Ejecutar(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        If sql IsNot Nothing Then Ejecutar(sql)
    End Sub

    Public Shared Sub Ejecutar(sql As String)
        Dim cadena = ConfigurationManager.ConnectionStrings("SQLServer")
        Using conexion = DbProviderFactories.GetFactory(cadena.ProviderName).CreateConnection()
            conexion.ConnectionString = cadena.ConnectionString
            conexion.Open()
            Using comando = conexion.CreateCommand()
                comando.CommandText = sql
                comando.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
