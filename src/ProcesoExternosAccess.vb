''' <summary>
''' Checks whether the year-end close marker file for the current ejercicio is held by another
''' process. It returns an empty string when work may go ahead and a user message otherwise.
''' </summary>
Public Class ProcesoExternosAccess
    Implements IProcesoExterno

    Public Function Comprobar() As String Implements IProcesoExterno.Comprobar

        Comprobar = String.Empty

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        'Mientra que esta ejecutando el cierre de ejercicio no se puede
        'Efectuar ninguna otra operacion con esta base de datos
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Try
            Dim oConexAcc As New ConexionAccess
            ' The path is the data directory (a trailing backslash is added if missing) plus
            ' Txt\CEj_<ejercicio>_Act.proc, e.g. C:\Datos gives
            ' C:\Datos\Txt\CEj_<ejercicio>_Act.proc.
            Dim Archivo As String = If(oConexAcc.GetDirDatos.EndsWith("\"), oConexAcc.GetDirDatos, oConexAcc.GetDirDatos & "\") & "Txt\" & "CEj_" &
                                     oConexAcc.GetEjercicioActual & "_Act" & ".proc"

            ' A missing marker file means no close is running.
            If Not System.IO.File.Exists(Archivo) Then
                Return Comprobar
            End If

            Dim fil As Integer = FreeFile()
            ' Opening for append fails while another process holds the file, which sends control
            ' to the Catch; closing at once leaves the contents unchanged.
            FileOpen(fil, Archivo, OpenMode.Append, OpenAccess.ReadWrite)
            FileClose(fil)
        Catch ex As Exception
            ' Any exception, not only a lock, produces this message.
            Comprobar = "Se esta ejecutando el cierre de ejercicio, vuelva a lanzar la operacion pasados unos minutos"
        End Try

    End Function
End Class
