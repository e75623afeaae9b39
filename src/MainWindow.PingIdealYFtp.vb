#Region "Imports"

Imports System.Threading
Imports System.Data

Imports Npgsql

Imports Variables
Imports Errores

Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Security.Permissions

Imports Xceed
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports Xceed.Ftp
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Hardcodet.Wpf

#End Region

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Variables Globales"
    'Conexiones, cadena de conexion
    'Identificador de Maquina
    'Link de conexion
    'conexion BaseDatos


    'Lista tablas solo arriba

    'Log para Api
    'Para saber cantidad de lineas y borrar log despues 

#End Region 'Variables Globales

#Region "Log URL Api"

    ''' <summary>
    ''' Keeps a scrolling API log in the window and runs three kinds of background work, plus two
    ''' shared helpers for backups. The API log starts a fresh document once more than 300 lines
    ''' have been written, and colors each line by its status. A ping worker loads the sync
    ''' settings, finds the server, looks up this machine's terminal id and reports it to the API;
    ''' when it finishes it clears the ping semaphore and rearms its timer for one hour. The Ideal
    ''' timer starts a worker that checks every synced table against the Ideal structure, creating
    ''' or comparing tables, then runs the data, global and local configuration checks in that
    ''' order. The shared functions zip a backup into the backup folder and upload a named file from
    ''' that same folder by FTP.
    ''' </summary>
    Private Sub agregarlineaAPI(nuevalinea As String, Estado As Integer)
        ' The counter is checked before the line is added, so lines numbered 0 to 300 fill one
        ' document: at 301 the next call swaps in a new document and restarts at 0. A line is
        ' green only when Estado equals d_Correcto; any other value gives white.
        Try
10:         If Me.lineasAPI > 300 Then

20:             Me.myFlowAPI = New FlowDocument
30:             Me.myFlowAPI.FlowDirection = FlowDirection.LeftToRight
40:             Me.log_api.Document = myFlowAPI

50:             Me.lineasAPI = 0
60:         End If

70:         Dim parrafo As New Paragraph(New Run(Me.lineasAPI.ToString + ":" + DateTime.Now.ToString + ": " + nuevalinea))

80:         If Estado = EstadoSubida.d_Correcto Then
90:             parrafo.Background = Brushes.Green
100:        Else
110:            parrafo.Background = Brushes.White
120:        End If

130:        myFlowAPI.Blocks.Add(parrafo)

140:        log_api.CaretPosition = log_api.Document.ContentEnd
150:        log_api.ScrollToEnd()

160:        Me.lineasAPI += 1

        Catch ex As Exception
            ' Err.Erl gives the last numbered label reached, so the logged position points to the
            ' step that failed.
            mod_errores.SaveError("Sincronizador", "MainWindow", "agregarlineaAPI", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

#End Region 'Log URL Api

#Region "Hilo Ping Test"


    ''' <summary>
    ''' An empty link1 after UbicarServidor means the terminal is disabled, so the worker reports
    ''' progress 30 and does nothing else. Single quotes in mihalemp are doubled before going into
    ''' the SQL, so O'Neil becomes O''Neil. The id found is stored in Id_Barras_Cajas_Actual and
    ''' sent to the API as the terminal, together with the company number and both versions.
    ''' </summary>
    Private Sub BgPing_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgPing.DoWork

10:     Try

            Dim apiresultado As String

20:         CargaHalSincronizacion()


30:         UbicarServidor()

40:         If link1 = "" Then
50:             BgPing.ReportProgress(30, "Terminal Desactivado:")
60:             Exit Sub
70:         End If

80:         Dim idBarras As Long = New Cls_Conexion().RetEscalar(cadenaconexion.ToString, "Select id from id_barras_cajas where user_maquina='" + Replace(mihalemp, "'", "''") + "'")
85:         Id_Barras_Cajas_Actual = idBarras


90:         apiresultado = Api("id=22&idempresa=" & numemp & "&terminal=" & idBarras & "&vp=" + versionPrac + "&vs=" + versionSinc)

110:
        Catch ex As Exception
            ' The exception is caught here, so DoWork returns normally and RunWorkerCompleted
            ' still runs and reschedules the ping.
            mod_errores.SaveError("Sincronizador", "MainWindow", "BgPing_DoWork", "Sub", "", Err.Erl.ToString, ex, "")
120:
        End Try
    End Sub

    'Identificador para setear las ventanas
    Private Sub BgPing_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BgPing.RunWorkerCompleted
        ' Runs after every ping, whether it exited early, completed or logged an error, so the
        ' next ping always comes one hour later.
        Try
10:         Semaforo(Semaforos.Ping, False)
20:         TimerPing.Interval = TimeSpan.FromHours(1)
30:         TimerPing.Start()
        Catch ex As Exception
            mod_errores.SaveError("Sincronizador", "MainWindow", "BgPing_RunWorkerCompleted", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub

#End Region 'Hilo Ping Test


#Region "Hilo Ideal"

    ''' <summary>
    ''' The timer is stopped before the worker starts, so no further ticks arrive while a sync is
    ''' running; IsBusy guards any tick that arrives before that.
    ''' </summary>
    Private Sub TimerIdeal_Tick(sender As Object, e As EventArgs) Handles TimerIdeal.Tick
        'Si el proceso no esta trabajado
        Try
10:         If Not BgIdeal.IsBusy Then

20:             Dim message As New MessageSincronizacionBaseIdeal

30:             message.Mensaje = "Iniciando Sincronizacion de Tablas"
40:             agregarLineaIdeal(message, EstadoSincronizacion.Iniciado)

50:             TimerIdeal.Stop()


                'Habilitar progrese reports
60:             BgIdeal.WorkerReportsProgress = True
                'semaforo ideal
70:             Semaforo(Semaforos.Ideal, True)

                'Ejecutar proceso
80:             BgIdeal.RunWorkerAsync()

90:             message = Nothing

100:        End If
        Catch ex As Exception
            mod_errores.SaveError("Sincronizador", "MainWindow", "TimerIdeal_Tick", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub
    ''' <summary>
    ''' The same disabled-terminal check as the ping applies here. Table names come from the Tab
    ''' column of the sincronizar_inicial set. existeTablaList stays True unless the name is in
    ''' ListaTablasSoloArriba, so True means the table is analyzed. ReportProgress takes each
    ''' message's Estado as its percent value, so the UI gets the state together with the message.
    ''' </summary>
    Private Sub BgIdeal_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BgIdeal.DoWork
10:     Try
            '=======================================================================================================================
            'Sincronizacion Tablas Base de Datos
            '=======================================================================================================================



20:         CargaHalSincronizacion()

30:         UbicarServidor()

40:         If link1 = "" Then
50:             BgIdeal.ReportProgress(30, "Terminal Desactivado:")
60:             Exit Sub
70:         End If


80:         Dim mymessage As New MessageSincronizacionBaseIdeal

            '------------------------------------------------------------------------------
            'Analisis de tablas existentes en ambas estructuras
90:         mymessage.Mensaje = "Comparando tablas existentes con Ideal"
100:        mymessage.Tabla = ""
110:        mymessage.Estado = EstadoSincronizacion.Normal
120:        Dim datasetCruce As DataSet = ObtenerDsTabla("sincronizar_inicial")
130:        BgIdeal.ReportProgress(mymessage.Estado, mymessage)


140:        Dim p As Integer = 0
150:        Dim cuenta As Integer = 0

160:        For Each row As DataRow In datasetCruce.Tables(0).Rows

170:            Dim myTable As String = row.Item("Tab")
180:            Dim existeTablaList As Boolean = True

190:            For Each elemento As String In ListaTablasSoloArriba
200:                If myTable = elemento Then
210:                    existeTablaList = False
220:                    Exit For
230:                End If
240:            Next

250:            If existeTablaList Then
260:                mymessage = New MessageSincronizacionBaseIdeal

270:                mymessage.Mensaje = "Analizando Tabla:"
280:                mymessage.Tabla = myTable
290:                mymessage.Estado = EstadoSincronizacion.Normal
300:                BgIdeal.ReportProgress(mymessage.Estado, mymessage)

                    ' Fetched for every analyzed table, but only read in the branch where the
                    ' table already exists locally.
                    Dim datasetIdealTabla As DataSet
310:                datasetIdealTabla = ObtenerEstructuraTablaIdeal(myTable)

320:                If ExisteEstaTablaAbajo(myTable) Then

                        ' The local structure arrives as a DataTable while the Ideal one is a
                        ' DataSet, so only the first table of the Ideal set is compared.
                        Dim datasetAbajoTabla As DataTable

330:                    datasetAbajoTabla = ObtenerEstructuraTablaAbajo(myTable)

340:                    Dim datatableIdealTabla As DataTable = datasetIdealTabla.Tables(0)

                        'Comparar estructura de tablas (ambas bases de datos)
                        'obtener campos en tabla abajo
350:                    CompararEstructuraTablas(datatableIdealTabla, datasetAbajoTabla, myTable)
360:                Else

                        'no existe la tabla abajo
370:                    mymessage = New MessageSincronizacionBaseIdeal
380:                    mymessage.Mensaje = "Tabla No Existe,Creando Tabla:"
390:                    mymessage.Tabla = myTable
400:                    mymessage.Estado = EstadoSincronizacion.TablaNoExiste
410:                    BgIdeal.ReportProgress(mymessage.Estado, mymessage)

                        'trear estructura de tabla Ideal
420:                    Call CrearTabla(myTable)

430:                End If

440:            End If

450:        Next

460:        mymessage = New MessageSincronizacionBaseIdeal
470:        mymessage.Mensaje = "Analisis de Datos Básicos"
480:        mymessage.Estado = EstadoSincronizacion.Iniciado
490:        BgIdeal.ReportProgress(mymessage.Estado, mymessage)


500:        AnalisisEstructura()
502:        ConfGlobal()
504:        AnalisisConfiguraciones()


510:        mymessage = New MessageSincronizacionBaseIdeal
520:        mymessage.Mensaje = "Fin Análisis de Datos Básicos"
530:        mymessage.Estado = EstadoSincronizacion.Finalizado
540:        BgIdeal.ReportProgress(mymessage.Estado, mymessage)

550:
        Catch ex As Exception
            ' A single Try covers the whole run, so an error on one table skips the remaining
            ' tables, the three analysis steps and the Finalizado message.
            mod_errores.SaveError("Sincronizador", "MainWindow", "BgIdeal_DoWork", "Sub", "", Err.Erl.ToString, ex, "")
660:
        End Try

    End Sub


    ''' <summary>
    ''' Runs last in the Ideal sync, after ConfGlobal; errors that escape ConfLocal are logged under
    ''' this name.
    ''' </summary>
    Private Sub AnalisisConfiguraciones()
        Try
10:         ConfLocal()
        Catch ex As Exception
            mod_errores.SaveError("Sincronizador", "MainWindow", "AnalisisConfiguraciones", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Has no outer Try, so a failure fetching either configuration table goes to the catch in
    ''' BgIdeal_DoWork, which then skips AnalisisConfiguraciones. Errors in a single row are caught
    ''' inside the loop, so the other rows still get processed.
    ''' </summary>
    Private Sub ConfGlobal()
