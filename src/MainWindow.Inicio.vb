' Starts up the synchronizer window and drives its recurring work. On load it reads XML settings
' files from the application folder into shared globals and the connection fields, connects, loads
' the table lists, starts the timers and hides the window a moment later. Timer1 and Timer2 run
' the upward and downward sync and stop themselves before each run; TimerApi and TimerPing start
' background workers only when those are idle. BgSubir_DoWork runs on a worker thread, asks the
' web side which tables to sync and turns each table's result string into progress reports. The
' text box handlers keep cadenaconexion in step with the last non-blank values typed.
Imports System
Imports System.Data
Imports System.IO
Imports System.Data.OleDb
Imports Errores.mod_errores
Imports System.Net.Sockets
Imports Variables.mod_variablesglobales
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Threading
Imports System.Net


Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Reads the server path from wingenser.xml into both IPServer and link1 and shows it in the
    ''' title. If the file is absent, nothing changes; if the node is missing, n is Nothing,
    ''' InnerText throws, and the error is only logged.
    ''' </summary>
    Public Sub cargawingenser()

10:     Try
20:         Dim mixmldoc As New Xml.XmlDocument
            ' Stays Nothing when SelectSingleNode finds no match, which is the failure case
            ' handled by the Catch.
            Dim n As Xml.XmlNode
30:         Dim ruta As String = AppDomain.CurrentDomain.BaseDirectory & "wingenser.xml"

40:         If File.Exists(ruta) Then

50:             mixmldoc.Load(ruta)


60:             n = mixmldoc.SelectSingleNode("/alritix/Valores/ruta")
70:             IPServer = n.InnerText

80:             link1 = n.InnerText
90:             Me.Title = "Sincronizador Alritix 3.0 -" & link1

100:        End If
110:    Catch ex As Exception
120:        SaveError("AlritixNet", "MainWindow", "cargawingenser", "Sub", "", Err.Erl, ex, "")
130:    End Try
    End Sub

    ''' <summary>
    ''' The password goes into cadenaconexion, the connection the whole window uses.
    ''' </summary>
    Private Sub CargarVariablesServicios()

        ' A missing servicio.xml gives a message box, not an exception; a missing p node throws
        ' and is logged instead.
        Try
            Dim ruta As String
            Dim mixmldoc As Xml.XmlDocument
            Dim n As Xml.XmlNode
            ' Loaded calls this before filling txt_password from sincronizargen.xml, so a
            ' non-blank saved password later replaces this value through
            ' txt_password_PasswordChanged.
            Dim pass As String

10:         If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "servicio.xml") Then
20:             mixmldoc = New Xml.XmlDocument
30:             ruta = AppDomain.CurrentDomain.BaseDirectory & "servicio.xml"
40:             mixmldoc.Load(ruta)
50:             n = mixmldoc.SelectSingleNode("/alritix/Valores/p")
60:             pass = n.InnerText

