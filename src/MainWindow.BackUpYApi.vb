' Backs up the PostgreSQL base named in cadenaconexion on a schedule and polls a remote service
' for commands. SincronizadorDeBackUp arms TimerBackUp from the date in hora.bkup. Each tick
' starts BgBackUp, whose worker finds pg_dump, writes crbk.bat and runs it through procBackUp;
' procBackUp_Exited then zips, prunes and uploads the dump. BgBackUp_RunWorkerCompleted stores the
' new date in hora.bkup and rearms the timer. BgAPI checks three command kinds in turn, and its
' completion rearms TimerApi. PG_DumpExePath must run before CrearBatBackUpBase, because the batch
' embeds strPG_dumpPath.
Imports System.IO.Compression
Imports Npgsql
Imports System.IO
Imports System.Text
Imports C1.WPF
Imports Newtonsoft.Json
Imports Xceed.Ftp
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports Hardcodet.Wpf.TaskbarNotification
Imports System.ComponentModel
Imports System.Threading
Imports Errores
Imports Variables
Imports C1.Util

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variables Globales"
#End Region

#Region "Sincronizador De BackUp"

    ''' <summary>
    ''' Builds today's window from backup_hora_inicio to backup_hora_fin (hii to hif) and takes the
    ''' last line of hora.bkup as the date of the last copy. It then arms TimerBackUp for the hours
    ''' still owed, but only when that date falls inside today's window. When hora.bkup is missing,
    ''' the file is seeded with a date backup_horas plus one minute in the past, so a copy is
    ''' already overdue. Any exception, such as a line that does not convert to Date, ends the
    ''' method with the timer untouched.
    ''' </summary>
    Private Sub SincronizadorDeBackUp()
        ' Worked cases with backup_horas = 6: a last copy 3.5 hours ago leaves 2.5 hours, so the
        ' interval is 2.5 h. A copy 7 hours ago leaves -1, so the backup runs after 30 seconds. A
        ' last copy dated in the future leaves more than 6 hours, and the interval is capped at 6
        ' h.
        Dim fecha_ultima_copia As Date
10:     Try
20:         Dim hora_inicio As String = Now.ToString("yyyy-MM-dd") & " " & backup_hora_inicio.Hours.ToString("00") & ":" & backup_hora_inicio.Minutes.ToString("00") & ":" & backup_hora_inicio.Seconds.ToString("00")
30:         Dim hii As Date = hora_inicio
40:         Dim hora_fin As String = Now.ToString("yyyy-MM-dd") & " " & backup_hora_fin.Hours.ToString("00") & ":" & backup_hora_fin.Minutes.ToString("00") & ":" & backup_hora_fin.Seconds.ToString("00")
50:         Dim hif As Date = hora_fin
60:         Dim horaActual = Now
70:
80:         Dim sArchivoTxt As String = Environment.CurrentDirectory + "\hora.bkup"
90:         If File.Exists(sArchivoTxt) Then
100:            Dim lector As System.IO.TextReader
110:            lector = New StreamReader(sArchivoTxt)
120:            Do Until Not True
130:                Dim linea_hora As String = lector.ReadLine()
140:                If linea_hora Is Nothing Then
150:                    Exit Do
                    End If
170:                fecha_ultima_copia = linea_hora
180:
190:
                Loop
200:            lector.Close()
210:            lector = Nothing
220:
            Else
230:            fecha_ultima_copia = horaActual.AddHours(-backup_horas).AddMinutes(-1)
240:            Dim txt = New StringBuilder
250:            txt.AppendLine(fecha_ultima_copia)
260:            Dim escritor As System.IO.TextWriter = New StreamWriter(sArchivoTxt)
270:            escritor.Write(txt.ToString())
280:            escritor.Flush()
290:            escritor.Close()
300:
            End If
310:        If Not (fecha_ultima_copia < hii OrElse fecha_ultima_copia > hif) Then
320:            Dim horasDesdeUltimaCopia As Double = Now.Subtract(fecha_ultima_copia).TotalHours
330:            Dim horasRestantes As Double = backup_horas - horasDesdeUltimaCopia
340:            If horasRestantes < 0 Then
350:                TimerBackUp.Interval = TimeSpan.FromMinutes(0.5)
360:
                Else