10:     Dim mymessage As New MessageSincronizacionBaseIdeal
        Dim apiIdealConfGlob As String
        ' Holds the catalog of global configurations, one row per id.
        Dim TableIdealConfGlob As DataTable
        Dim apiIdealConfLoc As String
        ' Holds this company's configuration rows. Each catalog id is matched against
        ' id_configuraciones_globales_unico: one match is reported as correct, more than one as
        ' duplicate with nothing changed, and none as incorrect, which starts an insert.
        Dim TableIdealConfLoc As DataTable
        Dim datasetConf As DataSet
        ' An insert takes three id=6 calls in order: insert a row with id set to the catalog id,
        ' then update its unico link, then update its valor. Example: catalog id 7 with default "a
        ' b" sends v=7 twice, then v=a%20b. A null default is sent as an empty string.
        Dim datasetLoc As DataSet

20:     apiIdealConfGlob = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_globales_unico")
30:     datasetConf = jsonadataset(apiIdealConfGlob)
40:     TableIdealConfGlob = datasetConf.Tables(0)

50:     apiIdealConfLoc = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_globales")
60:     datasetLoc = jsonadataset(apiIdealConfLoc)
70:     TableIdealConfLoc = datasetLoc.Tables(0)

80:     For Each Row As DataRow In TableIdealConfGlob.Rows
90:         Try
100:            Dim idconf As Integer = Row.Item("id")
110:            Dim campo As String = Row.Item("configuracion_global")
120:            Dim valor As String = IIf(IsDBNull(Row.Item("valor_defecto")) = True, "", Row.Item("valor_defecto"))

