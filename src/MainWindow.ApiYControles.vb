' Fetches sync configuration from PHP endpoints on the configured server, fills in-memory lists
' with it, and drives the window's log panes and status indicators. ApiConf and Api each POST a
' form-encoded body and return the raw response text, or Nothing after logging the failure.
' ObtenerTablasSincAbajo and ObtenerTablasDatos turn that text into a DataSet through jsonadataset
' and read its first table. BgIdeal's progress and completion events feed agregarLineaIdeal, which
' appends colored paragraphs to log_Ideal. Copy buttons clone a log into log_clip, and left-shift
' tracking in two log boxes gates the SQL pane toggle and the encrypt action.
Imports C1.WPF.FlexGrid
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Errores
Imports Variables

Namespace Sincronizador
    Partial Public Class MainWindow
        Inherits Window

#Region "Metodos"

        ''' <summary>
        ''' Rebuilds ListaTablasSincAbajo from the nombre_tabla column of the first table returned
        ''' for request id 7 and the current numemp. The list is cleared before the loop, so a
        ''' failure after the clear leaves it empty or partly filled instead of keeping the old
        ''' names. An example is ApiConf returning Nothing after a network error. The exception is
        ''' logged and swallowed.
        ''' </summary>
        Private Sub ObtenerTablasSincAbajo()
10:
            Try
20:

                ' The body is the form pair list id=7&ne= followed by numemp, so numemp 12 sends
                ' id=7&ne=12.
                Dim jsonString As String = ApiConf("id=7&ne=" & numemp)
30:
                Dim dataset As DataSet = jsonadataset(jsonString)
40:
                ListaTablasSincAbajo.Clear()
50:
                ' Only Tables(0) is read. If the parsed JSON yields no tables, the index throws
                ' and the catch logs it.
                For Each x As DataRow In dataset.Tables(0).Rows
60:

                    ' A missing nombre_tabla column makes the DataRow indexer throw, which ends
                    ' the loop with the names read so far.
                    ListaTablasSincAbajo.Add(x("nombre_tabla"))
70:
                Next


80:
            Catch ex As Exception
90:
                mod_errores.SaveError("Sincronizador", "MainWindow", "ObtenerTablasSincAbajo", "Sub", "Nothing", Err().Erl, ex, "")
100:

            End Try

        End Sub


        ''' <summary>
        ''' Appends one EstructuraDatosBasicos per row returned for request id 4, taking Tabla as is
        ''' and splitting campos and tipo on commas. Unlike ObtenerTablasSincAbajo, it does not
        ''' clear ListaTablasDatos first, so each call adds the rows again after any existing
        ''' entries.
        ''' </summary>
        Private Sub ObtenerTablasDatos()
10:
            Try
20:

                Dim jsonString As String = ApiConf("id=4")
30:
                Dim dataset As DataSet = jsonadataset(jsonString)
40:

                For Each x As DataRow In dataset.Tables(0).Rows
50:
                    Dim newestr As New EstructuraDatosBasicos
60:
70:
80:
                    newestr.Tabla = x("tabla")
90:
                    ' Split always returns at least one element, so the real filtering is the
                    ' inner empty-string test. For example, "id,,nombre," yields four pieces and
                    ' only id and nombre are added. Campos and TipoDato are filtered
                    ' independently, so campos "a,b" with tipo "int,,text" gives Campos a,b and
                    ' TipoDato int,text.
                    Dim campos() As String = x("campos").ToString().Split(",")
100:
                    Dim tipo() As String = x("tipo").ToString().Split(",")
110:
                    If campos.Length > 0 Then
120:
                        For Each campo As String In campos
130:
                            If campo <> "" Then
140:
                                newestr.Campos.Add(campo)
150:
                            End If
160:
                        Next
170:
                    End If
180:
                    If tipo.Length > 0 Then
190:
                        For Each tip As String In tipo
200:
                            If tip <> "" Then
210:
                                newestr.TipoDato.Add(tip)
220:
                            End If
230:
                        Next
240:
                    End If
250:
                    ListaTablasDatos.Add(newestr)
260:
                Next
270:
            Catch ex As Exception
280:
                mod_errores.SaveError("Sincronizador", "MainWindow", "ObtenerTablasDatos", "Sub", "Nothing", Err().Erl, ex, "")
290:

            End Try

        End Sub
        ''' <summary>
        ''' Posts newPosData to apibaseideal.php on IPServer and returns the whole response body as
        ''' one string. It chooses https or http from mod_variables.https. Any exception is logged
        ''' under "AlritixNet" and turned into a Nothing return. That includes a failed connection
        ''' and the WebException that GetResponse raises for an error status. Callers such as the
        ''' two loaders above pass that Nothing straight to jsonadataset.
        ''' </summary>
        Private Function ApiConf(newPosData As String) As String