370:                If horasRestantes > backup_horas Then
380:                    TimerBackUp.Interval = TimeSpan.FromHours(backup_horas)
390:
                    Else
400:                    TimerBackUp.Interval = TimeSpan.FromHours(horasRestantes)
410:
                    End If
420:
                End If
430:            TimerBackUp.Start()
440:
            End If
450:
        Catch ex As Exception
460:
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole dump synchronously: it locates pg_dump, makes sure backup\ exists, rewrites
    ''' crbk.bat, then runs it and waits. The result is the text before "|" from
    ''' EjecutarBatSeguridad ("True" or "False"), which callers use as a Boolean; on an exception it
    ''' is False. Zipping and upload do not happen here but in procBackUp_Exited when the process
    ''' ends.
    ''' </summary>
    Private Function RealizarCopiaSeguridad()
10:     Try
            'Buscamos el Instalador de POSTGRES
20:         PG_DumpExePath()
50:         Dim PostgreSQLPath2 As String = Environment.CurrentDirectory
60:         If Not Directory.Exists(PostgreSQLPath2 + "\backup") Then
70:             Directory.CreateDirectory(PostgreSQLPath2 + "\backup\")
80:
            End If
90:         CrearBatBackUpBase()
100:        Dim accion = EjecutarBatSeguridad.Split("|")
110:        Return accion(0)
        Catch ex As Exception
130:        SaveError("Sincronizador", "MainWindow", "RealizarCopiaSeguridad", "Function", "", Err().Erl.ToString(), ex, "")
140:        Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps this company's stored zips at ten. When more than ten files match
    ''' respaldo_emp&lt;numemp&gt;*.zip, the one with the earliest creation time is deleted. Only
    ''' one file goes per call, so eleven zips become ten, while thirteen need three calls. On equal
    ''' creation times the first one met is the one deleted, since the comparison is strict.
    ''' </summary>
    Private Sub CopiasAlmacenadas()
        Try
10:         Dim folder As New DiskFolder(Environment.CurrentDirectory + "\backup\")
20:         Dim allfiles = folder.GetFiles(True, "respaldo_emp" + numemp + "*.zip")
30:         If allfiles.Length > 10 Then
40:             Dim masAntiguo As String = ""
50:             Dim fechamAntiguo As Date
60:             For Each f As DiskFile In allfiles
70:                 If masAntiguo = "" Then
80:                     masAntiguo = f.FullName
90:                     fechamAntiguo = f.CreationDateTime
100:
                    Else
110:                    If f.CreationDateTime < fechamAntiguo Then
120:                        masAntiguo = f.FullName
130:                        fechamAntiguo = f.CreationDateTime
140:
                        End If
150:
                    End If
160:
                Next
170:            File.Delete(masAntiguo)
180:
            End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "CopiasAlmacenadas", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Starts crbk.bat from the working directory with no shell and no window, and blocks until it
    ''' ends. A "True" answer tells only that the process ran to its end, not what pg_dump itself
    ''' returned.
    ''' </summary>
    Private Function EjecutarBatSeguridad() As String
10:     Try
            Dim pgsqlPath As String
20:         pgsqlPath = System.Environment.CurrentDirectory
30:         Dim pinfo As ProcessStartInfo = New ProcessStartInfo(pgsqlPath + "\crbk.bat")
40:         pinfo.UseShellExecute = False
50:         pinfo.RedirectStandardOutput = True
60:         pinfo.CreateNoWindow = True
70:         procBackUp.StartInfo = pinfo
80:         procBackUp.EnableRaisingEvents = True
90:         procBackUp.Start()
100:        procBackUp.WaitForExit()
110:        procBackUp.Close()
120:        Return "True|Creaccion de Base Correcta"
        Catch ex As Exception
