Imports System.IO

Namespace Errores
Public Module mod_errores
    Private ReadOnly bloqueo As New Object

    ''' <summary>
    ''' Appends one line to errores\Error.log under the current folder (the log the backup zips
    ''' beside the dump). Called from Catch blocks and from several workers, so it never throws.
    ''' </summary>
    Public Sub SaveError(ByVal sistema As String, ByVal pagina As String, ByVal metodo As String, ByVal tipo As String, ByVal retorno As String, ByVal linea As String, ByVal ex As Exception, ByVal extra As String)
        Try
10:         Dim carpeta As String = Path.Combine(Environment.CurrentDirectory, "errores")
20:         Dim campos As String() = {Now.ToString("yyyy-MM-dd HH:mm:ss"), sistema, pagina, metodo, tipo, retorno, linea, extra, If(ex Is Nothing, "", ex.Message)}
30:         SyncLock bloqueo
40:             Directory.CreateDirectory(carpeta)
50:             File.AppendAllText(Path.Combine(carpeta, "Error.log"), String.Join(" | ", campos).Replace(vbCrLf, " ").Replace(vbLf, " ") & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub
End Module
End Namespace