10:
            Try
20:
                Dim request As System.Net.WebRequest
                If mod_variables.https Then
60:

                    request = System.Net.WebRequest.Create("https://" & mod_variablesglobales.IPServer & "/apibaseideal.php?")
                Else
                    request = System.Net.WebRequest.Create("http://" & mod_variablesglobales.IPServer & "/apibaseideal.php?")
                End If

80:
                ' With POST and a form content type, the id and ne pairs travel in the request
                ' body rather than in the URL.
                request.Method = "POST"
90:
100:
110:
                ' ContentLength has to be the byte count, not the character count. In UTF-8 a
                ' non-ASCII character such as ñ takes two bytes.
                Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(newPosData)

120:
                request.ContentType = "application/x-www-form-urlencoded"
130:
                request.ContentLength = byteArray.Length
140:
                ' The body must be fully written and the request stream closed before GetResponse,
                ' because the declared ContentLength has to be met for the request to complete.
                Dim dataStream As IO.Stream = request.GetRequestStream()
150:
                dataStream.Write(byteArray, 0, byteArray.Length)
160:
                dataStream.Close()
170:
                Dim response As System.Net.WebResponse = request.GetResponse()
180:
                ' The cast to HttpWebResponse holds because both URLs built above use the http or
                ' https scheme.
                Console.WriteLine(CType(response, System.Net.HttpWebResponse).StatusDescription)
190:
                ' The same dataStream variable is reused for the response side once the request
                ' stream is closed.
                dataStream = response.GetResponseStream()
200:
                Dim reader As New IO.StreamReader(dataStream)
210:
                Dim responseFromServer As String = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Return responseFromServer
            Catch ex As Exception
230:
                mod_errores.SaveError("AlritixNet", "MainWindow", "ApiConf", "Function", "System.String", Err().Erl, ex, "")
240:
                Return Nothing
            End Try

        End Function
        ''' <summary>
        ''' Runs the same POST sequence as ApiConf against apiConfiguracion.php, with the same
        ''' logging and Nothing return on failure. No method shown here calls it.
        ''' </summary>
        Private Function Api(newPosData As String) As String
10:
            Try
                Dim request As System.Net.WebRequest
20:
                If mod_variables.https Then
                    request = System.Net.WebRequest.Create("https://" & mod_variablesglobales.IPServer & "/apiConfiguracion.php?")
                Else
                    request = System.Net.WebRequest.Create("http://" & mod_variablesglobales.IPServer & "/apiConfiguracion.php?")
                End If

30:
                request.Method = "POST"
40:
50:
60:
                Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(newPosData)
70:
                request.ContentType = "application/x-www-form-urlencoded"
80:
                request.ContentLength = byteArray.Length
90:
                Dim dataStream As IO.Stream = request.GetRequestStream()
100:
                dataStream.Write(byteArray, 0, byteArray.Length)
110:
                dataStream.Close()
120:
                Dim response As System.Net.WebResponse = request.GetResponse()
130:
                Console.WriteLine(CType(response, System.Net.HttpWebResponse).StatusDescription)
