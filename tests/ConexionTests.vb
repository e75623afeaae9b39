Imports System.IO
Imports Sincronizador
Imports Xunit

' Runs against the PostgreSQL that .ci/run starts on 127.0.0.1:5432 (password in PGPASSWORD).
Public Class ConexionTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the constructor below recreates an empty
    ''' prueba_sinc before every test.
    ''' </summary>
    Private ReadOnly conexion As New Cls_Conexion
    ''' <summary>
    ''' Connects to the local server, with the password read from PGPASSWORD.
    ''' </summary>
    Private ReadOnly cadena As String = New CadenaConexionPostgres With {
        .HostPostgres = "127.0.0.1", .DataBasePostgres = "postgres",
        .PassPostgres = Environment.GetEnvironmentVariable("PGPASSWORD")}.ToString()

    Public Sub New()
        Assert.True(conexion.LimpiarNull(cadena, "drop table if exists prueba_sinc; create table prueba_sinc (id bigint)"))
    End Sub

    ''' <summary>
    ''' Each test uses this row count to check what was committed.
    ''' </summary>
    Private Function Filas() As Long
        Return CLng(conexion.RetEscalar(cadena, "select count(*) from prueba_sinc"))
    End Function

    <Fact>
    Public Sub ToString_SigueElEjemploDeSuComentario()
        Dim ejemplo As New CadenaConexionPostgres With {.HostPostgres = "db1", .PassPostgres = "x", .DataBasePostgres = "ventas"}
        ' The unset port and user fall back to 5432 and postgres.
        Assert.Equal("Server=db1;Port=5432;User Id=postgres;Password=x;Database=ventas;", ejemplo.ToString())
    End Sub

    ''' <summary>
    ''' The same server with a different password, used for the failure paths.
    ''' </summary>
    Private ReadOnly otraClave As String = New CadenaConexionPostgres With {
        .HostPostgres = "127.0.0.1", .DataBasePostgres = "postgres", .PassPostgres = "otra"}.ToString()

    <Fact>
    Public Sub Conectarse_AceptaLaClaveYRechazaOtra()
        ' A wrong password is answered with False instead of an exception.
        Assert.True(conexion.Conectarse(cadena))
        Assert.False(conexion.Conectarse(otraClave))
    End Sub

    <Fact>
    Public Sub LimpiarNull_ConfirmaOAnulaYDejaElErrorEnElLog()
        Dim registro As String = Path.Combine(Environment.CurrentDirectory, "errores", "Error.log")
        ' Deleting the log first means the Contains check can only match entries this test wrote.
        If File.Exists(registro) Then File.Delete(registro)

        Assert.True(conexion.LimpiarNull(cadena, "insert into prueba_sinc values (1)"))
        ' The second batch fails on its second statement, and the count of 1 below shows its first
        ' insert was rolled back too.
        Assert.False(conexion.LimpiarNull(cadena, "insert into prueba_sinc values (2); insert into no_existe values (1)"))

        Assert.Equal(1L, Filas())
        Assert.Contains("Cls_Conexion | LimpiarNull", File.ReadAllText(registro))
        ' Deleted again so the next check proves the failed connection wrote its own entry.
        File.Delete(registro)

        ' A connection that can't open is logged and answered False too.
        Assert.False(conexion.LimpiarNull(otraClave, "insert into prueba_sinc values (3)"))
        Assert.Contains("Cls_Conexion | LimpiarNull", File.ReadAllText(registro))
    End Sub

    <Fact>
    Public Sub SQLRollBack_ConfirmaOAnula()
        Assert.True(conexion.SQLRollBack(cadena, "insert into prueba_sinc values (1)"))
        ' SQLRollBack keeps the same all-or-nothing rule as LimpiarNull.
        Assert.False(conexion.SQLRollBack(cadena, "insert into prueba_sinc values (2); insert into no_existe values (1)"))
        Assert.Equal(1L, Filas())
    End Sub

    <Fact>
    Public Sub Ds_LlenaLaTablaNombradaONadaSiFalla()
        Dim datos As DataSet = conexion.Ds(cadena, "select 7 as valor", "mitabla")
        Assert.Equal(7, CInt(datos.Tables("mitabla").Rows(0)("valor")))
        ' A failed query returns Nothing, not an empty DataSet. In sincronizatabla, that makes
        ' da.Tables throw into the outer Catch.
        Assert.Null(conexion.Ds(cadena, "select * from no_existe", "mitabla"))
    End Sub

    <Fact>
    Public Sub RetEscalar_NuloSinFilaOError()
        ' A null scalar compares equal to 0.
        Assert.Equal(0, conexion.RetEscalar(cadena, "select null"))
        ' The table is empty here, and a query that returns no row answers True.
        Assert.Equal(True, conexion.RetEscalar(cadena, "select id from prueba_sinc"))
        Assert.Null(conexion.RetEscalar(cadena, "select * from no_existe"))
    End Sub
End Class