130:            Dim RowsLoc() As DataRow = TableIdealConfLoc.Select("id_configuraciones_globales_unico in (" & idconf & ")")

140:            If RowsLoc.Count = 1 Then
150:                mymessage = New MessageSincronizacionBaseIdeal
160:                mymessage.Mensaje = "Analisis Configuraciones Globales"
170:                mymessage.Campo = idconf & "-" & campo
180:                mymessage.Estado = EstadoSincronizacion.DatoConfiguracionCorrecta
190:            ElseIf RowsLoc.Count > 1 Then
200:                mymessage = New MessageSincronizacionBaseIdeal
210:                mymessage.Mensaje = "Analisis Configuraciones Globales"
220:                mymessage.Campo = idconf & "-" & campo
230:                mymessage.Estado = EstadoSincronizacion.DatoConfiguracionDuplicado
240:            ElseIf RowsLoc.Count = 0 Then
250:                mymessage = New MessageSincronizacionBaseIdeal
260:                mymessage.Mensaje = "Analisis Configuraciones Globales"
270:                mymessage.Campo = idconf & "-" & campo
280:                mymessage.Estado = EstadoSincronizacion.DatoConfiguracionIncorrecta

290:                Dim apiret As String = ApiConf("id=6&t=configuraciones_globales&c=id&v=" & idconf & _
                            "&e=" & numemp & "&i=" & idconf & "&ta=i&td=bigint")
