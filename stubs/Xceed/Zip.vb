' Stand-in for Xceed's Zip library, which no registry here serves: only the members that
' MainWindow calls. Creating a ZipArchive checks the licence, which this stand-in never grants.
Imports System.IO
Imports System.IO.Compression
Imports Xceed.FileSystem

Namespace Xceed.Zip
Public Class Licenser
    Public Shared Property LicenseKey As String
End Class

Public Class ZipArchive
    Inherits AbstractFolder

    Private ReadOnly archivo As DiskFile
    Private zip As Compression.ZipArchive

    Public Sub New(archivo As DiskFile)
        Licencia.Verificar(GetType(ZipArchive))
        Me.archivo = archivo
    End Sub

    Public Sub BeginUpdate()
        zip = New Compression.ZipArchive(New FileStream(archivo.FullName, FileMode.OpenOrCreate), ZipArchiveMode.Update)
    End Sub

    Public Sub EndUpdate()
        zip.Dispose()
    End Sub

    Protected Friend Overrides Sub RecibirArchivo(nombre As String, datos As Stream, sobrescribir As Boolean)
        Dim existente = zip.GetEntry(nombre)
        If existente IsNot Nothing Then
            If Not sobrescribir Then Throw New IOException("Ya existe en el archivo zip: " & nombre)
            existente.Delete()
        End If
        Using destino = zip.CreateEntry(nombre).Open()
            datos.CopyTo(destino)
        End Using
    End Sub
End Class
End Namespace
