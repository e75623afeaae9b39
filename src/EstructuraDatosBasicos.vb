' Holds a table name with field and type lists, created empty rather than Nothing.
Namespace Sincronizador
Public Class EstructuraDatosBasicos
    Property Tabla As String
    Property Campos As New List(Of String)
    Property TipoDato As New List(Of String)
End Class
End Namespace