300:                apiret = ApiConf("id=6&t=configuraciones_globales&c=id_configuraciones_globales_unico&v=" & idconf & _
                            "&e=" & numemp & "&i=" & idconf & "&ta=u&td=bigint")
310:                apiret = ApiConf("id=6&t=configuraciones_globales&c=valor&v=" & Uri.EscapeDataString(valor) & _
                            "&e=" & numemp & "&i=" & idconf & "&ta=u&td=text")

320:            End If

330:            BgIdeal.ReportProgress(mymessage.Estado, mymessage)
340:
            Catch ex As Exception
                ' A row whose id or name can't be converted is logged here and sends no progress
                ' message; the loop goes on to the next row.
                mod_errores.SaveError("Sincronizador", "MainWindow", "ConfGlobal", "Sub", "", Err.Erl.ToString, ex, "")
            End Try


360:    Next
    End Sub

#End Region 'Hilo Ideal

#Region "Comprimir y FTP"

    ''' <summary>
    ''' Puts backup\base.backup into backup\ZipDestino, adding errores\Error.log when it exists.
    ''' Paths depend on Environment.CurrentDirectory, not the application folder. Returns True only
    ''' when base.backup exists and the update completes; otherwise, or on any exception, it returns
    ''' False.
    ''' </summary>
    Public Shared Function ComprimirArchivo(ZipDestino As String) As Boolean
        Dim vError As Integer = 10
        Try
            vError = 20
            Dim Archivo As String = Environment.CurrentDirectory + "\backup\base.backup"
            Dim Error1 As String = Environment.CurrentDirectory + "\errores\Error.log"

            vError = 30
            Dim FinalZip = Environment.CurrentDirectory + "\backup\" + ZipDestino

            vError = 40
            ' With the value True, an existing zip at FinalZip is not deleted first, and the same
            ' value is passed as the second argument of each CopyTo.
            Dim NoOverWrite As Boolean = True 'False = Overwrite enabled

            vError = 50
            If NoOverWrite = False Then
                vError = 60
                If System.IO.File.Exists(FinalZip) Then
                    vError = 70
                    System.IO.File.Delete(FinalZip)
                    vError = 80
                End If
                vError = 90
            End If

            vError = 100
            ' Changes made between BeginUpdate and EndUpdate are written to the archive together
            ' when EndUpdate runs.
            Dim mizip As New ZipArchive(New DiskFile(FinalZip))

            vError = 110
            mizip.BeginUpdate()

            vError = 120
            Dim myfile As New DiskFile(Archivo)

            vError = 130
            If IO.File.Exists(Archivo) Then

                vError = 140
                ' FileShare.ReadWrite lets the read succeed while another handle still has the
                ' file open for writing.
                Using mystream As System.IO.Stream = myfile.OpenRead(IO.FileShare.ReadWrite)

                    vError = 150
                    ' Wrapping the stream under myfile.Name gives the entry the bare file name
                    ' with no folder path.
                    Dim streamfile1 As New StreamFile(mystream, myfile.Name)

                    vError = 160
                    streamfile1.CopyTo(mizip, NoOverWrite)

                    vError = 170
                End Using
                ' A failure adding the error log is swallowed, so the backup entry is still
                ' committed and True returned.
                Try
                    If IO.File.Exists(Error1) Then
                        myfile = New DiskFile(Error1)
                        Using mystream As System.IO.Stream = myfile.OpenRead(IO.FileShare.ReadWrite)

                            Dim streamfile1 As New StreamFile(mystream, myfile.Name)
                            streamfile1.CopyTo(mizip, NoOverWrite)

                        End Using
                    End If
                Catch ex As Exception

                End Try

                vError = 180
                mizip.EndUpdate()

                vError = 190
                Return True

            Else

                vError = 210
                ' EndUpdate still closes the update session when there is no backup to add.
                mizip.EndUpdate()

                vError = 220
                Return False

            End If


        Catch ex As Exception
            vError = 250
            Return False
        Finally
            vError = 270

        End Try

    End Function

    ''' <summary>
    ''' Connects to a fixed server on port 21 with a fixed user and a password read from
    ''' servicio.xml in the application base folder. It makes sure the remote folder "emp" plus
    ''' numEmpresa exists (for example, "15" gives emp15) and then copies the named file from the
    ''' local backup folder into it.
    ''' </summary>
    Public Shared Function SubirArchivoFTP(ArchivoZip As String, numEmpresa As String) As Boolean
        Dim vError As Integer = 10

        ' Declared before the Try so the Finally block can dispose it; it stays Nothing if the
        ' failure comes earlier.
        Dim ftp As FtpConnection = Nothing
        vError = 20

        Try
            Dim sourceFolder As DiskFolder


            ' Automatically disposes the FtpConnection once the job is done
            vError = 30
            Dim servidor As String = "ftp.servidor-respaldos.example"
            vError = 40
            Dim puerto As String = "21"
            vError = 50
            Dim usuario As String = "descargas"
            vError = 60
            Dim mixmldoc As New Xml.XmlDocument
            mixmldoc.Load(AppDomain.CurrentDomain.BaseDirectory & "servicio.xml")
            ' A missing ftp node makes SelectSingleNode return Nothing, so InnerText throws and
            ' the function returns False.
            Dim password As String = mixmldoc.SelectSingleNode("/alritix/Valores/ftp").InnerText

            vError = 70
            Dim folder As String = "emp" + numEmpresa

            vError = 80
            sourceFolder = New DiskFolder(Environment.CurrentDirectory + "\backup\")

            vError = 100
            ftp = New FtpConnection(servidor, puerto, usuario, password)


            vError = 110
            ftp.Timeout = 10000

            vError = 120
            Dim dirList As FtpFolder = New FtpFolder(ftp, folder)

            vError = 130
            ' Creating a missing folder first gives the copy below a target to write into.
            If (dirList.Exists) Then
                'si existe no hay problema
                vError = 140
            Else
                vError = 150
                dirList.Create()
                vError = 160
            End If


            vError = 170
            ' ArchivoZip is passed as a filter to a non-recursive listing; the equality check
            ' below keeps only an exact name match.
            For Each file As DiskFile In sourceFolder.GetFiles(False, ArchivoZip)

                vError = 190
                If (file.Name = ArchivoZip) Then
                    vError = 200
                    Dim mifile As New DiskFile(file.FullName)

                    vError = 210
                    ' True as the second argument lets the copy replace a remote file with the
                    ' same name.
                    mifile.CopyTo(dirList, True)

                End If

                vError = 220
            Next

            vError = 230
            ' Also reached when no local file matched, so True does not prove that anything was
            ' uploaded.
            Return True
        Catch ex As Exception
            vError = 250
            Return False
        Finally
            vError = 270
            ' Disposing in Finally closes the connection on both success and failure.
            If ftp IsNot Nothing Then ftp.Dispose()

            vError = 280
        End Try

    End Function

#End Region 'Comprimir y FTP


End Class 'MainWindow
End Namespace 'Sincronizador