140:
                dataStream = response.GetResponseStream()
150:
                Dim reader As New IO.StreamReader(dataStream)
160:
                Dim responseFromServer As String = reader.ReadToEnd()
                reader.Close()
                response.Close()
                Return responseFromServer
            Catch ex As Exception
180:
                mod_errores.SaveError("AlritixNet", "MainWindow", "Api", "Function", "System.String", Err().Erl, ex, "")
190:
                Return Nothing
            End Try

        End Function

#End Region

#Region "Sub"

        ''' <summary>
        ''' ProgressPercentage carries an EstadoSincronizacion code rather than a percentage, since
        ''' agregarLineaIdeal uses it to choose colors. UserState carries the message to show.
        ''' </summary>
        Private Sub BgIdeal_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BgIdeal.ProgressChanged
            Try
10:
                ' The Object-to-message conversion is implicit. Any other UserState type throws
                ' InvalidCastException, which is logged, and no line is added.
                Dim lineaactual As MessageSincronizacionBaseIdeal = e.UserState

20:
                agregarLineaIdeal(lineaactual, e.ProgressPercentage)
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "BgIdeal_ProgressChanged", "Sub", "", Err().Erl.ToString, ex, "")
            End Try

        End Sub

        ''' <summary>
        ''' Runs whenever the worker ends and does not inspect e.Error or cancellation, so a failed
        ''' run is also rescheduled. It greys the Ideal indicator, starts TimerIdeal for four hours
        ''' and logs a Finalizado line.
        ''' </summary>
        Private Sub BgIdeal_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgIdeal.RunWorkerCompleted
            Try
10:
                Semaforo(Semaforos.Ideal, False)
20:
                ' The interval is reassigned on every completion before Start, so the next run is
                ' always four hours after the last one finished.
                TimerIdeal.Interval = TimeSpan.FromHours(4)
30:
                TimerIdeal.Start()
40:
                Dim Mensaje As New MessageSincronizacionBaseIdeal
50:
                ' The shown time comes from its own Now call in the current culture's format. A
                ' run finishing at 10:15 announces 14:15, matching the timer's due time to within
                ' the moments between the two calls.
                Mensaje.Mensaje = "Fin- Proxima Sincronizacion:" & Now.AddHours(4)
60:
                Mensaje.Tabla = ""
70:
                Mensaje.Estado = EstadoSincronizacion.Finalizado
80:
                agregarLineaIdeal(Mensaje, Mensaje.Estado)
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "BgIdeal_RunWorkerCompleted", "Sub", "", Err().Erl.ToString, ex, "")
            End Try

        End Sub

        ''' <summary>
        ''' Formats one log line, colors it by Estado and appends it to MyFlowIdeal, then scrolls
        ''' log_Ideal to the end. It touches UI elements, so it has to run on the window's thread,
        ''' as the BgIdeal event handlers do.
        ''' </summary>
        Private Sub agregarLineaIdeal(nuevalinea As MessageSincronizacionBaseIdeal, Estado As Integer)
            Try
10:
                ' The test runs before the line is added, so one document holds counters 0 through
                ' 2000, that is 2001 paragraphs. The next call then discards the whole document
                ' rather than trimming it, and numbering restarts at 0.
                If lineasIdeal > 2000 Then
20:
                    MyFlowIdeal = New System.Windows.Documents.FlowDocument()
30:
                    MyFlowIdeal.FlowDirection = System.Windows.FlowDirection.LeftToRight
40:
                    ' MyFlowIdeal is attached to log_Ideal here. That keeps the later Blocks.Add
                    ' on MyFlowIdeal and the caret move on log_Ideal.Document working on the same
                    ' document.
                    log_Ideal.Document = Me.MyFlowIdeal
50:
                    lineasIdeal = 0
60:
                End If

                Dim mytext As String
70:

