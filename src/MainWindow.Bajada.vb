' Runs the download side of synchronization on the BgBajar BackgroundWorker and shows its progress
' in the window. sincronizadatosabajo raises the Bajada semaphore and starts the worker.
' BgBajar_DoWork asks the server which tables to bring down and runs SincronizaTablaAbajo for each
' one. It then sets anulada on the facturacion rows the server returns, through
' SincronizaTablaFacturacionAnulado. Results come back as "code~message|" strings whose numeric
' codes are passed as ReportProgress percentages, so BgBajar_ProgressChanged on the UI thread can
' redraw the table list in lstBajada and append colored lines through agregarlineaBajada.
' BgBajar_RunWorkerCompleted lowers the semaphore and restarts Timer1.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Newtonsoft.Json

Imports Npgsql

Imports System.ComponentModel
Imports System.Threading
Imports Errores
Imports Variables

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Runs on the worker thread, so it touches the window only through ReportProgress. CodError is
    ''' updated before each step so that the logged error code shows the last checkpoint reached
    ''' before an exception.
    ''' </summary>
    Private Sub BgBajar_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgBajar.DoWork
        Dim CodError As Integer
        Try
            CodError = 10
            BgBajar.ReportProgress(EstadoSubida.a_Incio, "Inicia Sincronizacion Local")

            CodError = 20
            ' An empty reply is treated as a deactivated terminal: the whole pass stops here, and
            ' neither the invoice phase nor the final f_Fin report runs.
            Dim retsuperior As String = ConectarrstrPrimeravezEmp("id=tablasporbajar&emp=" & mihal)
            CodError = 30
            If retsuperior = "" Then
                CodError = 40
                BgBajar.ReportProgress(50, "Terminal Desactivado:")
                CodError = 50
                Exit Sub
            End If
            CodError = 70
            ' A Nothing result skips the table loop but still continues to the invoice phase
            ' below.
            Dim datasetsuperior As DataSet = jsonadataset(retsuperior)
            CodError = 80
            If datasetsuperior Is Nothing Then
                CodError = 90
            Else
                CodError = 100
                If datasetsuperior.Tables.Count > 0 Then
                    CodError = 110
                    ' Column 1 of each row holds the table name, and every name gets a trailing
                    ' "|". For example, rows "clientes" and "productos" give
                    ' "clientes|productos|", which splits into a final empty entry that
                    ' ProgressChanged skips.
                    Dim listatablas As String = ""
                    CodError = 120
                    For Each dr As DataRow In datasetsuperior.Tables(0).Rows
                        CodError = 130
                        listatablas = listatablas & dr(1).ToString() & "|"
                        CodError = 140
                    Next
                    CodError = 150
                    ' This report has to come before any h_correcto_nombre_tabla report, because
                    ' ProgressChanged draws the table list from the txtLb it stores here.
                    BgBajar.ReportProgress(EstadoSubida.i_listado, listatablas)
                    CodError = 160
                    For Each dr As DataRow In datasetsuperior.Tables(0).Rows
                        CodError = 170
                        ' These two calls run again for every table, and link1 is checked right
                        ' after them, so each table decides on its own whether it can be
                        ' synchronized.
                        CargaHalSincronizacion()
                        CodError = 180
                        UbicarServidor()

                        CodError = 190
                        If link1 = "" Then
                            CodError = 200
                            BgBajar.ReportProgress(60, "Terminal Desactivado:" & dr(1).ToString())
                            CodError = 210
                        Else

                            CodError = 220
                            ' ProgressChanged splits this text on ":" and colors the list entry
                            ' green when it equals the part after the first colon, which here is
                            ' the table name.
                            BgBajar.ReportProgress(EstadoSubida.h_correcto_nombre_tabla, "Inicia Sincronizacion tabla Local:" & dr(1).ToString())
                            CodError = 230
                            Dim ret As String = SincronizaTablaAbajo(dr(1).ToString())

                            CodError = 240
                            ' A non-empty result ends with "|", and that last character is cut
                            ' off. An empty result stays empty, and splitting it gives one empty
                            ' entry that the Length check below skips.
                            If ret.Count > 0 Then
                                CodError = 250
                                ret = ret.Substring(0, ret.Length - 1)
                                CodError = 260
                            End If
                            CodError = 270
                            ' For example, "50~Registo actualizado Correctamente|30~Error en
                            ' actualizar el registro" gives two entries, reported with percentages
                            ' 50 and 30.
                            Dim list() As String = ret.Split("|")
                            CodError = 280
                            For Each s0 As String In list
                                CodError = 290
                                Dim item() As String = s0.Split("~")
                                CodError = 300
                                If item(0).Length > 0 Then
                                    CodError = 310
                                    ' The code text is implicitly converted to the Integer
                                    ' percentage. The message half, item(1), must exist, so every
                                    ' entry needs a "~".
                                    BgBajar.ReportProgress(item(0), item(1))
                                    CodError = 320
                                End If
                                CodError = 330
                            Next
                            CodError = 340
                            BgBajar.ReportProgress(EstadoSubida.e_TerminaProceso, "Finaliza Sincronizacion tabla Local:" & dr(1).ToString())
                            CodError = 350
                            ' Pauses LapsoEsperaEnSec seconds after each synchronized table.
                            ' Tables skipped because link1 is empty get no pause.
                            Thread.Sleep(1000 * LapsoEsperaEnSec)
                            CodError = 360
                        End If
                        CodError = 370
                    Next
                    CodError = 380
                End If
                CodError = 390
            End If
            CodError = 400

            ' Second phase, scoped to this local by adding Id_del_Local to the request.
            Dim retinf As String = ConectarrstrPrimeravezEmp("id=facturasanuladas&emp=" & mihal & "&loc=" & Id_del_Local)
            CodError = 410
            ' An empty reply exits before the f_Fin report, so the table list in the window is not
            ' reset.
            If retinf = "" Then
                CodError = 420
                BgBajar.ReportProgress(30, "Terminal Desactivado:")
                CodError = 430
                Exit Sub
            End If

            CodError = 450
            Dim datasetinf As DataSet = jsonadataset(retinf)
            CodError = 460
            If datasetinf Is Nothing Then
                CodError = 470
            Else
                CodError = 480
                If datasetinf.Tables.Count > 0 Then
                    CodError = 490
                    BgBajar.ReportProgress(EstadoSubida.h_correcto_nombre_tabla, "Inicia Sincronizacion Tabla Facturación")
                    CodError = 500
                    ' Only the first table of the reply is used. Its rows are the ones whose
                    ' facturacion records get anulada set.
                    Dim ret As String = SincronizaTablaFacturacionAnulado(datasetinf.Tables(0))
                    CodError = 510
                    If ret.Count > 0 Then
                        CodError = 520
                        ret = ret.Substring(0, ret.Length - 1)
                        CodError = 530
                    End If
                    ' Same "code~message|" decoding as the table loop above.
                    For Each s0 As String In ret.Split("|")
                        Dim item() As String = s0.Split("~")
                        If item(0).Length > 0 Then BgBajar.ReportProgress(item(0), item(1))
                    Next
                    CodError = 540
                    BgBajar.ReportProgress(EstadoSubida.e_TerminaProceso, "Finaliza Sincronizacion tabla Local Facturación")
                    CodError = 550
                End If
            End If
            CodError = 560
            BgBajar.ReportProgress(EstadoSubida.f_Fin, "Fin Sincronizacion Local")
        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "BgBajar_DoWork", "Sub", "", CodError.ToString(), ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the thread that called RunWorkerAsync, so it can update the window. The percentage
    ''' selects the action: i_listado and f_Fin replace the stored list, h_correcto_nombre_tabla
    ''' redraws it, and everything else only adds a log line.
    ''' </summary>
    Private Sub BgBajar_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BgBajar.ProgressChanged
        Dim CodError As Integer
        Try
            CodError = 10
            ' Height in pixels of each label in the table list.
            Dim altLista As Integer = 24
            CodError = 20
            ' Both states store the split text in txtLb and clear the list without logging. For
            ' f_Fin the text "Fin Sincronizacion Local" has no "|", so txtLb becomes that single
            ' line until the next i_listado.
            If e.ProgressPercentage = EstadoSubida.i_listado Or e.ProgressPercentage = EstadoSubida.f_Fin Then
                CodError = 30
                txtLb = Convert.ToString(e.UserState).Split("|")
                CodError = 40
                Me.lstBajada.Items.Clear()
                CodError = 50
            ElseIf e.ProgressPercentage = EstadoSubida.h_correcto_nombre_tabla Then
                CodError = 60
                Dim mensajeTabla As String = Convert.ToString(e.UserState)
                CodError = 70
                ' Index 1 of this split is the current table name. For "Inicia Sincronizacion
                ' Tabla Facturación" there is no ":", so the length check below leaves every entry
                ' gray.
                Dim txtLbMio As String() = mensajeTabla.Split(":")
                CodError = 80
                Me.lstBajada.Items.Clear()
                CodError = 90
                For Each lineatxt In txtLb
                    CodError = 100
                    If lineatxt.Trim().Length > 0 Then
                        CodError = 110
                        Dim item As New StackPanel()
                        CodError = 120
                        item.Orientation = Orientation.Horizontal
                        CodError = 130
                        Dim lbl1 As New Label()
                        CodError = 140
                        lbl1.Content = "●"
                        CodError = 150
                        lbl1.Height = altLista
                        CodError = 160
                        ' Exact, case-sensitive match between a stored table name and the name in
                        ' the message.
                        If txtLbMio.Length > 1 AndAlso lineatxt = txtLbMio(1) Then
                            CodError = 170
                            lbl1.Foreground = Brushes.Green
                            CodError = 180
                        Else
                            CodError = 190
                            lbl1.Foreground = Brushes.Gray
                            CodError = 200
                        End If
                        CodError = 210
                        Dim lbl2 As New Label()

                        CodError = 220
                        lbl2.Content = lineatxt

                        CodError = 230
                        lbl2.Height = altLista
                        CodError = 240
                        item.Children.Add(lbl1)
                        CodError = 250
                        item.Children.Add(lbl2)
                        CodError = 260
                        Me.lstBajada.Items.Add(item)
                        CodError = 270
                    End If
                    CodError = 280
                Next
                CodError = 290
                ' The message is logged after the list is redrawn, in the larger dark blue style.
                agregarlineaBajada(mensajeTabla, e.ProgressPercentage)
                CodError = 300
            Else
                CodError = 310
                ' All other codes, including the raw 30, 50 and 60 values, are passed as the
                ' state. Values that match no branch in agregarlineaBajada are drawn black on
                ' white.
                Dim mensaje As String = Convert.ToString(e.UserState)
                CodError = 320
                agregarlineaBajada(mensaje, e.ProgressPercentage)
                CodError = 330
            End If
        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "BgBajar_ProgressChanged", "Sub", "", CodError.ToString(), ex, "")

        End Try
    End Sub
    ''' <summary>
    ''' Runs after DoWork ends, whether it finished, exited early or caught an exception.
    ''' </summary>
    Private Sub BgBajar_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgBajar.RunWorkerCompleted
        Dim CodError As Integer

        Try
            CodError = 10

            ' Lowers the Bajada semaphore that sincronizadatosabajo raised before starting the
            ' worker.
            Semaforo(Semaforos.Bajada, False)

            CodError = 20
            Timer1.Start()

        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "BgBajar_RunWorkerCompleted", "Sub", "", CodError.ToString(), ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Must run on the UI thread, because it changes myFlowDocBajar and log_bajada. lineasBajada
    ''' counts lines in the current document.
    ''' </summary>
    Private Sub agregarlineaBajada(nuevalinea As String, Optional Estado As EstadoSubida = EstadoSubida.a_Incio)
        Dim CodError As Integer
        Try
            CodError = 10
            ' Once more than 1500 lines have been written, the log is replaced with a new empty
            ' FlowDocument and numbering starts again at 0. This keeps the log from growing
            ' without limit, but earlier lines are dropped.
            If lineasBajada > 1500 Then
                CodError = 20
                myFlowDocBajar = New System.Windows.Documents.FlowDocument()
                CodError = 30
                myFlowDocBajar.FlowDirection = System.Windows.FlowDirection.LeftToRight
                CodError = 40
                log_bajada.Document = myFlowDocBajar
                CodError = 50
                lineasBajada = 0
                CodError = 60
            End If
            CodError = 70
            ' The line reads as counter, colon, current time, the message, then "|" and the state
            ' value.
            Dim elemento As New Windows.Documents.Paragraph(New Windows.Documents.Run(lineasBajada.ToString() & ":" & System.DateTime.Now.ToString & ": " & nuevalinea & "|" & Estado))
            CodError = 80
            ' Only c_Problema (red text), d_Correcto (dark green), h_correcto_nombre_tabla (dark
            ' blue, size 16) and g_critico (white on red) differ from plain black on white.
            If Estado = EstadoSubida.a_Incio Then
                CodError = 90
                elemento.Foreground = Brushes.Black
                CodError = 100
                elemento.Background = Brushes.White
                CodError = 110
            ElseIf Estado = EstadoSubida.b_IniciaProceso Then
                CodError = 120
                elemento.Foreground = Brushes.Black
                CodError = 130
                elemento.Background = Brushes.White
                CodError = 140
            ElseIf Estado = EstadoSubida.c_Problema Then
                CodError = 150
                elemento.Foreground = Brushes.Red
                CodError = 160
                elemento.Background = Brushes.White
                CodError = 170
            ElseIf Estado = EstadoSubida.d_Correcto Then
                CodError = 180
                elemento.Foreground = Brushes.DarkGreen
                CodError = 190
                elemento.Background = Brushes.White
                CodError = 200
            ElseIf Estado = EstadoSubida.h_correcto_nombre_tabla Then
                CodError = 210
                elemento.Foreground = Brushes.DarkBlue
                CodError = 220
                elemento.FontSize = 16
                CodError = 230
                elemento.Background = Brushes.White
                CodError = 240
            ElseIf Estado = EstadoSubida.e_TerminaProceso Then
                CodError = 250
                elemento.Foreground = Brushes.Black
                CodError = 260
                elemento.Background = Brushes.White
                CodError = 270
            ElseIf Estado = EstadoSubida.f_Fin Then
                CodError = 280
                elemento.Foreground = Brushes.Black
                CodError = 290
                elemento.Background = Brushes.White
                CodError = 300
            ElseIf Estado = EstadoSubida.g_critico Then
                CodError = 310
                elemento.Foreground = Brushes.White
                CodError = 320
                elemento.Background = Brushes.Red
                CodError = 330
            Else
                CodError = 340
                elemento.Foreground = Brushes.Black
                CodError = 350
                elemento.Background = Brushes.White
                CodError = 360
            End If

            CodError = 370
            ' Moves the caret to the end and scrolls, so the newest line stays visible.
            myFlowDocBajar.Blocks.Add(elemento)
            CodError = 380
            log_bajada.CaretPosition = log_bajada.Document.ContentEnd
            CodError = 390
            log_bajada.ScrollToEnd()
            CodError = 400
            ' Counted only after a successful add, so a line that failed does not advance the
            ' reset threshold.
            lineasBajada += 1
        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "agregarlineaBajada", "Sub", "", CodError.ToString(), ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while a pass is already running, because RunWorkerAsync throws on a busy
    ''' worker.
    ''' </summary>
    Private Sub sincronizadatosabajo()
        Dim CodError As Integer
        Try
            CodError = 10

            If BgBajar.IsBusy <> True Then
                CodError = 20

                ' ReportProgress throws unless this is enabled, and DoWork reports from its first
                ' line.
                BgBajar.WorkerReportsProgress = True
                CodError = 30

                ' Raised before the worker starts, and lowered only in BgBajar_RunWorkerCompleted.
                Semaforo(Semaforos.Bajada, True)

                CodError = 40
                BgBajar.RunWorkerAsync()
                CodError = 50
            End If
        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "sincronizadatosabajo", "Sub", "", CodError.ToString(), ex, "")

        End Try
    End Sub

    ''' <summary>
    ''' Each row gives an idreal in column 0 and an id_locales in column 1. The result is a
    ''' "code~message|" string: 50 for each updated row, 30 for each failed update, and 35 with the
    ''' exception text if an error stops the loop.
    ''' </summary>
    Private Function SincronizaTablaFacturacionAnulado(tablas As DataTable) As String
        Dim CodError As Integer

        Try
            CodError = 10
            Dim mistring As String = ""
            CodError = 20
            Try
                CodError = 30
                Dim msg As String = ""
                CodError = 40
                Dim idreal As String = ""
                CodError = 50
                Dim actualizado As String = "0"
                CodError = 60
                Dim conn As Cls_Conexion = New Cls_Conexion
                CodError = 70
                For Each registroinf As DataRow In tablas.Rows
                    CodError = 80
                    ' Single quotes in both values are doubled so that they stay inside the SQL
                    ' string literals.
                    msg = "update facturacion set anulada=true where idreal='" & registroinf(0).ToString().Replace("'", "''") & "' and id_locales='" & registroinf(1).ToString().Replace("'", "''") & "'"
                    CodError = 90
                    idreal = registroinf(0)

                    CodError = 100
                    ' The server is told about a row only when the local update succeeded. A
                    ' failed update adds code 30 and moves on to the next row.
                    If conn.LimpiarNull(cadenaconexion.ToString, msg) Then
                        CodError = 120
                        mistring = mistring & 50 & "~Registo actualizado Correctamente|"
                        CodError = 130
                        'Comprueba si esta activado el protocolo http o https
                        Dim tmp As String = ""
                        CodError = 140
                        ' The https flag chooses the scheme. The server call carries the same
                        ' idreal, the facturacion table name, mihal and Id_del_Local.
                        Dim http As String = If(https, "https://", "http://")
                        Dim url As String = http & link1.Trim() & "/sincronizador1.php?id=actada&emp=" & mihal & "&reg=" & idreal & "&tab=facturacion&local=" & Id_del_Local
                        CodError = 150
                        Dim tmprequest As WebRequest = WebRequest.Create(url)
                        CodError = 160
                        Dim tmpresponse As WebResponse = tmprequest.GetResponse
                        CodError = 170
                        ' The response body is read to the end, and the reader is closed by Using.
                        Dim tmpdatastream As System.IO.StreamReader = New System.IO.StreamReader(tmpresponse.GetResponseStream)
                        CodError = 180
                        Using tmpdatastream
                            CodError = 190
                            tmp = tmpdatastream.ReadToEnd
                            CodError = 200
                            tmpdatastream.Close()
                            CodError = 210
                        End Using
                        CodError = 220
                    Else
                        CodError = 230
                        ' Code 30 is later drawn in the log with the default black-on-white style.
                        mistring = mistring & 30 & "~Error en actualizar el registro |"
                        CodError = 240
                    End If
                    CodError = 250
                Next
                CodError = 260
            Catch ex As Exception
                'Cuando el Gestor Requiera el Log del Error

                CodError = 270
                ' Any exception, whether from the database or the web call, ends the loop. Rows
                ' already processed keep their entries, and the rows after the failing one are not
                ' touched.
                Dim errstr As String = ""
                CodError = 280
                errstr = ex.Message
                CodError = 290
                mistring = mistring & 35 & "~Error:Tablas Inferiores:facturacion:" & errstr & "|"
                CodError = 300
            Finally
                CodError = 310
            End Try
            CodError = 320
            ' If this function returns Nothing from its outer catch, the caller in DoWork gets no
            ' entries to report.
            Return mistring
        Catch ex As Exception
            'Cuando el Gestor Requiera el Log del Error

            SaveError("Sincronizador", "MainWindow", "SincronizaTablaFacturacionAnulado", "Function", "System.String", CodError.ToString(), ex, "")

            'Retorna el valor por defecto en caso de haber error 
            Return Nothing

        End Try
    End Function
End Class
End Namespace
