Imports Npgsql
Imports System.IO
Imports System.ComponentModel
Imports System.ComponentModel.ProgressChangedEventArgs
Imports System.Net

Imports System
Imports System.Timers

Imports System.Security.Cryptography


Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Data
Imports C1.WPF
Imports Errores
Imports Variables

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' BackgroundWorker raises this through the synchronization context captured by RunWorkerAsync,
    ''' so when sincronizadatos runs on the window's thread this handler can touch controls. The
    ''' percentage is used as an EstadoSubida code. For i_listado and f_Fin, UserState carries the
    ''' "|"-separated item list, which is kept in the shared txtL field. For b_IniciaProceso, the
    ''' second ":"-separated part of UserState names the current item, so "Subiendo:clientes"
    ''' redraws the list with "clientes" green and the rest gray. Any other code is only logged.
    ''' </summary>
    Private Sub BgSubir_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BgSubir.ProgressChanged
        Try
10:         Dim estadoz As Integer = 24
            ' Only the b_IniciaProceso branch sets this. A value with no ":" makes partesistema(1)
            ' throw into the Catch, which leaves the list partly built.
            Dim statususuario As String

20:         If (e.ProgressPercentage = EstadoSubida.i_listado) Or (e.ProgressPercentage = EstadoSubida.f_Fin) Then
30:             txtL = Convert.ToString(e.UserState).Split("|")
40:             lstSubida.Items.Clear()
50:
            ElseIf e.ProgressPercentage = EstadoSubida.b_IniciaProceso Then
60:             statususuario = Convert.ToString(e.UserState)
70:             Dim partesistema() As String = statususuario.Split(":")
80:             lstSubida.Items.Clear()
90:             For Each Item As String In txtL
100:                If Item.Trim.Length > 0 Then
110:                    Dim sp = New StackPanel
120:                    sp.Orientation = Orientation.Horizontal
130:                    Dim lb As New Label
140:                    lb.Content = "●"
150:                    lb.Height = estadoz
160:                    If Item = partesistema(1) Then
170:                        lb.Foreground = Brushes.Green
180:
                        Else
190:                        lb.Foreground = Brushes.Gray
200:
                        End If
210:                    Dim txt = New Label
220:                    txt.Content = Item
230:                    txt.Height = estadoz
240:                    sp.Children.Add(lb)
250:                    sp.Children.Add(txt)
260:                    lstSubida.Items.Add(sp)
270:
                    End If
280:
                Next
290:            agregarlinea(statususuario, e.ProgressPercentage)
300:
            Else
                ' Convert.ToString turns a null UserState into "", so a bare code still writes a
                ' log line.
                Dim nuevalineatxt As String
