' Runs a WPF window that hides itself to a tray icon when minimized and talks to a remote PHP
' server over HTTP or HTTPS. UbicarServidor asks a handshake endpoint for the server address and
' keeps the answer in link1. Every later request function uses link1 as its host, so the handshake
' has to succeed before those functions return data. Server replies arrive as JSON text, which
' jsonadataset turns into XML and then into a DataSet through ConvertXMLToDataSet. Most methods
' pass failures to SaveError together with Err.Erl, the last numeric line label reached, which is
' why their bodies carry labels such as 10: and 20:.
Imports Errores.mod_errores
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits Window

    Private debugProgramacion As Boolean = False

    Dim cadenaconexion As New CadenaConexionPostgres
    ''' <summary>
    ''' Sent as the emp parameter of the handshake request in UbicarServidor.
    ''' </summary>
    Dim mihal As String = ""
    ''' <summary>
    ''' Sent as the loc parameter alongside mihal in the handshake request.
    ''' </summary>
    Dim mihalemp As String = ""
    Dim numemp As String = ""
    Dim minuto As Int32 = 0
    Dim minutox As Int32 = 0
    Dim NombreBase As String = ""
    ''' <summary>
    ''' Server address returned by the handshake. While it stays empty, the request functions return
    ''' an empty string without contacting anything.
    ''' </summary>
    Dim link1 As String = ""
    Dim con As New CadenaConexionPostgres

    Dim Timer1, Timer2, Timer3 As New C1.Util.Timer
    Dim LapsoEsperaEnSec As Int32 = 5
    Dim ListaTablasAbajo As New List(Of String)
    Dim ListaTablasSincAbajo As New List(Of String)
    Dim ListaTablasSoloArriba As New List(Of String)
    Dim ListaIdBarras As New List(Of String)

    Dim ListaTablasDatos As New List(Of EstructuraDatosBasicos)

    Private WithEvents TimerApi As New C1.Util.Timer
    Private WithEvents TimerPing As New C1.Util.Timer
    Private WithEvents TimerIdeal As New C1.Util.Timer

    ''' <summary>
    ''' Window state to restore from the tray. OnStateChanged never stores Minimized here because
    ''' that case hides the window instead, so restoring yields Normal or Maximized.
    ''' </summary>
    Private m_storedWindowState As WindowState = WindowState.Normal
    Dim myFlowDoc As New FlowDocument
    Dim myFlowDocBajar As New FlowDocument
    Dim MyFlowDocClipBoard As New FlowDocument
    Dim MyFlowIdeal As New FlowDocument
    Dim MyFlowSQL As New FlowDocument
    Dim lineas As Integer = 0
    Dim lineasBajada As Integer = 0

    Private WithEvents BgSubir As New BackgroundWorker
    Dim txtL() As String
    Private WithEvents BgBajar As New BackgroundWorker
    Dim txtLb() As String
    Private WithEvents TimerBackUp As New C1.Util.Timer

    Private WithEvents BgBackUp As New BackgroundWorker
    Private WithEvents procBackUp As New Process
    Private WithEvents procStar As New Process
    Dim BaseNumEmpresa As String

    Dim myFlowAPI As New FlowDocument
    Dim lineasAPI As Integer = 0
    Dim ListaDeApi As New List(Of clsApi)

    Private WithEvents BgAPI As New BackgroundWorker

    ' //PING IMPR
    Dim sbPG_dumpPath As System.Text.StringBuilder
    Dim strPG_dumpPath As String = ""
    Dim strInstallLocation As String = ""
    Private WithEvents BgPing As New BackgroundWorker

    Private WithEvents BgIdeal As New BackgroundWorker
    Dim lineasIdeal As Integer = 0

    Dim Aplastado As Boolean = False
    Dim aplastado2 As Boolean = False


    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' para abrir la ventana desde la bandeja
    ''' </summary>
    Private Sub btnAbrir_Click(sender As Object, e As RoutedEventArgs) Handles btnAbrir.Click
        ' Show comes before the state restore, and bordeAbrir is hidden explicitly because
        ' ShowTrayIcon only ever makes it visible.
        Try
10:         Me.Show()
20:         Me.WindowState = m_storedWindowState
30:         bordeAbrir.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btnAbrir_Click", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Minimizing hides the window, which flips IsVisible and lets the visibility handler show the
    ''' tray icon. Any other state is remembered for btnAbrir_Click.
    ''' </summary>
    Public Sub OnStateChanged(sender As Object, args As EventArgs)
        If Me.WindowState = WindowState.Minimized Then
            Me.Hide()
        Else
            m_storedWindowState = WindowState
        End If

    End Sub

    ''' <summary>
    ''' Keeps the tray icon in step with the window: a hidden window gets the icon, and a visible
    ''' window loses it.
    ''' </summary>
    Private Sub OnIsVisibleChanged(sender As Object, args As DependencyPropertyChangedEventArgs)
        Try
10:         CheckTrayIcon()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "OnIsVisibleChanged", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    Private Sub CheckTrayIcon()
        Try
10:         ShowTrayIcon(Not Me.IsVisible)
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "CheckTrayIcon", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Passing True displays both the icon and the bordeAbrir open prompt, while passing False
    ''' hides only the icon.
    ''' </summary>
    Private Sub ShowTrayIcon(show As Boolean)
        Try
10:         If Not show Then
20:             TaskBarIcon.Visibility = Windows.Visibility.Hidden
30:
            Else
40:             TaskBarIcon.Visibility = Windows.Visibility.Visible
50:             bordeAbrir.Visibility = Windows.Visibility.Visible
60:
            End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "ShowTrayIcon", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Sends emp and loc to handshake.php on the configured IPServer and stores the whole response
    ''' body, unparsed, as link1. On an exception link1 keeps its previous value, which starts as
    ''' empty, and the error is only logged.
    ''' </summary>
    Private Sub UbicarServidor()
        Dim return_value, dns As String
        Dim request As WebRequest
        Dim loResponse As WebResponse
        Dim loSR As StreamReader
