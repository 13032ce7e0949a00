Imports Newtonsoft.Json
Imports System.Net.Security
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports Ionic.Zip

''' <summary>
''' Shared helpers for the extractor: text logging, a month-rotated history-call log with purging of
''' old months, field-to-file mapping, hashing, reversible AES encoding of strings and file
''' deletion.
''' </summary>
Public Class Utils

    ''' <summary>
    ''' Optional callback that receives each line Log writes; when it is not set, the
    ''' null-conditional Invoke does nothing.
    ''' </summary>
    Private Shared LogRedireccion As Action(Of String)
    ''' <summary>
    ''' History-call files whose month is this many months or more away from the current month are
    ''' deleted by ProcesaFicherosAntiguos.
    ''' </summary>
    Private Const NUMEROMESESHISTORICO As Integer = 2

#Region "Log HistoryCall"
    <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=True)>
    Public Shared Function LoadLibrary(lpLibFileName As String) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Auto)>
    Private Shared Function FreeLibrary(hModule As IntPtr) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi)>
    Private Shared Function GetProcAddress(hModule As IntPtr, lpProcName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Log and LogHistoryCall lock on separate objects, so a write to one log never waits on the
    ''' other.
    ''' </summary>
    Private Shared ReadOnly lockLog As String = "LOCK_DATALOG"
    Private Shared ReadOnly NombreLog As String = "UDataExtractor.log"
    Private Shared ReadOnly lockLogHistoryCall As String = "LOCK_DATALOG_HISTORYCALL"
    Private Shared ReadOnly rutaLogsUDE As String = "C:\QuaretroWin\Datos\Log"
    ''' <summary>
    ''' The doubled braces survive interpolation as a literal {0}, leaving a String.Format
    ''' placeholder that RutaActualHistoryCallUDE fills with the month.
    ''' </summary>
    Private Shared ReadOnly rutaLogHistoryCallUDE As String = $"{rutaLogsUDE}\{NOMBRELOG_HISTORYCALL}{{0}}.txt"
    Private Shared LogRedireccionHistoryCall As Action(Of String)
    Const NOMBRELOG_HISTORYCALL As String = "UDataExtractorHC"

    ''' <summary>
    ''' The folder comes from the connection's RutaLog when a connection is given, otherwise from
    ''' Constants.RUTALOGU360; an empty folder writes nothing, and every exception is swallowed, so
    ''' logging never throws into the caller.
    ''' </summary>
    Public Shared Sub Log(text As String, Optional conex As IDatosConexion = Nothing)
        Try
            SyncLock lockLog
                Dim rutalog As String = String.Empty
                If conex IsNot Nothing Then
                    rutalog = conex.RutaLog
                Else
                    rutalog = Constants.RUTALOGU360
                End If

                If Not String.IsNullOrEmpty(rutalog) Then
                    Dim rutaFicheroLog As String = IO.Path.Combine(rutalog, NombreLog)
                    Dim dateNow = Now.ToString(FormatosFecha.FECHAHORACOMPLETA)
                    Dim txtLog As String = $"[{dateNow}] {text}{Environment.NewLine}"
                    ' AppendAllText creates the file but not the folder, so a missing folder fails
                    ' here and the line is silently lost.
                    IO.File.AppendAllText(rutaFicheroLog, txtLog)
                    LogRedireccion?.Invoke(txtLog)
                End If
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub

    Public Shared ReadOnly Property RutaActualHistoryCallUDE As String
        Get
            ' Evaluated on every access, with the month as MMyy, so each calendar month gets its
            ' own file named with four trailing digits that MesesDiferencia later parses back.
            Return String.Format(rutaLogHistoryCallUDE, DateTime.Now.ToString("MMyy"))
        End Get
    End Property

    ''' <summary>
    ''' Creates the folder outside the lock, appends under the lock, and only then, in a separate
    ''' Try, optionally purges old months, so a purge failure never affects the write.
    ''' </summary>
    Public Shared Sub LogHistoryCall(text As String, Optional checkFicherosAnt As Boolean = False)
        Try

            Dim carpeta As String = Path.GetDirectoryName(RutaActualHistoryCallUDE)
            If Not Directory.Exists(carpeta) Then
                Directory.CreateDirectory(carpeta)
            End If

            SyncLock lockLogHistoryCall
                If Not String.IsNullOrEmpty(RutaActualHistoryCallUDE) Then
                    Dim dateNow = Now.ToString(FormatosFecha.FECHAHORACOMPLETA)
                    Dim txtLog As String = $"[{dateNow}] {text}{Environment.NewLine}"
                    IO.File.AppendAllText(RutaActualHistoryCallUDE, txtLog)
                    LogRedireccionHistoryCall?.Invoke(txtLog)
                End If
            End SyncLock
        Catch ex As Exception

        End Try

        Try
            If checkFicherosAnt Then
                ' The current month's path is passed so it is excluded from deletion.
                ProcesaFicherosAntiguos(rutaLogsUDE, RutaActualHistoryCallUDE, NOMBRELOG_HISTORYCALL, ".txt")
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps files in the folder whose names start with the prefix and end with the extension,
    ''' drops the current file by a case-insensitive full-path comparison, and deletes those
    ''' MesesDiferencia marks as old; an error stops the loop, and files already deleted stay
    ''' deleted.
    ''' </summary>
    Private Shared Sub ProcesaFicherosAntiguos(ruta As String, ficheroActual As String, patronInicio As String, extension As String)
        Try
            Dim lficheros As List(Of String) = New List(Of String)(Directory.GetFiles(ruta).Where(
            Function(x)
                Return Path.GetFileName(x).StartsWith(patronInicio) AndAlso
                    Path.GetFileName(x).EndsWith(extension)
            End Function).Where(Function(x) Not String.Equals(ficheroActual, x, StringComparison.InvariantCultureIgnoreCase)).Where(Function(x) MesesDiferencia(x, NUMEROMESESHISTORICO)).ToList)

            For Each fichero As String In lficheros
                File.Delete(fichero)
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads the last four characters of the name as MMyy and compares that month with the current
    ''' one; for example, a file for month 01 checked in month 03 of the same year gives |0*12 + 1 -
    ''' 3| = 2, which is at least 2, so it returns True. The absolute value means months in the
    ''' future count too.
    ''' </summary>
    Private Shared Function MesesDiferencia(rutaFichero As String, cantidadDiferencia As Integer) As Boolean
        ' Nothing for a Boolean is False, so a name that fails to parse returns False and the file
        ' is kept.
        Dim result As Boolean = Nothing

        Try
            Dim nombreFichero As String = Right(Path.GetFileNameWithoutExtension(rutaFichero), 4)
            ' A null provider makes ParseExact use the current culture.
            Dim dateFichero As DateTime = DateTime.ParseExact($"01{nombreFichero}", "ddMMyy", Nothing)
            'obtnemos el primer dia de este mes
            Dim dateFicheroActual As DateTime = New DateTime(DateTime.Now.Year, DateTime.Now.Month, 1)
            result = (Math.Abs(((dateFichero.Year - dateFicheroActual.Year) * 12) + dateFichero.Month - dateFicheroActual.Month) >= cantidadDiferencia)
        Catch ex As Exception

        End Try

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Retorna un diccionario con la enumeracion de TipoFichero y el numerod e campo que indica en que posicion viene el campo en cada fichero
    ''' </summary>
    ''' <param name="lFicheros"></param>
    ''' <returns></returns>
    Public Shared Function GenerarEquivCamposFicheros(lFicheros As List(Of IFicheroExportacion)) As Dictionary(Of Integer, EnumDataExtractor.TipoFichero)
        ' Maps every field number of every file to that file's type; a null or empty list gives an
        ' empty dictionary. A field number repeated across files makes Add throw, which is logged,
        ' and the entries added before it are returned.
        Dim result As Dictionary(Of Integer, EnumDataExtractor.TipoFichero) = New Dictionary(Of Integer, EnumDataExtractor.TipoFichero)
        Try
            If lFicheros?.Any Then
                For Each fichero As IFicheroExportacion In lFicheros
                    fichero.dictCampos.Keys.ToList.ForEach(Sub(x) result.Add(x, fichero.tipoFichero))
                Next
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the MD5 of the UTF-8 bytes as 32 lowercase hex characters; any failure, such as a
    ''' null text, is logged and yields an empty string.
    ''' </summary>
    Public Shared Function EncryptMD5(text As String) As String
        Dim result As String = String.Empty
        Try
            Using hashMd5 As MD5 = MD5.Create()
                Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(text)
                Dim hashBytes As Byte() = hashMd5.ComputeHash(inputBytes)
                Dim sb As StringBuilder = New StringBuilder()
                For Each b As Byte In hashBytes
                    sb.Append(b.ToString("x2"))
                Next
                result = sb.ToString()
            End Using
        Catch ex As Exception
            Log(ex.ToString)
        End Try

        Return result
    End Function

#Region "Encriptacion Aes"

    ''' <summary>
    ''' Encrypts the UTF-16 bytes and returns Base64. Key and IV both come from hashing constants,
    ''' so they are the same on every call, equal inputs give equal output, and DecryptData can
    ''' rebuild both.
    ''' </summary>
    Public Shared Function EncryptData(plaintext As String) As String
        Dim result As String

        Try
            Dim plainbytes As Byte() = Encoding.Unicode.GetBytes(plaintext)
            Dim encryptedStream As New MemoryStream()
            Using aesProvider As New AesCryptoServiceProvider()
                Dim claveEncriptado As String = "<ENCRYPTION_KEY>"

                ' With the provider's default sizes, a 256-bit key takes all 32 bytes of the
                ' SHA-256 hash, and a 128-bit block takes the first 16 bytes for the IV.
                aesProvider.Key = TruncateHash(claveEncriptado, aesProvider.KeySize \ 8)
                aesProvider.IV = TruncateHash("", aesProvider.BlockSize \ 8)

                Using transform = aesProvider.CreateEncryptor(), cryptoStream As New CryptoStream(encryptedStream, transform, CryptoStreamMode.Write)
                    cryptoStream.Write(plainbytes, 0, plainbytes.Length)
                    ' FlushFinalBlock writes the padded last block into the memory stream before
                    ' its bytes are read.
                    cryptoStream.FlushFinalBlock()
                    result = Convert.ToBase64String(encryptedStream.ToArray())
                End Using
            End Using

        Catch ex As Exception
            ' Unlike DecryptData, failures here reach the caller.
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reverses EncryptData; any failure, such as text that is not Base64 or bad padding, is logged
    ''' and the input is returned unchanged, so a value that was never encrypted comes back as-is.
    ''' </summary>
    Public Shared Function DecryptData(encryptedtext As String) As String
        Dim result As String
        Try
            Dim encryptedbytes As Byte() = Convert.FromBase64String(encryptedtext)
            Dim decryptedStream As New MemoryStream()
            Using aesProvider As New AesCryptoServiceProvider()
                Dim claveEncriptado As String = "<ENCRYPTION_KEY>"

                aesProvider.Key = TruncateHash(claveEncriptado, aesProvider.KeySize \ 8)
                aesProvider.IV = TruncateHash("", aesProvider.BlockSize \ 8)

                Using transform = aesProvider.CreateDecryptor(), cryptoStream As New CryptoStream(decryptedStream, transform, CryptoStreamMode.Write)
                    cryptoStream.Write(encryptedbytes, 0, encryptedbytes.Length)
                    cryptoStream.FlushFinalBlock()
                    result = Encoding.Unicode.GetString(decryptedStream.ToArray())
                End Using
            End Using
        Catch ex As Exception
            Log(ex.ToString)
            result = encryptedtext
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Hashes the UTF-16 bytes with SHA-256, then resizes the 32-byte hash to the requested length:
    ''' shorter lengths keep the leading bytes and longer ones are padded with zeros.
    ''' </summary>
    Private Shared Function TruncateHash(key As String, length As Integer) As Byte()

        Dim hash As Byte()
        Using sha As New SHA256Cng()
            Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
            hash = sha.ComputeHash(keyBytes)
        End Using

        ReDim Preserve hash(length - 1)
        Return hash
    End Function

#End Region

    ''' <summary>
    ''' Deletes each path, then clears the caller's list; an error midway is logged and leaves the
    ''' list uncleared, still holding paths already deleted.
    ''' </summary>
    Public Shared Sub DeleteFiles(lFilePathJson As List(Of String))
        Try
            If lFilePathJson?.Any Then
                For Each strfile As String In lFilePathJson
                    File.Delete(strfile)
                Next
                lFilePathJson.Clear()
            End If
        Catch ex As Exception
            Log(ex.ToString)
        End Try

    End Sub
End Class