310:            nuevalineatxt = Convert.ToString(e.UserState)
320:            agregarlinea(nuevalineatxt, e.ProgressPercentage)
330:
            End If
        Catch ex As Exception
            ' Err.Erl gives the last numeric label reached before the exception, such as 160 if
            ' the item comparison failed. That is why the statements carry labels; an unlabelled
            ' line reports the label before it.
            SaveError("Sincronizador", "MainWindow", "BgSubir_ProgressChanged", "Sub", "", Err.Erl.ToString, ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Undoes what sincronizadatos set up once the worker ends, whether it finished or threw. It
    ''' lowers the upload semaphore, zeroes minuto and minutox, starts Timer2 and re-enables the
    ''' sync button.
    ''' </summary>
    Private Sub BgSubir_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgSubir.RunWorkerCompleted
        Try
10:         Semaforo(Semaforos.Subida, False)
20:         minuto = 0
30:         minutox = 0
40:         Timer2.Start()
50:         btn_sincronizar.IsEnabled = True
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgSubir_RunWorkerCompleted", "Sub", "", Err.Erl.ToString, ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Appends one paragraph "count:time: text|code" to the log, coloured by code. c_Problema is
    ''' red, d_Correcto dark green, h_correcto_nombre_tabla dark blue at size 16, and g_critico
    ''' white on red. Every other code, including the default 0, is black on white. For example,
    ''' agregarlinea("x", EstadoSubida.c_Problema) after three lines adds a red "3:&lt;now&gt;:
    ''' x|&lt;code&gt;".
    ''' </summary>
    Private Sub agregarlinea(ByVal nuevalinea As String, Optional ByVal Estado As Integer = Nothing)
        ' Paragraphs go into myFlowDoc, so it must be the document rich_txt_log shows; the reset
        ' keeps the two linked. Once lineas reaches 1501, the log is replaced by an empty document
        ' and numbering restarts at 0, which bounds its size. Moving the caret and scrolling keeps
        ' the newest line in view.
        Try
10:         If lineas > 1500 Then
20:             myFlowDoc = New FlowDocument()
30:             myFlowDoc.FlowDirection = FlowDirection.LeftToRight
40:             rich_txt_log.Document = myFlowDoc
50:             lineas = 0
60:
            End If

70:         Dim Para1 As New Paragraph(New Run(lineas.ToString & ":" & DateTime.Now.ToString & ": " & nuevalinea & "|" & Estado))
80:         If Estado = EstadoSubida.a_Incio Then
90:             Para1.Foreground = Brushes.Black
100:            Para1.Background = Brushes.White
110:
            ElseIf Estado = EstadoSubida.b_IniciaProceso Then
120:            Para1.Foreground = Brushes.Black
130:            Para1.Background = Brushes.White
140:
            ElseIf Estado = EstadoSubida.c_Problema Then
150:            Para1.Foreground = Brushes.Red
160:            Para1.Background = Brushes.White
170:
            ElseIf Estado = EstadoSubida.d_Correcto Then
180:            Para1.Foreground = Brushes.DarkGreen
190:            Para1.Background = Brushes.White
200:
            ElseIf Estado = EstadoSubida.h_correcto_nombre_tabla Then
210:            Para1.Foreground = Brushes.DarkBlue
220:            Para1.FontSize = 16
230:            Para1.Background = Brushes.White
240:
            ElseIf Estado = EstadoSubida.e_TerminaProceso Then
250:            Para1.Foreground = Brushes.Black
260:            Para1.Background = Brushes.White
270:
            ElseIf Estado = EstadoSubida.f_Fin Then
280:            Para1.Foreground = Brushes.Black
290:            Para1.Background = Brushes.White
300:
            ElseIf Estado = EstadoSubida.g_critico Then
310:            Para1.Foreground = Brushes.White
320:            Para1.Background = Brushes.Red
330:
            Else
340:            Para1.Foreground = Brushes.Black
350:            Para1.Background = Brushes.White
360:
            End If
370:        myFlowDoc.Blocks.Add(Para1)
380:        rich_txt_log.CaretPosition = rich_txt_log.Document.ContentEnd
390:        rich_txt_log.ScrollToEnd()
400:        lineas += 1
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "agregarlinea", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' Starts one upload run, but does nothing while a run is already busy. Timer1 is stopped and
    ''' the upload semaphore raised before the worker starts; BgSubir_RunWorkerCompleted lowers the
    ''' semaphore and starts Timer2. WorkerReportsProgress must be True before RunWorkerAsync, or
    ''' ReportProgress inside the worker throws InvalidOperationException.
    ''' </summary>
    Private Sub sincronizadatos()
        Try
10:         If BgSubir.IsBusy = False Then
20:             Timer1.Stop()
30:             Semaforo(Semaforos.Subida, True)
40:             BgSubir.WorkerReportsProgress = True
50:             BgSubir.RunWorkerAsync()
60:
            End If

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "sincronizadatos", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Sends each local row of nombretabla with idreal at most 0 to sincronizador1.php as a GET
    ''' request. The id the server answers is then stored in that row's idreal, so the row is not
    ''' picked again. Returns a log of "code~text|" entries, for example
    ''' "51~Actualizando...clientes|50~Actualizado registro 7...|". nombretabla goes unquoted into
    ''' most SQL here, so it must be a bare table name.
    ''' </summary>
    Private Function sincronizatabla(ByVal nombretabla As String) As String
10:     Dim fallo = ""
20:
        ' Anything thrown past the inner handlers ends the whole table and appends a code 35
        ' entry; the remaining rows wait for the next run. Examples are a failed request, or Ds
        ' returning Nothing for a failed query.
        Try
30:         Dim actualizalocales = ""
40:         Dim actualizaidrealclientebuscar = ""
50:         Dim idclienteconectado As Int64 = 0
60:         Dim idr As String = "0"
70:         Dim cl As New Cls_Conexion
80:         actualizalocales = "update " & nombretabla & " set idreal=0 where idreal is null"
            ' Records LimpiarNull's success, first for the update below and later for each idreal
            ' update. The update turns NULL idreal into 0, because NULL never matches the
            ' idreal<=0 filters. facturacion and consumos rows are only picked once their client
            ' has a cloud id, which is why their branches below can read Rows(0) without a check.
            Dim scuelta As Boolean
90:         scuelta = cl.LimpiarNull(cadenaconexion.ToString, actualizalocales)
100:        If scuelta Then
110:            fallo = 51 & "~Actualizando..." & nombretabla & "|"
120:
            Else
130:            fallo = 30 & "~Error en actualizar..." & nombretabla & "|"
140:
            End If
150:        actualizalocales = "select column_name,data_type FROM information_schema.columns WHERE table_name = '" & nombretabla.Replace("'", "''") & "' order by ordinal_position"
160:        Dim da = cl.Ds(cadenaconexion.ToString, actualizalocales, nombretabla)
170:        If nombretabla = "facturacion" Then
180:            actualizalocales = "select f.* FROM facturacion f,clientes c WHERE f.idreal<=0 and c.idreal>0  and f.idcliente=c.id"
190:
            ElseIf nombretabla = "consumos" Then
200:            actualizalocales = "select co.* FROM consumos co,clientes c WHERE co.idreal<=0 and c.idreal>0  and co.id_cliente=c.id and (co.por_cobrar=false and (co.id_factura>0 or co.id_factura_cero>0))"
210:
            ElseIf nombretabla = "clientes_datos" Then
220:            actualizalocales = "select * FROM " & nombretabla & " WHERE idreal<=0 and id_cliente_campo>0"
230:
            Else
240:            actualizalocales = "select * FROM " & nombretabla & " WHERE idreal<=0"
250:
            End If
260:        Dim da1 = cl.Ds(cadenaconexion.ToString, actualizalocales, nombretabla)
270:        Dim datoscampos = ""
280:        Dim idreal As Int64 = 0
290:        Dim id As Int64 = 0
300:        If da.Tables.Count > 0 Then
310:            For Each row2 As DataRow In da1.Tables(0).Rows
320:                If nombretabla = "facturacion" Then
330:                    actualizaidrealclientebuscar = "select c.idreal as idcli from  clientes c WHERE id=" & row2.Item("idcliente")
340:                    Dim da5 = cl.Ds(cadenaconexion.ToString, actualizaidrealclientebuscar, "Cliente")
350:                    idclienteconectado = CLng(da5.Tables("Cliente").Rows(0).Item("idcli"))
360:                    idr = "0"
370:
                    ElseIf nombretabla = "consumos" Then
380:                    actualizaidrealclientebuscar = "select c.idreal as idcli from  clientes c WHERE id=" & row2.Item("id_cliente")
390:                    Dim da5 = cl.Ds(cadenaconexion.ToString, actualizaidrealclientebuscar, "Cliente")
400:                    idclienteconectado = CLng(da5.Tables("Cliente").Rows(0).Item("idcli"))
410:                    idr = "0"
420:
                    ElseIf nombretabla = "clientes_datos" Then
430:                    actualizaidrealclientebuscar = "select c.cedula   from  clientes c WHERE id=" & row2.Item("id_cliente")
440:                    Dim da5 = cl.Ds(cadenaconexion.ToString, actualizaidrealclientebuscar, "Cliente")
450:                    idclienteconectado = 0
                        ' DataTableCollection ignores case when only one table matches, so
                        ' "cliente" finds the "Cliente" table Ds filled.
                        If da5.Tables("cliente").Rows.Count > 0 Then
460:                        idr = da5.Tables("Cliente").Rows(0).Item("cedula").ToString
                        Else
                            ' The client row is gone, so this row is sent with an empty cedula.
                            idr = ""
                        End If
470:
                    ElseIf nombretabla = "clientes" Then
480:                    idr = row2.Item("cedula").ToString
490:                    idclienteconectado = 0
500:
                    Else
510:                    idclienteconectado = 0
520:                    idr = "0"
530:
                    End If
540:                idreal = 0
550:                datoscampos = ""
560:                For Each row As DataRow In da.Tables(0).Rows
570:                    Dim colvalue1 = Nothing
580:
                        ' Builds datoscampos as "name~~value" pairs joined by "|" in column order.
                        ' The id column travels under the name idreal, and the local idreal column
                        ' is left out; both are sent separately as dato2 and dato1. For example,
                        ' id 7, idreal 0 and nombre Ana give "idreal~~7|nombre~~Ana". Numbers use
                        ' invariant culture ("2.5"), and a non-numeric number column sends "0".
                        ' Date-like text becomes yyyy/MM/dd, plus HH:mm:ss when longer than 10
                        ' characters. A non-date hora_salida or hora_s drops its name. A failing
                        ' column adds a code 35 entry, but the row is still sent.
                        Try
590:                        colvalue1 = row.Item("column_name")
600:                        If row.Item("column_name").ToString = "id" Then
610:                            If datoscampos = String.Empty Then
620:                                datoscampos = "idreal"
630:
                                Else
640:                                datoscampos += "|idreal"
650:
                                End If
660:                            id = Convert.ToInt64(row2(row.Item("column_name").ToString).ToString)
670:
                            ElseIf row.Item("column_name").ToString = "idreal" Then
680:                            idreal = Convert.ToInt64(row2(row.Item("column_name").ToString).ToString)
690:
                            Else
700:                            If datoscampos = String.Empty Then
710:                                datoscampos = row.Item("column_name").ToString
720:
                                Else
730:                                datoscampos = datoscampos & "|" & row.Item("column_name").ToString
740:
                                End If
750:
                            End If
760:                        If row.Item("column_name").ToString <> "idreal" Then
770:                            If row.Item("data_type").ToString.ToLower = "bigint" Or row.Item("data_type").ToString.ToLower = "integer" Or row.Item("data_type").ToString.ToLower = "double precision" Then
780:                                If IsNumeric(row2(row.Item("column_name").ToString).ToString) Then
790:                                    datoscampos = datoscampos & "~~" & Convert.ToString(row2(row.Item("column_name").ToString), Globalization.CultureInfo.InvariantCulture)
800:
                                    Else
810:                                    datoscampos = datoscampos & "~~0"
820:
                                    End If
830:
                                Else
840:                                If IsNumeric(row2(row.Item("column_name").ToString).ToString) Then
850:                                    datoscampos = datoscampos & "~~" & Convert.ToString(row2(row.Item("column_name").ToString), Globalization.CultureInfo.InvariantCulture)
860:
                                    ElseIf IsDate(row2(row.Item("column_name").ToString).ToString) Then
870:                                    If row2(row.Item("column_name").ToString).ToString.Length > 10 Then
880:                                        datoscampos = datoscampos & "~~" & Convert.ToDateTime(row2(row.Item("column_name").ToString).ToString).ToString("yyyy/MM/dd HH:mm:ss")
890:
                                        Else
900:                                        datoscampos = datoscampos & "~~" & Convert.ToDateTime(row2(row.Item("column_name").ToString).ToString).ToString("yyyy/MM/dd")
910:
                                        End If
920:
                                    Else
930:                                    If row.Item("column_name").ToString = "hora_salida" Or row.Item("column_name").ToString = "hora_s" Then
940:                                        datoscampos = datoscampos.Replace("|" & row.Item("column_name").ToString, "")
950:
                                        Else
960:                                        datoscampos = datoscampos & "~~" & row2(row.Item("column_name").ToString).ToString
970:
                                        End If
980:
                                    End If
990:
                                End If
1000:
                            End If
1010:
                        Catch ex As Exception
1020:                       Dim msg1 As String = ""
1030:                       If colvalue1 Is Nothing Then
1040:                           colvalue1 = "Nothing"
1050:
                            End If
1060:                       msg1 = ex.Message
1070:                       fallo &= 35 & "~Error:Tablas Suerior Estructura:" & nombretabla & "Nombre Columna:" & colvalue1 & ":" & msg1 & "|"
1080:
                        End Try
1090:
                    Next
1100:               Dim urlText As String = ""
                    ' Query parameters are emp from mihal, tab, the row as data, dato1 the local
                    ' idreal, and dato2 the local id. idclientereal is the client's cloud id (0
                    ' outside facturacion and consumos), followed by cedula and local from
                    ' Id_del_Local.
                    Dim ds3 As String
1110:               If https Then
                        ' The two URLs differ only in scheme, chosen by the https flag.
                        ds3 = "https://" & link1.Trim & "/sincronizador1.php?id=insd&emp=" & ValorUrl(mihal) & "&tab=" & ValorUrl(nombretabla) & "&data=" & ValorUrl(datoscampos) & "&dato1=" & idreal & "&dato2=" & id & "&idclientereal=" & idclienteconectado & "&cedula=" & ValorUrl(idr) & "&local=" & ValorUrl(Id_del_Local)
                    Else
                        ds3 = "http://" & link1.Trim & "/sincronizador1.php?id=insd&emp=" & ValorUrl(mihal) & "&tab=" & ValorUrl(nombretabla) & "&data=" & ValorUrl(datoscampos) & "&dato1=" & idreal & "&dato2=" & id & "&idclientereal=" & idclienteconectado & "&cedula=" & ValorUrl(idr) & "&local=" & ValorUrl(Id_del_Local)
                    End If
                    ' ValorUrl has already changed "#" in each value. This pass covers the
                    ' unescaped parts, link1 and the numbers, since a "#" there would start a URL
                    ' fragment and cut off the query.
                    ds3 = ds3.Replace("#", "no")
1120:               Dim request1 As WebRequest = WebRequest.Create(ds3)
1130:               Dim response As WebResponse = request1.GetResponse()
1140:               Dim reader As New StreamReader(response.GetResponseStream())
1150:
                    ' Disposing the reader also closes the response stream. The worker thread
                    ' blocks on GetResponse until the server answers.
                    Using reader
1160:                   urlText = reader.ReadToEnd
1170:                   reader.Close()
1180:
                    End Using
1190:
                    ' Only a reply that parses as a positive Int64 is stored. "0" or a negative
                    ' reply leaves the row pending, and non-numeric text throws and is logged with
                    ' code 30 and the text. For example, reply "1234" for local id 7 runs "update
                    ' t set idreal=1234 where id=7;".
                    Try
1200:                   If Convert.ToInt64(urlText) > 0 Then
1210:                       actualizalocales = "update " & nombretabla & " set idreal=" & Convert.ToInt64(urlText) & " where id=" & id & ";"
1220:                       scuelta = cl.LimpiarNull(cadenaconexion.ToString, actualizalocales)
1230:                       If scuelta Then
1240:                           fallo = fallo & 50 & "~Actualizado registro " & (id.ToString & "...|")
1250:
                            Else
1260:                           fallo = fallo & 30 & "~Error en actualizar el registro " & (id.ToString & "...|")
1270:
                            End If
1280:
                        End If
1290:
                    Catch ex As Exception
1300:                   fallo = fallo & 30 & "~Error en actualizar el registro:" & urlText & "...|"
1310:
                    End Try
1320:
                Next
1330:
            End If
1340:
        Catch ex As Exception
1370:       fallo = fallo & 35 & "~Error:Tablas Superiores:" & nombretabla & ":" & ex.Message & "|"
1380:
        End Try
1390:   Return fallo
    End Function

    ''' <summary>
    ''' Convert.ToString turns Nothing into "". Then "#" becomes "no" and the rest is
    ''' percent-encoded, so "A#1 b" gives "Ano1%20b".
    ''' </summary>
    Private Shared Function ValorUrl(ByVal valor As Object) As String
        Return Uri.EscapeDataString(Convert.ToString(valor).Replace("#", "no"))
    End Function

End Class
End Namespace