10:     return_value = ""
20:     Try
30:         Dim https As Boolean = Variables.mod_variables.https
            ' The scheme follows the shared https flag, and the host and path are identical in
            ' both branches.
            If https Then
                dns = "https://" & Variables.mod_variablesglobales.IPServer & "/handshake.php?id=ubicar&emp=" & mihal & "&loc=" & mihalemp
            Else
                dns = "http://" & Variables.mod_variablesglobales.IPServer & "/handshake.php?id=ubicar&emp=" & mihal & "&loc=" & mihalemp
            End If

40:         request = WebRequest.Create(dns)
50:         loResponse = request.GetResponse()
60:         loSR = New StreamReader(loResponse.GetResponseStream())
70:         Using loSR
80:             return_value = loSR.ReadToEnd()
90:             loSR.Close()
100:
            End Using
110:        link1 = return_value
120:
        Catch ex As Exception
130:
            SaveError("Sincronizador", "MainWindow", "UbicarServidor", "Sub", "", Err.Erl.ToString, ex, "")
140:
        End Try
    End Sub

    ''' <summary>
    ''' Calls handshake2.php on the located server with varia appended verbatim as the query string,
    ''' so the caller passes it already formed, for example id=x&amp;emp=y. It returns the response
    ''' body, an empty string when link1 is not set, or Nothing after a logged failure, so callers
    ''' should check for both.
    ''' </summary>
    Public Function conectarrstrprimeravez(varia As String) As String
10:     Try
20:         Dim dns As String = Nothing
30:         If link1 = "" Then
40:             Return ""
            End If
            Dim https As Boolean = Variables.mod_variables.https
            If https Then
60:             dns = "https://" & link1.Trim & "/handshake2.php?" & varia

            Else
                dns = "http://" & link1.Trim & "/handshake2.php?" & varia
            End If

70:         Dim return_value As String = Nothing
80:         Dim request As WebRequest = WebRequest.Create(dns)
100:        Dim loResponse As WebResponse = request.GetResponse()
110:        Using loSR As StreamReader = New StreamReader(loResponse.GetResponseStream())
120:            return_value = loSR.ReadToEnd()
130:            loSR.Close()
140:
            End Using
150:        Return return_value
        Catch exq As Exception
170:
            SaveError("Sincronizador", "MainWindow", "conectarrstrprimeravez", "Function", "System.String", Err.Erl.ToString, exq, "")

180:        Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the same request pattern and return values as conectarrstrprimeravez, but against
    ''' sincronizador1.php.
    ''' </summary>
    Public Function ConectarrstrPrimeravezEmp(varia As String) As String
10:     Try
20:         Dim dns As String = Nothing
30:         If link1 = "" Then
40:             Return ""
            End If
            Dim https As Boolean = Variables.mod_variables.https
            If https Then
60:             dns = "https://" & link1.Trim & "/sincronizador1.php?" & varia

            Else
                dns = "http://" & link1.Trim & "/sincronizador1.php?" & varia
            End If