80:
                ' VB string equality treats Nothing as equal to "", so a message whose Campo is
                ' Nothing also takes this branch. With a Campo, Tabla is left out of the text.
                If nuevalinea.Campo = "" Then
90:
                    ' Mensaje and Tabla are joined with no separator, so any spacing must already
                    ' be in Mensaje. The prefix is the counter before it is incremented, so the
                    ' first line of a fresh document starts with 0.
                    mytext = lineasIdeal.ToString + ":" + DateTime.Now.ToString + ": " + nuevalinea.Mensaje + nuevalinea.Tabla
100:
                Else
110:
                    mytext = lineasIdeal.ToString + ":" + DateTime.Now.ToString + ": " + nuevalinea.Mensaje + " Campo:" + nuevalinea.Campo
120:
                End If
130:

                Dim myparagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(mytext))
140:
                ' Black is the default text color. Only the dark backgrounds below switch it to
                ' white.
                myparagraph.Foreground = System.Windows.Media.Brushes.Black
150:
                ' The branches are checked in order, so a code in two branches takes the first
                ' one. DatoConfiguracionCorrecta always turns green, and the white branch below
                ' applies to EstructuraTablaCorrecta only.
                If Estado = EstadoSincronizacion.CampoNoExiste Or Estado = EstadoSincronizacion.Registro_Insertando Then
160:
                    myparagraph.Background = System.Windows.Media.Brushes.LightSalmon
170:
                ElseIf Estado = EstadoSincronizacion.TablaNoExiste Then
180:
                    myparagraph.Background = System.Windows.Media.Brushes.Orange
190:
                ElseIf Estado = EstadoSincronizacion.CamposCreados Or Estado = EstadoSincronizacion.ActualizacionDatoCorrecta Or Estado = EstadoSincronizacion.InsercionDeDatoCorrecta Or Estado = EstadoSincronizacion.REgistro_InsertadoCorrecatamenta Or Estado = EstadoSincronizacion.DatoConfiguracionCorrecta Then
200:
                    myparagraph.Background = System.Windows.Media.Brushes.Green
210:
                    myparagraph.Foreground = System.Windows.Media.Brushes.White
220:
                ElseIf Estado = EstadoSincronizacion.ErrorAlCrearCampos Or Estado = EstadoSincronizacion.ErrorAlActualizarDato Or Estado = EstadoSincronizacion.ErrorAlInsertarDato Or Estado = EstadoSincronizacion.Registro_ErrorAlInsertarCampoEnRegistro Or Estado = EstadoSincronizacion.DatoConfiguracionErrorAlCrearlo Then
230:
                    myparagraph.Background = System.Windows.Media.Brushes.Red
240:
                    myparagraph.Foreground = System.Windows.Media.Brushes.White
250:
                ElseIf Estado = EstadoSincronizacion.ErrorAlCrearTabla Or Estado = EstadoSincronizacion.DatoConfiguracionIncorrecta Then
260:
                    myparagraph.Background = System.Windows.Media.Brushes.DarkRed
270:
                    myparagraph.Foreground = System.Windows.Media.Brushes.White
280:
                ElseIf Estado = EstadoSincronizacion.TablaCreada Then
290:
                    myparagraph.Background = System.Windows.Media.Brushes.DarkGreen
300:
                    myparagraph.Foreground = System.Windows.Media.Brushes.White
310:
                ElseIf Estado = EstadoSincronizacion.Iniciado Then
320:
                    myparagraph.Background = System.Windows.Media.Brushes.LightSkyBlue
330:
                ElseIf Estado = EstadoSincronizacion.Finalizado Then
340:
                    myparagraph.Background = System.Windows.Media.Brushes.LightSkyBlue
350:
                ElseIf Estado = EstadoSincronizacion.AnalizandoEstructuraDeTabla Then
360:
                    myparagraph.Background = System.Windows.Media.Brushes.LemonChiffon
370:
                ElseIf Estado = EstadoSincronizacion.EstructuraTablaCorrecta Or Estado = EstadoSincronizacion.DatoConfiguracionCorrecta Then