70:             cadenaconexion.PassPostgres = pass
80:         Else
90:             MsgBox("No se puede encontra el archivo servicios,Verifique la exitencia de ese archivo", MsgBoxStyle.Critical)
100:        End If

        Catch ex As Exception
            ' Err.Erl passes the last numeric label reached, so the log shows which step failed.
            SaveError("Sincronizador", "MainWindow", "CargarVariablesServicios", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the SSL policy check reported no errors of any kind.
    ''' </summary>
    Private Function validarCertificado(ByVal sender As Object,
                 ByVal certificado As System.Security.Cryptography.X509Certificates.X509Certificate,
                 ByVal cadena As System.Security.Cryptography.X509Certificates.X509Chain,
                 ByVal sslErrores As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslErrores = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Sets the timer intervals and wiring before Loaded starts any timer. Timer1, Timer2 and
    ''' Timer3 get their handlers here with AddHandler; TimerApi and TimerPing are bound through
    ''' Handles clauses instead.
    ''' </summary>
    Private Sub MainWindow_Initialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Initialized
        Try
10:         Xceed.Zip.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"
20:         Xceed.Ftp.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"

30:         Timer1.Interval = TimeSpan.FromSeconds(10)
40:         Timer2.Interval = TimeSpan.FromSeconds(10)
50:         Timer3.Interval = TimeSpan.FromMilliseconds(100)


60:         TimerApi.Interval = TimeSpan.FromSeconds(30)
70:         TimerPing.Interval = TimeSpan.FromMinutes(1)
80:         TimerIdeal.Interval = TimeSpan.FromMilliseconds(100)
            ' Registered on ServicePointManager, so the callback applies to every HTTPS request
            ' the process makes through that stack, not only those of this window.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New Net.Security.RemoteCertificateValidationCallback(AddressOf validarCertificado)

90:         AddHandler Timer1.Tick, AddressOf Timer1_Tick
100:        AddHandler Timer2.Tick, AddressOf Timer2_Tick
110:        AddHandler Timer3.Tick, AddressOf Timer3_Tick
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "MainWindow_Initialized", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The start: shows the logs, loads the settings files and the saved connection, fills the
    ''' table lists, starts the cycles and the backup schedule, then hides to the tray.
    ''' </summary>
    Private Sub MainWindow_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Setting the three text fields from sincronizargen.xml fires their change handlers, which
        ' copy the values into cadenaconexion, so the direct call to btn_conectar_Click_1 connects
        ' with the saved settings.
        Try
10:         rich_txt_log.Document = myFlowDoc
20:         log_bajada.Document = myFlowDocBajar
30:         log_api.Document = myFlowAPI
40:         log_SQL.Document = MyFlowSQL
50:         log_Ideal.Document = MyFlowIdeal
60:         cargawingenser()
70:         CargarVariablesServicios()
80:         Dim rutaGen As String = AppDomain.CurrentDomain.BaseDirectory & "sincronizargen.xml"
90:         If File.Exists(rutaGen) Then
100:            Dim xmlGen As New Xml.XmlDocument
110:            xmlGen.Load(rutaGen)
120:            txt_servidor.Text = xmlGen.SelectSingleNode("/alritix/Valores/ruta").InnerText
130:            txt_password.Password = xmlGen.SelectSingleNode("/alritix/Valores/pass").InnerText
140:            txt_base.Text = xmlGen.SelectSingleNode("/alritix/Valores/base").InnerText
150:            btn_conectar_Click_1(btn_conectar, e)
            End If
160:        CargaHalSincronizacion()
            ' Has its own Try so a failure while listing these tables is logged and the rest of
            ' the start-up still runs; Timer2 is not started here, only by btn_sincro.
            Try
170:            ObtenerTablasExistentesAbajo()
            Catch ex As Exception
                SaveError("Sincronizador", "MainWindow", "MainWindow_Loaded", "Sub", "", Err.Erl.ToString, ex, "")
            End Try
180:        ObtenerTablasSoloArriba()
190:        ObtenerTablasDatos()
200:        ObtenerTablasSincAbajo()
210:        Timer1.Start()
220:        TimerApi.Start()
230:        TimerPing.Start()
240:        TimerIdeal.Start()
250:        SincronizadorDeBackUp()
260:        minimiza()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "MainWindow_Loaded", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads mihal, mihalemp, numemp and Id_del_Local from the sincronizar table. Each row
    ''' overwrites the previous one, so with two rows the second row's values remain. A non-numeric
    ''' id_locales makes CInt throw, leaving the loop partway. It is also called from BgSubir_DoWork
    ''' on its worker thread.
    ''' </summary>
    Public Sub CargaHalSincronizacion()

        ' When the stored halemp differs from mitarjetamadre it is cleared, so later code sees an
        ' empty mihalemp rather than a value for another board; this check runs even if the query
        ' returned no tables.
        Try
10:         Dim mycontrol As New Cls_Conexion

30:         Dim sqlstr As String

40:         sqlstr = "select hal, halemp,numemp,id_locales from sincronizar"
50:         Dim dato1 As DataSet
60:         dato1 = mycontrol.Ds(cadenaconexion.ToString, sqlstr, "hal")
70:         If dato1 IsNot Nothing Then
80:             If dato1.Tables.Count > 0 Then
100:                For Each row As DataRow In dato1.Tables(0).Rows
110:                    mihal = row("hal").ToString()
120:                    mihalemp = row("halemp").ToString()
130:                    numemp = row("numemp").ToString()
140:                    Id_del_Local = CInt(row("id_locales").ToString())
150:                Next
160:            End If

170:            If mitarjetamadre <> mihalemp Then
180:                mihalemp = ""
190:            End If
200:        End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "CargaHalSincronizacion", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

#Region "Timers Appi y Ping y ideal"

#End Region

    ''' <summary>
    ''' Clears and unlocks the connection fields for a new entry. Blank values are ignored by the
    ''' change handlers, so cadenaconexion keeps its old values until something non-blank is typed.
    ''' </summary>
    Private Sub btn_cambiarruta_Click_1(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles btn_cambiarruta.Click

        Try
10:         txt_password.IsEnabled = True
20:         txt_servidor.IsEnabled = True
30:         txt_base.IsEnabled = True
40:         txt_password.Password = ""
50:         txt_servidor.Text = ""
60:         txt_base.Text = ""
70:         btn_guardar.IsEnabled = True

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_cambiarruta_Click_1", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Called both by the button and directly from Loaded. Only when all three fields are blank
    ''' does it skip the attempt and unlock the fields; otherwise it connects with cadenaconexion,
    ''' which holds the last non-blank values, not necessarily what each field shows now.
    ''' </summary>
    Private Sub btn_conectar_Click_1(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles btn_conectar.Click

        Dim mycontrol As Cls_Conexion


        Try
            ' True when Conectarse succeeds; on success the fields lock and upward sync is
            ' enabled, on failure both sync buttons are disabled.
            Dim conex As Boolean

10:         If txt_servidor.Text.Trim() = String.Empty AndAlso _
               txt_password.Password.Trim = String.Empty AndAlso _
               txt_base.Text.Trim() = String.Empty Then

20:             txt_password.IsEnabled = True
30:             txt_servidor.IsEnabled = True
40:             txt_base.IsEnabled = True
50:             btn_guardar.IsEnabled = True
60:             btn_sincronizar.IsEnabled = False
70:             btn_sincro.IsEnabled = True
80:         Else
90:             mycontrol = New Cls_Conexion
100:            conex = mycontrol.Conectarse(cadenaconexion.ToString)
110:            If conex Then
120:                txt_password.IsEnabled = False
130:                txt_servidor.IsEnabled = False
140:                txt_base.IsEnabled = False
150:                btn_guardar.IsEnabled = False
160:                btn_sincronizar.IsEnabled = True
170:                btn_sincro.IsEnabled = True
180:                agregarlinea("Conexión realizada con éxito", 0)
190:            Else
200:                txt_password.IsEnabled = True
210:                txt_servidor.IsEnabled = True
220:                txt_base.IsEnabled = True
230:                btn_guardar.IsEnabled = True
240:                btn_sincronizar.IsEnabled = False
250:                btn_sincro.IsEnabled = False
260:                agregarlinea("Sin Conexión", 0)
270:            End If

280:        End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_conectar_Click_1", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub


    ''' <summary>
    ''' Blank text leaves HostPostgres at its previous value; the same rule holds for the database
    ''' and password handlers below.
    ''' </summary>
    Private Sub txt_servidor_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txt_servidor.TextChanged
        Try
10:         If Not txt_servidor.Text.Trim() = String.Empty Then
20:             cadenaconexion.HostPostgres = txt_servidor.Text
30:         End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "txt_servidor_TextChanged", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub
    Private Sub txt_base_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txt_base.TextChanged
        Try
10:         If Not txt_base.Text.Trim() = String.Empty Then
20:             cadenaconexion.DataBasePostgres = txt_base.Text
30:         End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "txt_base_TextChanged", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub
    Private Sub txt_password_PasswordChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles txt_password.PasswordChanged
        Try
10:         If Not txt_password.Password.Trim() = String.Empty Then
20:             cadenaconexion.PassPostgres = txt_password.Password
30:         End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "txt_password_PasswordChanged", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Defers hiding by starting the 100 ms Timer3, so Hide runs after Loaded has finished rather
    ''' than inside it. Returns "OK", or Nothing if starting the timer throws.
    ''' </summary>
    Private Function minimiza() As String
        Try
10:         Timer3.Start()

20:         Return "OK"

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "minimiza", "Function", "System.String", Err.Erl.ToString, ex, "")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts the periodic downward cycle and also runs one downward sync at once, resetting its
    ''' counter to 0 first.
    ''' </summary>
    Private Sub btn_sincro_Click(ByVal sender As System.Object, _
                                 ByVal e As System.Windows.RoutedEventArgs) Handles btn_sincro.Click
        Try
10:         Timer2.Start()

20:         minutox = 0

30:         sincronizadatosabajo()

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_sincro_Click", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites sincronizargen.xml with the trimmed field values in the layout Loaded reads back.
    ''' It deletes the old file first and locks the fields, but it does not reconnect.
    ''' </summary>
    Private Sub btn_guardar_Click(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles btn_guardar.Click
        Try
10:         Dim direct As String = AppDomain.CurrentDomain.BaseDirectory & "\sincronizargen.xml"
20:         If File.Exists(direct) Then
30:             File.Delete(direct)
40:         End If
50:         Dim wr As New StreamWriter(direct)
60:         wr.WriteLine("<alritix>")

70:         wr.WriteLine("<Valores>")

80:         wr.WriteLine("<ruta>" & txt_servidor.Text.Trim() & "</ruta>")
90:         wr.WriteLine("<pass>" & txt_password.Password.Trim() & "</pass>")
100:        wr.WriteLine("<base>" & txt_base.Text.Trim() & "</base>")

110:        wr.WriteLine("</Valores>")

120:        wr.WriteLine("</alritix>")

130:        wr.Close()

140:        MessageBox.Show("Datos Guardados con éxito")
150:        txt_base.IsEnabled = False
160:        txt_password.IsEnabled = False
170:        txt_servidor.IsEnabled = False

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_guardar_Click", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Stops Timer1 before the manual upward sync so a tick cannot start a second run during it.
    ''' </summary>
    Private Sub btn_sincronizar_Click(ByVal sender As System.Object, _
        ByVal e As System.Windows.RoutedEventArgs) Handles btn_sincronizar.Click
        Try
10:         Timer1.Stop()
20:         minuto = 0
30:         sincronizadatos()

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_sincronizar_Click", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
10:         SubirDatos()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Timer1_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' minuto counts ticks and wraps at 25: after the 24th tick it is 24, and the 25th sets it back
    ''' to 0. Timer1 is stopped before sincronizadatos, so the next 10-second cycle only happens
    ''' once something restarts Timer1.
    ''' </summary>
    Private Sub SubirDatos()

        Try
10:         agregarlinea("subida datos", 0)

20:         minuto = minuto + 1
30:         If minuto = 25 Then
40:             minuto = 0
50:         End If
60:         Timer1.Stop()
70:         sincronizadatos()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "SubirDatos", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as SubirDatos for the downward direction, with minutox wrapping to 0 on its
    ''' 40th increment.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
10:         minutox = minutox + 1
20:         If minutox = 40 Then
30:             minutox = 0
40:         End If
50:         Timer2.Stop()
60:         sincronizadatosabajo()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Timer2_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' One-shot: hides the window and stops itself, so it fires once per minimiza call.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
10:         Hide()
20:         Timer3.Stop()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Timer3_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The IsBusy check keeps a second worker run from starting. The timer is stopped before the
    ''' worker starts, and Semaforo is set for Api at the same point, so neither fires again during
    ''' the run.
    ''' </summary>
    Private Sub TimerApi_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerApi.Tick

        Try
10:         If Not BgAPI.IsBusy Then

20:             agregarlineaAPI("Inicio API", 0)

30:             TimerApi.Stop()
40:             BgAPI.WorkerReportsProgress = True
50:             Semaforo(Semaforos.Api, True)
60:             BgAPI.RunWorkerAsync()

70:         End If


        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "TimerApi_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same guard and stop-then-run order as TimerApi_Tick, for the ping worker and its own
    ''' semaphore.
    ''' </summary>
    Private Sub TimerPing_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerPing.Tick

        Try
10:         If Not BgPing.IsBusy Then
20:             agregarlineaAPI("Inicio API", 0)
30:             TimerPing.Stop()
40:             Semaforo(Semaforos.Ping, True)
50:             BgPing.RunWorkerAsync()
60:         End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "TimerPing_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub


    ''' <summary>
    ''' Runs on the BackgroundWorker thread and talks to the UI only through ReportProgress. An
    ''' empty reply to the first request ends the run after reporting 50. Otherwise the reply's
    ''' first table lists the tables to sync, with their names in column 1, e.g. "clientes|ventas|"
    ''' in the i_listado report. Each listed table reloads the sincronizar values and the server,
    ''' then reports 60 and is skipped if link1 is empty.
    ''' </summary>
    Private Sub BgSubir_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BgSubir.DoWork
        ' sincronizatabla returns "code~message|" entries: "10~Leyendo|20~Enviando|" loses its
        ' last character, splits into two entries and reports (10, "Leyendo") then (20,
        ' "Enviando"). An empty result splits to one empty entry, which the length check skips.
        ' Between tables the worker sleeps LapsoEsperaEnSec seconds.
        Try
10:         BgSubir.ReportProgress(EstadoSubida.a_Incio, "Inicia Sincronizacion WEB")
            'Identificar si el terminal existe y esta activo
20:         Dim resultado As String = conectarrstrprimeravez("id=actualizar&emp=" + mihal)

30:         If resultado = "" Then
40:             BgSubir.ReportProgress(50, "Terminal Desactivado:")
50:             Return
            End If
            'Convierte la cadena en un DataSet

70:         Dim ds As DataSet = jsonadataset(resultado)

            'Toma los valores del DataSet
80:         If ds.Tables.Count > 0 Then
90:             Dim cadena As String = ""
100:            For Each ROW As DataRow In ds.Tables(0).Rows
110:                cadena = cadena & ROW.Item(1).ToString() & "|"
120:            Next
130:            BgSubir.ReportProgress(EstadoSubida.i_listado, cadena)
140:            For Each Row As DataRow In ds.Tables(0).Rows
150:                CargaHalSincronizacion()
160:                UbicarServidor()
170:                If link1 = "" Then
180:                    BgSubir.ReportProgress(60, "Terminal Desactivado:" & Row.Item(1).ToString())
190:                Else

200:                    BgSubir.ReportProgress(EstadoSubida.b_IniciaProceso, "Inicia Sincronizacion tabla WEB:" & Row.Item(1).ToString())
210:                    Dim cadenasincronizar As String = sincronizatabla(Row.Item(1).ToString())
220:                    If cadenasincronizar.Count > 0 Then
230:                        cadenasincronizar = cadenasincronizar.Substring(0, cadenasincronizar.Length - 1)
240:                    End If
250:                    Dim codigo As String() = cadenasincronizar.Split("|"c)
260:                    For Each cod As String In codigo
270:                        Dim avancecadena() As String = cod.Split("~"c)
280:                        If avancecadena(0).Length > 0 Then
290:                            BgSubir.ReportProgress(CInt(avancecadena(0)), avancecadena(1))
300:                        End If
310:                    Next
320:                    BgSubir.ReportProgress(EstadoSubida.e_TerminaProceso, "Finaliza Sincronizacion tabla WEB:" & Row.Item(1).ToString())
330:                    Thread.Sleep(1000 * LapsoEsperaEnSec)
340:                End If
350:            Next
360:        End If

370:        BgSubir.ReportProgress(EstadoSubida.f_Fin, "Fin Sincronizacion WEB")
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgSubir_DoWork", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

End Class

End Namespace