140:        SaveError("AlritixNet", "MainWindow", "EjecutarBatSeguridad", "Function", "System.String", Err().Erl, ex, "")
150:        Return ("False|Error al Crear Base:" + If(ex.InnerException, ex).ToString())
        End Try
    End Function

    ''' <summary>
    ''' The name parts are not zero-padded. For example, month 3 gives "_3_", and two runs in the
    ''' same minute produce the same name. Old copies are pruned, and the new zip is handed to
    ''' SubirArchivoFTP, only after a successful compression.
    ''' </summary>
    Private Sub procBackUp_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles procBackUp.Exited
10:     Try
20:         BaseNumEmpresa = numemp
30:         Dim nombre As String = "respaldo_emp" & numemp & "_" & Now.Year & "_" & Now.Month & "_" & Now.Day & "_" & Now.Hour & "_" & Now.Minute & ".zip"
40:         Dim P As Boolean = ComprimirArchivo(nombre)
50:         If P = True Then
60:             CopiasAlmacenadas()
70:             SubirArchivoFTP(nombre, BaseNumEmpresa)
            End If
80:
        Catch ex As Exception
90:         SaveError("Sincronizador", "MainWindow", "procBackUp_Exited", "Sub", "", Err().Erl.ToString(), ex, "")
100:
        End Try
    End Sub

    ''' <summary>
    ''' A backup_horas of zero or less turns scheduled copies off. The timer is stopped before the
    ''' worker starts, so no second tick arrives during a copy; BgBackUp_RunWorkerCompleted starts
    ''' it again. A tick that comes while BgBackUp is still busy is skipped.
    ''' </summary>
    Private Sub TimerBackUp_Tick(sender As Object, e As EventArgs) Handles TimerBackUp.Tick
10:     Try
20:         If backup_horas > 0 Then
30:             If Not BgBackUp.IsBusy Then
40:                 TimerBackUp.Stop()
                    ' The progress bar and label are set here, on the UI thread, because the
                    ' worker thread cannot touch them; BgBackUp_RunWorkerCompleted hides them
                    ' again.
                    pbBackup.Visibility = System.Windows.Visibility.Visible
                    pbBackup.IsIndeterminate = True
                    lblInfo.Content = "Realizando Copia de Seguridad"
50:                 BgBackUp.RunWorkerAsync()
60:
                End If
70:
            End If
80:
        Catch ex As Exception
90:         SaveError("Sincronizador", "MainWindow", "TimerBackUp_Tick", "Sub", "", Err().Erl.ToString(), ex, "")
100:
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. backups.bkup gets "Ultima Copia" plus the time whatever the
    ''' outcome of the copy. The H:m:s pattern does not pad, so 09:05:07 is written as 9:5:7. The
    ''' same file is written again on completion.
    ''' </summary>
    Private Sub BgBackUp_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgBackUp.DoWork
        Try
10:         Dim backup_ok As Boolean = RealizarCopiaSeguridad()
20:         Dim sArchivoTxt As String = Environment.CurrentDirectory + "\backups.bkup"
30:         Dim escritor As System.IO.TextWriter = New StreamWriter(sArchivoTxt)
40:         escritor.Write("Ultima Copia " + Now.ToString("yyyy-MM-dd H:m:s"))
50:         escritor.Flush()
60:         escritor.Close()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgBackUp_DoWork", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    Private Sub BgBackUp_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BgBackUp.ProgressChanged
    End Sub

    ''' <summary>
    ''' Runs on the UI thread after the worker ends, also after a failed copy. It resets the
    ''' interval to a full backup_horas, so the next copy comes backup_horas after this one
    ''' finishes, not after it started.
    ''' </summary>
    Private Sub BgBackUp_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgBackUp.RunWorkerCompleted
        ' hora.bkup is deleted and written anew holding only the current time.
        ' SincronizadorDeBackUp later reads this back as the last copy date, so the unpadded
        ' yyyy-MM-dd H:m:s text must convert back to Date there.
        Try
10:         Dim sArchivoTxt As String = Environment.CurrentDirectory + "\hora.bkup"
20:         If File.Exists(sArchivoTxt) Then
30:             File.Delete(sArchivoTxt)
40:
            End If