380:
                    myparagraph.Background = System.Windows.Media.Brushes.White
390:
                ElseIf Estado = EstadoSincronizacion.EstructuraTablaIncorrecta Then
400:
                    myparagraph.Background = System.Windows.Media.Brushes.LightSalmon
410:
                Else
420:
                    myparagraph.Background = System.Windows.Media.Brushes.White
430:
                End If
440:

                ' The paragraph goes to the end of the document, and the caret and scroll moves
                ' then keep the newest line in view.
                Me.MyFlowIdeal.Blocks.Add(myparagraph)
450:
                log_Ideal.CaretPosition = log_Ideal.Document.ContentEnd
460:
                log_Ideal.ScrollToEnd()
470:
                ' The counter advances only when everything above succeeded. A line that failed to
                ' be added does not count toward the 2000 limit.
                lineasIdeal += 1
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "agregarLineaIdeal", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Turning an indicator on makes it dark green and visible. Turning it off only greys it
        ''' and leaves Visibility alone, so an indicator stays visible once it has been shown. A
        ''' Semaforos value without a Case changes nothing.
        ''' </summary>
        Private Sub Semaforo(NumSemaforo As Semaforos, encendido As Boolean)
10:
            Try
                Select Case NumSemaforo
                    Case Semaforos.Api
20:
                        If encendido Then
30:
                            Me.SemApi.Foreground = Brushes.DarkGreen
40:
                            Me.SemApi.Visibility = Windows.Visibility.Visible
50:
                        Else
60:
                            Me.SemApi.Foreground = Brushes.DarkGray
70:
                        End If
80:
                    Case Semaforos.Bajada
90:
                        If encendido Then
100:
                            Me.SemBaj.Foreground = Brushes.DarkGreen
110:
                            Me.SemBaj.Visibility = Windows.Visibility.Visible
120:
                        Else
130:
                            Me.SemBaj.Foreground = Brushes.DarkGray
140:
                        End If
150:
                    Case Semaforos.Ping
160:
                        If encendido Then
170:
                            Me.SemPing.Foreground = Brushes.DarkGreen
180:
                            Me.SemPing.Visibility = Windows.Visibility.Visible
190:
                        Else
200:
                            Me.SemPing.Foreground = Brushes.DarkGray
210:
                        End If
220:
                    Case Semaforos.Subida
230:
                        If encendido Then
240:
                            Me.SemSub.Foreground = Brushes.DarkGreen
250:
                            Me.SemSub.Visibility = Windows.Visibility.Visible
260:
                        Else
270:
                            Me.SemSub.Foreground = Brushes.DarkGray
280:
                        End If
290:
                    Case Semaforos.Ideal
300:
                        If encendido Then
310:
                            Me.SemIdeal.Foreground = Brushes.DarkGreen
320:
                            Me.SemIdeal.Visibility = Windows.Visibility.Visible
330:
                        Else
340:
                            Me.SemIdeal.Foreground = Brushes.DarkGray
350:
                        End If
360:
                End Select

            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "Semaforo", "Sub", "", Err().Erl.ToString, ex, "")
            End Try


        End Sub

        ''' <summary>
        ''' Copies the content of rich_txt_log into log_clip by saving it as XAML into a memory
        ''' stream and loading that into a new FlowDocument. The copy is separate, so log_clip does
        ''' not share the source box's document. Each click replaces MyFlowDocClipBoard, so only the
        ''' latest copy is kept.
        ''' </summary>
        Private Sub btnCopSub_Click(sender As Object, e As RoutedEventArgs) Handles btnCopSub.Click
            Try
10:
                Dim stream As New System.IO.MemoryStream()
20:
                Dim textRange As New System.Windows.Documents.TextRange(Me.rich_txt_log.Document.ContentStart, Me.rich_txt_log.Document.ContentEnd)
30:
                textRange.Save(stream, DataFormats.Xaml)
40:
                Me.MyFlowDocClipBoard = New FlowDocument
50:
                Dim textRange2 As New System.Windows.Documents.TextRange(Me.MyFlowDocClipBoard.ContentStart, Me.MyFlowDocClipBoard.ContentEnd)
60:
                Me.MyFlowDocClipBoard.FlowDirection = FlowDirection.LeftToRight
70:
                ' The stream is left at its end after Save. Without rewinding, Load would read
                ' nothing.
                stream.Position = 0
                textRange2.Load(stream, DataFormats.Xaml)
80:
                Me.log_clip.Document = Me.MyFlowDocClipBoard
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "btnCopSub_Click", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Same XAML round trip as btnCopSub_Click, with log_bajada as the source.
        ''' </summary>
        Private Sub btnCopBaj_Click(sender As Object, e As RoutedEventArgs) Handles btnCopBaj.Click
            Try
