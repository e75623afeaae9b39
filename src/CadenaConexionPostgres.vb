' Builds a PostgreSQL connection string from host, database and password properties, with the port
' fixed at 5432 and the user fixed at postgres.
Namespace Sincronizador
Public Class CadenaConexionPostgres
    Private m_DataBasePostgres As String = ""
    Private m_HostPostgres As String = ""
    Private m_PassPostgres As String = ""
    Private PortPostgres As String = "5432"
    Private UserPostgres As String = "postgres"

    Public Property DataBasePostgres As String
        Get
            Return m_DataBasePostgres

        End Get
        Set(ByVal valor As String)
            m_DataBasePostgres = valor

        End Set
    End Property

    Public Property HostPostgres As String
        Get
            Return m_HostPostgres

        End Get
        Set(ByVal valor As String)
            m_HostPostgres = valor

        End Set
    End Property

    Public Property PassPostgres As String
        Get
            Return m_PassPostgres

        End Get
        Set(ByVal valor As String)
            m_PassPostgres = valor

        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Values are joined as given. For example, host db1, password p and database ventas give
        ' Server=db1;Port=5432;User Id=postgres;Password=p;Database=ventas;, and unset properties
        ' yield empty values.
        Return "Server=" & HostPostgres & ";Port=" & PortPostgres & ";User Id=" & UserPostgres & ";Password=" & PassPostgres & ";Database=" & DataBasePostgres & ";"

    End Function
End Class
End Namespace