50:         Dim sArchivoTxt2 As String = Environment.CurrentDirectory + "\backups.bkup"
60:         Dim escritor2 As System.IO.TextWriter = New StreamWriter(sArchivoTxt2)
70:         escritor2.Write("Ultima Copia " + Now.ToString("yyyy-MM-dd H:m:s"))
80:         escritor2.Flush()
90:         escritor2.Close()

100:        Dim escritor As System.IO.TextWriter = New StreamWriter(sArchivoTxt)
110:        escritor.Write(Now.ToString("yyyy-MM-dd H:m:s"))
120:        escritor.Flush()
130:        escritor.Close()
            pbBackup.Visibility = System.Windows.Visibility.Collapsed
            pbBackup.IsIndeterminate = False
            lblInfo.Content = ""
140:        TimerBackUp.Interval = TimeSpan.FromHours(backup_horas)
150:        TimerBackUp.Start()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgBackUp_RunWorkerCompleted", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks for pg_dump: first the program's own pgsql\bin, then the PostgreSQL install folder that
    ''' the registry names (the first key under HKLM\SOFTWARE\PostgreSQL\Installations).
    ''' </summary>
    Private Sub PG_DumpExePath()
        ' If the registry key is missing, OpenSubKey returns Nothing and the next call throws;
        ' with no subkeys, index 0 throws. Either case is logged below, and strPG_dumpPath keeps
        ' its previous value for the batch. Only the first installation listed by GetSubKeyNames
        ' is used.
        Try
10:         Dim propio As String = Environment.CurrentDirectory + "\pgsql\bin\pg_dump.exe"
20:         If File.Exists(propio) Then
30:             strInstallLocation = Environment.CurrentDirectory + "\pgsql\"
40:             strPG_dumpPath = propio
50:         Else
60:             Using instalaciones = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\PostgreSQL\Installations")
70:                 Using instalacion = instalaciones.OpenSubKey(instalaciones.GetSubKeyNames()(0))
80:                     strInstallLocation = instalacion.GetValue("Base Directory").ToString()
90:                     strPG_dumpPath = Path.Combine(strInstallLocation, "bin\pg_dump.exe")
                    End Using
                End Using
100:        End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "PG_DumpExePath", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes crbk.bat, which dumps the local base of cadenaconexion (custom format) into
    ''' backup\base.backup, the file ComprimirArchivo zips.
    ''' </summary>
    Private Function CrearBatBackUpBase() As String
        ' The password goes into PGPASSWORD so pg_dump does not prompt for it, and the quoted set
        ' "NAME=value" form keeps trailing spaces out of the value. Port 5432 and the postgres
        ' user are fixed; only host, password and database come from cadenaconexion. Each run
        ' overwrites both base.backup and crbk.bat.
        Try
