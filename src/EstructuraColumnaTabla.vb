' Holds one table column's name and type as unvalidated strings.
Namespace Sincronizador
Public Class EstructuraColumnaTabla
    Property Nombre As String
    Property Tipo As String
End Class
End Namespace
