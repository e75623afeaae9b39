Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

Namespace Variables
Public Module mod_variables
    ''' <summary>
    ''' Scheme of every cloud URL: https when True, http otherwise.
    ''' </summary>
    Public https As Boolean = False
End Module

Public Module mod_variablesglobales
    ''' <summary>
    ''' Cloud host, from wingenser.xml.
    ''' </summary>
    Public IPServer As String = ""
    Public Id_del_Local As Integer
    ''' <summary>
    ''' Serial number of this machine's motherboard, read once; "" when it can't be read.
    ''' </summary>
    Public mitarjetamadre As String = LeerTarjetaMadre()
    Public sincronizar_pass As Boolean = False
    Public backup_horas As Double = 4
    Public backup_hora_inicio As TimeSpan = New TimeSpan(0, 0, 0)
    Public backup_hora_fin As TimeSpan = New TimeSpan(23, 59, 59)
    ''' <summary>
    ''' This terminal's id in id_barras_cajas, looked up by the ping.
    ''' </summary>
    Public Id_Barras_Cajas_Actual As Long
    Public versionSinc As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    Public versionPrac As String = ""

    Private Const ClaveEncriptacion As String = "Sincronizador.ConsultaSQL"

    Private Function LeerTarjetaMadre() As String
        Try
10:         Using buscador As New ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard")
20:             For Each placa As ManagementObject In buscador.Get()
30:                 Return Convert.ToString(placa("SerialNumber")).Trim()
                Next
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' TripleDES with the MD5 hash of the module's key; the result is Base64.
    ''' </summary>
    Public Function Encriptar(ByVal texto As String) As String
        Using md5 As New MD5CryptoServiceProvider, tripleDes As New TripleDESCryptoServiceProvider
            tripleDes.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(ClaveEncriptacion))
            tripleDes.Mode = CipherMode.ECB
            Dim datos As Byte() = Encoding.UTF8.GetBytes(texto)
            Return Convert.ToBase64String(tripleDes.CreateEncryptor().TransformFinalBlock(datos, 0, datos.Length))
        End Using
    End Function
End Module
End Namespace