10:         Dim bat As New StringBuilder
20:         bat.AppendLine("@echo off")
30:         bat.AppendLine("set ""PGPASSWORD=" & cadenaconexion.PassPostgres & """")
40:         bat.AppendLine("""" & strPG_dumpPath & """ -h " & cadenaconexion.HostPostgres & " -p 5432 -U postgres -F c -f """ & Environment.CurrentDirectory & "\backup\base.backup"" """ & cadenaconexion.DataBasePostgres & """")
50:         File.WriteAllText(Environment.CurrentDirectory + "\crbk.bat", bat.ToString())
60:         Return "True|Archivo de respaldo creado"
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "CrearBatBackUpBase", "Function", "System.String", Err().Erl.ToString(), ex, "")
            Return "False|Error al crear el archivo de respaldo:" + ex.Message
        End Try
    End Function

#End Region

#Region "Ejecutar StartBDC"

    ''' <summary>
    ''' When the process that starts the local base ends, the connection is tested again as
    ''' btn_conectar does; Exited arrives on another thread, so it goes through the Dispatcher.
    ''' </summary>
    Private Sub procStar_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles procStar.Exited
10:     Try
20:         Dispatcher.Invoke(Sub() btn_conectar_Click_1(btn_conectar, New System.Windows.RoutedEventArgs()))
        Catch ex As Exception
30:         SaveError("Sincronizador", "MainWindow", "procStar_Exited", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

#End Region

#Region "Ejecutar Backup startbdc"
#End Region

#Region "APi"
    ''' <summary>
    ''' Checks three command kinds in a fixed order: RespaldoDeBase, InsertUpdateEnBase, SQLEnBase.
    ''' For each one, the answer of BuscarApiEjecutar is split on "|". When its flag is true, the
    ''' payload is split on "ø" into id, active flag, command text and terminal id. An exception
    ''' anywhere, such as a flag that is neither True nor False, ends the remaining checks and is
    ''' logged at the bottom.
    ''' </summary>
    Private Sub BgAPI_DoWork(sender As Object, e As DoWorkEventArgs) Handles BgAPI.DoWork
        Try
            Dim rpta = BuscarApiEjecutar(ApiList.RespaldoDeBase).Split("|")
            ' rpta(0) is text, and If converts it to Boolean, so "True" and "False" are accepted
            ' in any letter case.
            If rpta(0) Then
                BgAPI.ReportProgress(0, rpta(1))
                Dim campos As String()
                Dim Id_Api As Long
                Dim Activa As Boolean
                Dim Comando As String
                Dim Id_Barra_Cajas As Long
                ' Example: a payload "15øTrueøSELECT 1ø3" gives Id_Api 15, Activa True, Comando
                ' "SELECT 1" and terminal 3. With only three fields, campos(3) throws and the
                ' terminal falls back to 0.
                campos = rpta(2).Split("ø")
                Id_Api = CType(campos(0), Long)
                Activa = CType(campos(1), Boolean)
                Comando = campos(2)
                Try
                    Id_Barra_Cajas = CType(campos(3), Long)
                Catch ex As Exception
                    Id_Barra_Cajas = 0
                End Try
                ' An inactive command is skipped without a message. The terminal filter applies
                ' only when the payload id equals the kind asked for; any other id goes on to run.
                If Activa = False Then
                ElseIf Id_Api = ApiList.RespaldoDeBase And Id_Barra_Cajas <> Id_Barras_Cajas_Actual Then
                    BgAPI.ReportProgress(100, "Api para otro local ")
                Else
                    Dim comandoApi As New clsApi(Id_Api, Comando, Activa, Id_Barra_Cajas)
                    ' The backup runs synchronously on this worker, so the next two checks wait
                    ' for it to finish.
                    Dim Rpta1 = VerificarEjecucionDelApi(comandoApi).Split("|")
                    If Rpta1(0) = True Then
                        BgAPI.ReportProgress(EstadoSubida.d_Correcto, Rpta1(1))
                        ' Esta informacion y actualizacion no se esta usando pero se debe dejar porque es importante para futuras versiones
                        EjecutarApi1(comandoApi)
                    Else
                        BgAPI.ReportProgress(0, Rpta1(1))
                    End If
                End If
            Else
                BgAPI.ReportProgress(0, rpta(1))
            End If
            ' Same layout as above, for commands that change data in the base.
            Dim rptaIUAPI = BuscarApiEjecutar(ApiList.InsertUpdateEnBase).Split("|")
            If rptaIUAPI(0) Then
                Dim campos As String()
                Dim Id_Api As Long
                Dim Activa As Boolean
                Dim Comando As String
                Dim id_barra As Long
                campos = rptaIUAPI(2).Split("ø")
                Id_Api = CType(campos(0), Long)
                Activa = CType(campos(1), Boolean)
                Comando = campos(2)
                Try
                    id_barra = CType(campos(3), Long)
                Catch ex As Exception
                    id_barra = 0
                End Try
                If Activa = False Then
                ElseIf Id_Api = ApiList.InsertUpdateEnBase And id_barra <> Id_Barras_Cajas_Actual Then
                    BgAPI.ReportProgress(100, "Api para otro Terminal ")
                Else
                    ' Activa came from CType, which also accepts text such as "1". This second
                    ' test needs the literal word, so a payload with "1" passes the active test
                    ' yet runs nothing.
                    If campos(1).ToString.ToLower = "true" Then
                        Dim comandoApi As New clsApi(Id_Api, Comando, Activa, id_barra)
                        BgAPI.ReportProgress(EstadoSubida.d_Correcto, "Se envia comando para ejecucion del API " + CStr(comandoApi.Id_Api))
                        ' EjecutarApi2 reports its own result to the remote service before
                        ' returning the text shown here.
                        Dim RptaApi2 = EjecutarApi2(comandoApi)
                        BgAPI.ReportProgress(100, RptaApi2)
                    End If
                End If
            Else
                BgAPI.ReportProgress(0, rptaIUAPI(1))
            End If
            ' Same layout again, for queries whose rows are sent back.
            Dim rpta2 = BuscarApiEjecutar(ApiList.SQLEnBase).Split("|")
            If rpta2(0) Then
                Dim campos As String()
                Dim Id_Api As Long
                Dim Activa As Boolean
                Dim Comando As String
                Dim Id_Barra_Cajas As Long
                campos = rpta2(2).Split("ø")
                Id_Api = CType(campos(0), Long)
                Activa = CType(campos(1), Boolean)
                Comando = campos(2)
                Try
                    Id_Barra_Cajas = CType(campos(3), Long)
                Catch ex As Exception
                    Id_Barra_Cajas = 0
                End Try
                If Activa = False Then
                ElseIf Id_Api = ApiList.SQLEnBase And Id_Barra_Cajas <> Id_Barras_Cajas_Actual Then
                    BgAPI.ReportProgress(100, "Api para otro Terminal ")
                Else
                    If campos(1).ToString.ToLower = "true" Then
                        Dim comandoApi As New clsApi(Id_Api, Comando, Activa, Id_Barra_Cajas)
                        BgAPI.ReportProgress(EstadoSubida.d_Correcto, "Se envia comando para ejecucion del API " + CStr(comandoApi.Id_Api))
                        Dim Rpta3 As String = EjecutarApi3(comandoApi)
                        BgAPI.ReportProgress(100, Rpta3)
                    End If
                End If
            Else
                BgAPI.ReportProgress(0, rpta2(1))
            End If

            ' Shown even when some checks failed, unless an exception ended the method earlier.
            BgAPI.ReportProgress(100, "Fin de Verificacion de API")
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgAPI_DoWork", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. Percent values carry a status rather than progress: 0 for failures
    ''' and empty answers, 100 for notices and EstadoSubida.d_Correcto for accepted commands.
    ''' agregarlineaAPI receives both the text and that value.
    ''' </summary>
    Private Sub BgAPI_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BgAPI.ProgressChanged
        Try
10:         Dim datos As String = Convert.ToString(e.UserState)
20:         agregarlineaAPI(datos, e.ProgressPercentage)
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgAPI_ProgressChanged", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    Private Sub BgAPI_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BgAPI.RunWorkerCompleted
        Try
10:         Semaforo(Semaforos.Api, False)
            ' Polls never overlap: the next one starts a minute after this one ends, however long
            ' the checks took.
            TimerApi.Interval = TimeSpan.FromMinutes(1)
20:         TimerApi.Start()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BgAPI_RunWorkerCompleted", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Asks the cloud for the pending command of this kind for the company. The answer comes back as
    ''' it is ("flag|message|payload"); with no answer it is "False|message|".
    ''' </summary>
    Private Function BuscarApiEjecutar(ByVal tipo As ApiList) As String
        ' Asks with id=20 and the kind as its number. An empty answer becomes a failure ending in
        ' "|", so the result still splits into three fields.
        Try
10:         Dim respuesta As String = Api("id=20&idempresa=" & numemp & "&tipo=" & CInt(tipo))
20:         If String.IsNullOrEmpty(respuesta) Then
30:             Return "False|El servidor no respondió a la consulta del API " & tipo.ToString() & "|"
            End If
40:         Return respuesta
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "BuscarApiEjecutar", "Function", "System.String", Err().Erl.ToString(), ex, "")
            Return "False|Error al consultar el API " & tipo.ToString() & "|"
        End Try
    End Function

    ''' <summary>
    ''' The backup command: runs the copy unless one is already running, and keeps the outcome in
    ''' api.Resultado.
    ''' </summary>
    Private Function VerificarEjecucionDelApi(ByVal api As clsApi) As String
        ' The IsBusy check keeps a remote copy from starting while a scheduled one is running,
        ' since both write the same crbk.bat and backup\base.backup. RealizarCopiaSeguridad
        ' answers "True" or "False" as text, which If converts. api.Resultado is set in both
        ' cases, for EjecutarApi1 to send.
        Try
10:         If BgBackUp.IsBusy Then
20:             Return "False|Ya se está realizando una copia de seguridad"
            End If
30:         If RealizarCopiaSeguridad() Then
40:             api.Resultado = "Copia de seguridad realizada"
50:             Return "True|Copia de seguridad realizada por el API " & api.Id_Api
            End If
60:         api.Resultado = "Error al realizar la copia de seguridad"
70:         Return "False|Error al realizar la copia de seguridad del API " & api.Id_Api
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "VerificarEjecucionDelApi", "Function", "System.String", Err().Erl.ToString(), ex, "")
            Return "False|Error al realizar la copia de seguridad del API " & api.Id_Api
        End Try
    End Function

    ''' <summary>
    ''' Reports a command's outcome back to the cloud.
    ''' </summary>
    Private Sub EjecutarApi1(ByVal api As clsApi)
        ' Reports with id=21, sending the terminal and the result. The result is escaped with
        ' Uri.EscapeDataString, so JSON or text holding "&" or "=" stays a single parameter. A
        ' Nothing result is sent as empty.
        Try
10:         Me.Api("id=21&idempresa=" & numemp & "&idapi=" & api.Id_Api & "&terminal=" & api.IdBarra & "&resultado=" & Uri.EscapeDataString(If(api.Resultado, "")))
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "EjecutarApi1", "Sub", "", Err().Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' InsertUpdateEnBase: runs the command on the local base in a transaction and reports it.
    ''' </summary>
    Private Function EjecutarApi2(ByVal api As clsApi) As String
        ' The Boolean answer of SQLRollBack picks one of two fixed result texts. Both are
        ' reported, so the remote side hears about failures too.
        Try
10:         If New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, api.Datos) Then
20:             api.Resultado = "Comando ejecutado correctamente"
            Else
30:             api.Resultado = "Error al ejecutar el comando"
            End If
40:         EjecutarApi1(api)
50:         Return api.Resultado & " (API " & api.Id_Api & ")"
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "EjecutarApi2", "Function", "System.String", Err().Erl.ToString(), ex, "")
            Return "Error al ejecutar el comando (API " & api.Id_Api & ")"
        End Try
    End Function

    ''' <summary>
    ''' SQLEnBase: runs the command as a query and reports its first table as JSON.
    ''' </summary>
    Private Function EjecutarApi3(ByVal api As clsApi) As String
        ' Only the first table is sent, serialized by DataTableToJSon. A Nothing result, or one
        ' without tables, is reported as "Error en la consulta". Example: a query returning 3 rows
        ' for API 15 gives "Consulta del API 15 ejecutada: 3 filas".
        Try
10:         Dim datos As DataSet = New Cls_Conexion().Ds(cadenaconexion.ToString, api.Datos, "consulta")
20:         If datos Is Nothing OrElse datos.Tables.Count = 0 Then
30:             api.Resultado = "Error en la consulta"
40:             EjecutarApi1(api)
50:             Return "Error en la consulta del API " & api.Id_Api
            End If
60:         api.Resultado = DataTableToJSon(datos.Tables(0))
70:         EjecutarApi1(api)
80:         Return "Consulta del API " & api.Id_Api & " ejecutada: " & datos.Tables(0).Rows.Count & " filas"
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "EjecutarApi3", "Function", "System.String", Err().Erl.ToString(), ex, "")
            Return "Error en la consulta del API " & api.Id_Api
        End Try
    End Function
#End Region

End Class

End Namespace