10:
                Dim stream As New System.IO.MemoryStream()
20:
                Dim textRange As New System.Windows.Documents.TextRange(Me.log_bajada.Document.ContentStart, Me.log_bajada.Document.ContentEnd)
30:
                textRange.Save(stream, DataFormats.Xaml)
40:
                Me.MyFlowDocClipBoard = New FlowDocument
50:
                Dim textRange2 As New System.Windows.Documents.TextRange(Me.MyFlowDocClipBoard.ContentStart, Me.MyFlowDocClipBoard.ContentEnd)
60:
                Me.MyFlowDocClipBoard.FlowDirection = FlowDirection.LeftToRight
70:
                stream.Position = 0
                textRange2.Load(stream, DataFormats.Xaml)
80:
                Me.log_clip.Document = Me.MyFlowDocClipBoard
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "btnCopBaj_Click", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Same XAML round trip as btnCopSub_Click, with log_api as the source.
        ''' </summary>
        Private Sub btnCopApi_Click(sender As Object, e As RoutedEventArgs) Handles btnCopApi.Click
            Try
10:
                Dim stream As New System.IO.MemoryStream()
20:
                Dim textRange As New System.Windows.Documents.TextRange(Me.log_api.Document.ContentStart, Me.log_api.Document.ContentEnd)
30:
                textRange.Save(stream, DataFormats.Xaml)
40:
                Me.MyFlowDocClipBoard = New FlowDocument
50:
                Dim textRange2 As New System.Windows.Documents.TextRange(Me.MyFlowDocClipBoard.ContentStart, Me.MyFlowDocClipBoard.ContentEnd)
60:
                Me.MyFlowDocClipBoard.FlowDirection = FlowDirection.LeftToRight
70:
                stream.Position = 0
                textRange2.Load(stream, DataFormats.Xaml)
80:
                Me.log_clip.Document = Me.MyFlowDocClipBoard
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "btnCopApi_Click", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Same XAML round trip as btnCopSub_Click, with log_Ideal as the source. It copies the
        ''' current document only, which holds lines written since the last 2001-line reset.
        ''' </summary>
        Private Sub btnCopIdeal_Click(sender As Object, e As RoutedEventArgs) Handles btnCopIdeal.Click
            Try
10:
                Dim stream As New System.IO.MemoryStream()
20:
                Dim textRange As New System.Windows.Documents.TextRange(Me.log_Ideal.Document.ContentStart, Me.log_Ideal.Document.ContentEnd)
30:
                textRange.Save(stream, DataFormats.Xaml)
40:
                Me.MyFlowDocClipBoard = New FlowDocument
50:
                Dim textRange2 As New System.Windows.Documents.TextRange(Me.MyFlowDocClipBoard.ContentStart, Me.MyFlowDocClipBoard.ContentEnd)
60:
                Me.MyFlowDocClipBoard.FlowDirection = FlowDirection.LeftToRight
70:
                stream.Position = 0
                textRange2.Load(stream, DataFormats.Xaml)
80:
                Me.log_clip.Document = Me.MyFlowDocClipBoard
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "btnCopIdeal_Click", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Calls SubirDatos only while BgSubir is idle. Otherwise it shows a message and does
        ''' nothing more.
        ''' </summary>
        Private Sub btnSincSub_Click(sender As Object, e As RoutedEventArgs) Handles btnSincSub.Click
            Try
10:
                If BgSubir.IsBusy Then
20:
                    MsgBox("Este momento esta subiendo los datos")
30:
                Else
40:
                    SubirDatos()
50:
                End If
            Catch ex As Exception
                mod_errores.SaveError("Sincronizador", "MainWindow", "btnSincSub_Click", "Sub", "", Err().Erl.ToString, ex, "")
            End Try
        End Sub

        ''' <summary>
        ''' Acts only while aplastado2 is set, meaning left shift was the last key pressed in
        ''' log_SQL and is still held. It reads all plain text in log_SQL, encrypts it and appends
        ''' the result as a new paragraph, so the original text stays above the output. It has no
        ''' Try block, so an exception from Encriptar is not sent to SaveError.
        ''' </summary>
        Private Sub btnSQL_Click(sender As Object, e As RoutedEventArgs) Handles btnSQL.Click

            If aplastado2 Then
                Dim textRange As New System.Windows.Documents.TextRange(Me.log_SQL.Document.ContentStart, Me.log_SQL.Document.ContentEnd)
                Dim textsave As String = textRange.Text
                Dim textencriptado As String
                textencriptado = mod_variablesglobales.Encriptar(textsave)


                Dim myparagraph As New System.Windows.Documents.Paragraph(New System.Windows.Documents.Run(textencriptado))

                Me.MyFlowSQL.Blocks.Add(myparagraph)
                log_SQL.CaretPosition = log_SQL.Document.ContentEnd
                log_SQL.ScrollToEnd()
            End If
        End Sub

        ''' <summary>
        ''' Toggles the SQL pane and its button only while Aplastado is set. log_api shrinks from
        ''' 220 to 120 to make room when the pane appears and grows back when it is hidden.
        ''' </summary>
        Private Sub Label1_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Label1.MouseDown
            If Aplastado Then
                If Me.log_SQL.Visibility = Windows.Visibility.Visible Then
                    Me.btnSQL.Visibility = Windows.Visibility.Collapsed
                    Me.log_SQL.Visibility = Windows.Visibility.Collapsed
                    Me.log_api.Height = 220
                Else
                    Me.btnSQL.Visibility = Windows.Visibility.Visible
                    Me.log_SQL.Visibility = Windows.Visibility.Visible
                    Me.log_api.Height = 120
                End If
            End If

        End Sub

        ''' <summary>
        ''' Any key other than left shift clears the flag, and any KeyUp clears it as well. The flag
        ''' is therefore true only while left shift is the latest key held down with log_api
        ''' focused.
        ''' </summary>
        Private Sub log_api_KeyDown(sender As Object, e As KeyEventArgs) Handles log_api.KeyDown
            If e.Key = Key.LeftShift Then
                Aplastado = True
            Else
                Aplastado = False
            End If
        End Sub

        Private Sub log_api_KeyUp(sender As Object, e As KeyEventArgs) Handles log_api.KeyUp
            Aplastado = False
        End Sub

        ''' <summary>
        ''' Mirrors the log_api handlers for log_SQL, driving aplastado2 with the same left-shift
        ''' rule.
        ''' </summary>
        Private Sub log_SQL_KeyDown(sender As Object, e As KeyEventArgs) Handles log_SQL.KeyDown
            If e.Key = Key.LeftShift Then
                aplastado2 = True
            Else
                aplastado2 = False
            End If
        End Sub

        Private Sub log_SQL_KeyUp(sender As Object, e As KeyEventArgs) Handles log_SQL.KeyUp
            aplastado2 = False
        End Sub

#End Region


    End Class
End Namespace
