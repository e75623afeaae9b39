' Stand-in for Xceed's FileSystem library, which no registry here serves: only the members that
' MainWindow calls. The disk classes do plain System.IO work; a folder is anything a file can be
' copied into (a disk folder, a zip archive, an FTP folder).
Imports System.ComponentModel
Imports System.IO

Namespace Xceed.FileSystem
Public MustInherit Class AbstractFolder
    Protected Friend MustOverride Sub RecibirArchivo(nombre As String, datos As Stream, sobrescribir As Boolean)
End Class

Public Class DiskFolder
    Inherits AbstractFolder

    Private ReadOnly ruta As String

    Public Sub New(ruta As String)
        Me.ruta = ruta
    End Sub

    Public Function GetFiles(recursive As Boolean, ParamArray masks() As String) As DiskFile()
        Dim alcance = If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
        Return masks.SelectMany(Function(mascara) Directory.GetFiles(ruta, mascara, alcance)).Select(Function(f) New DiskFile(f)).ToArray()
    End Function

    Protected Friend Overrides Sub RecibirArchivo(nombre As String, datos As Stream, sobrescribir As Boolean)
        Using destino As New FileStream(Path.Combine(ruta, nombre), If(sobrescribir, FileMode.Create, FileMode.CreateNew))
            datos.CopyTo(destino)
        End Using
    End Sub
End Class

Public Class DiskFile
    Private ReadOnly ruta As String

    Public Sub New(ruta As String)
        Me.ruta = ruta
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return Path.GetFileName(ruta)
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return Path.GetFullPath(ruta)
        End Get
    End Property

    Public ReadOnly Property CreationDateTime As Date
        Get
            Return File.GetCreationTime(ruta)
        End Get
    End Property

    Public Function OpenRead(share As FileShare) As Stream
        Return New FileStream(ruta, FileMode.Open, FileAccess.Read, share)
    End Function

    Public Sub CopyTo(destino As AbstractFolder, overwrite As Boolean)
        Using datos = OpenRead(FileShare.Read)
            destino.RecibirArchivo(Name, datos, overwrite)
        End Using
    End Sub
End Class

Public Class StreamFile
    Private ReadOnly datos As Stream
    Private ReadOnly nombre As String

    Public Sub New(datos As Stream, nombre As String)
        Me.datos = datos
        Me.nombre = nombre
    End Sub

    Public Sub CopyTo(destino As AbstractFolder, overwrite As Boolean)
        destino.RecibirArchivo(nombre, datos, overwrite)
    End Sub
End Class

Friend Module Licencia
    ' This stand-in accepts no key at all: without the maker's licence no archive or connection
    ' is opened, so the licence check of the real library stays in force.
    Friend Sub Verificar(tipo As Type)
        Throw New LicenseException(tipo, Nothing, "Clave de licencia no válida para " & tipo.FullName)
    End Sub
End Module
End Namespace