70:         Dim return_value As String = Nothing
80:         Dim request As WebRequest = WebRequest.Create(dns)
100:        Dim loResponse As WebResponse = request.GetResponse()
110:        Using loSR As StreamReader = New StreamReader(loResponse.GetResponseStream())
120:            return_value = loSR.ReadToEnd()
130:            loSR.Close()
140:
            End Using
150:        Return return_value
        Catch exq As Exception
170:
            SaveError("Sincronizador", "MainWindow", "ConectarrstrPrimeravezEmp", "Function", "System.String", Err.Erl.ToString, exq, "")

180:        Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Calls the same sincronizador1.php endpoint as ConectarrstrPrimeravezEmp, but without
    ''' trimming link1 and without a Try block, so network or HTTP errors reach the caller instead
    ''' of becoming Nothing.
    ''' </summary>
    Public Function conectarrstr(varia As String) As String
        Dim dns As String = Nothing
        If link1 = "" Then
            Return ""
        End If
        Dim https As Boolean = Variables.mod_variables.https
        If https Then
            dns = "https://" & link1 & "/sincronizador1.php?" & varia
        Else
            dns = "http://" & link1 & "/sincronizador1.php?" & varia
        End If
        Dim return_value As String = Nothing

        Dim request As WebRequest = WebRequest.Create(dns)
        Dim loResponse As WebResponse = request.GetResponse()
        Using loSR As StreamReader = New StreamReader(loResponse.GetResponseStream())
            return_value = loSR.ReadToEnd()
            loSR.Close()
        End Using
        Return return_value
    End Function
    ''' <summary>
    ''' Returns Nothing when the text contains Error en la consulta in any letter case, or when
    ''' conversion fails. DeserializeXmlNode needs a JSON object with a single root property. For
    ''' example, {"r":{"fila":[{"id":"1"},{"id":"2"}]}} becomes an r element holding two fila
    ''' elements, which ReadXml infers as a table fila with column id and two rows.
    ''' </summary>
    Public Function jsonadataset(json As String) As DataSet
10:     Try
20:         If InStr(json, "Error en la consulta", CompareMethod.Text) > 0 Then
30:             Return Nothing
            End If
50:         Dim documentoXml As XmlDocument = JsonConvert.DeserializeXmlNode(json)
60:         Dim sWriter As New StringWriter()
70:         Dim xWriter As New XmlTextWriter(sWriter)
80:         documentoXml.WriteTo(xWriter)
90:         Dim xmlString As String = sWriter.ToString()
100:        Return ConvertXMLToDataSet(xmlString)
        Catch exq As Exception
            ' Any parsing error is swallowed without logging, so Nothing here cannot be told apart
            ' from the server error text case.
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Serializes the rows as an indented JSON array of objects keyed by column name, and returns
    ''' an empty string if serialization throws.
    ''' </summary>
    Public Function DataTableToJSon(ByVal dt As DataTable) As String
        Try
            Return Newtonsoft.Json.JsonConvert.SerializeObject(dt, Newtonsoft.Json.Formatting.Indented)
        Catch exq As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Loads XML text into a new DataSet, inferring tables and columns from the element structure.
    ''' Any read failure returns Nothing, and the Finally block closes the reader either way.
    ''' </summary>
    Public Function ConvertXMLToDataSet(ByVal xmlData As String) As System.Data.DataSet
10:     Dim xmlSR As StringReader = Nothing
20:     Dim xmlTR As XmlTextReader = Nothing
        Dim DS As DataSet
30:     Try
40:         DS = New DataSet
50:         xmlSR = New StringReader(xmlData)
60:         xmlTR = New XmlTextReader(xmlSR)
            ' Documents containing a DTD make ReadXml throw, which the Catch turns into Nothing.
            xmlTR.DtdProcessing = DtdProcessing.Prohibit
70:         DS.ReadXml(xmlTR)
80:         Return DS
        Catch

100:        Return Nothing
        Finally

120:        If xmlTR IsNot Nothing Then xmlTR.Close()
130:

        End Try

    End Function

    ''' <summary>
    ''' Hiding leaves WindowState unchanged, but the visibility change still brings up the tray
    ''' icon.
    ''' </summary>
    Private Sub btn_Minimizar_Click(sender As Object, e As RoutedEventArgs) Handles btn_Minimizar.Click
        Try
10:         Me.Hide()
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "btn_Minimizar_Click", "Sub", "", Err.Erl.ToString, ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' End stops the whole process immediately, including any background workers or timers still
    ''' running, rather than just closing this window.
    ''' </summary>
    Private Sub btn_Cerrar_Click(sender As Object, e As RoutedEventArgs) Handles btn_Cerrar.Click
        End
    End Sub

End Class
End Namespace
