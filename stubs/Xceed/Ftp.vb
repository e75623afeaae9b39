' Stand-in for Xceed's Ftp library, which no registry here serves: only the members that
' MainWindow calls, over .NET's FtpWebRequest. Creating an FtpConnection checks the licence,
' which this stand-in never grants.
Imports System.IO
Imports System.Net
Imports Xceed.FileSystem

Namespace Xceed.Ftp
Public Class Licenser
    Public Shared Property LicenseKey As String
End Class

Public Class FtpConnection
    Implements IDisposable

    Friend ReadOnly Raiz As String
    Friend ReadOnly Credenciales As NetworkCredential
    Public Property Timeout As Integer = 100000

    Public Sub New(host As String, port As Integer, user As String, password As String)
        Licencia.Verificar(GetType(FtpConnection))
        Raiz = "ftp://" & host & ":" & port & "/"
        Credenciales = New NetworkCredential(user, password)
    End Sub

    Friend Function Pedir(ruta As String, metodo As String) As FtpWebRequest
        Dim pedido = CType(WebRequest.Create(Raiz & ruta), FtpWebRequest)
        pedido.Method = metodo
        pedido.Credentials = Credenciales
        pedido.Timeout = Timeout
        Return pedido
    End Function

    ' Each FtpWebRequest opens and closes its own connection, so nothing is left to release.
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class FtpFolder
    Inherits AbstractFolder

    Private ReadOnly conexion As FtpConnection
    Private ReadOnly nombre As String

    Public Sub New(conexion As FtpConnection, nombre As String)
        Me.conexion = conexion
        Me.nombre = nombre
    End Sub

    Public ReadOnly Property Exists As Boolean
        Get
            Try
                conexion.Pedir(nombre & "/", WebRequestMethods.Ftp.ListDirectory).GetResponse().Close()
                Return True
            Catch ex As WebException
                Return False
            End Try
        End Get
    End Property

    Public Sub Create()
        conexion.Pedir(nombre, WebRequestMethods.Ftp.MakeDirectory).GetResponse().Close()
    End Sub

    ' FTP's upload replaces a file of the same name; MainWindow only copies with overwrite on.
    Protected Friend Overrides Sub RecibirArchivo(archivo As String, datos As Stream, sobrescribir As Boolean)
        Dim pedido = conexion.Pedir(nombre & "/" & archivo, WebRequestMethods.Ftp.UploadFile)
        Using destino = pedido.GetRequestStream()
            datos.CopyTo(destino)
        End Using
        pedido.GetResponse().Close()
    End Sub
End Class
End Namespace
