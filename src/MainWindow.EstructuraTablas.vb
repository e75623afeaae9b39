Imports System.ComponentModel
Imports Newtonsoft.Json
Imports Microsoft.Win32
Imports System.Net.Mail
Imports Errores.mod_errores
Imports Variables.Constantes
Imports Variables.CGlobales
Imports System.Globalization


Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds a quoted PostgreSQL identifier: trims the name, lowercases only ASCII A to Z (other
    ''' characters stay as they are), doubles any embedded double quote and wraps the result in
    ''' double quotes. For example, " Clientes" becomes "clientes", and Ab"c becomes "ab""c".
    ''' </summary>
    Private Shared Function IdentificadorSql(ByVal nombre As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        ' Trim runs before the loop, so surrounding spaces never reach the identifier, but inner
        ' spaces are kept.
        For Each c As Char In nombre.Trim
            ' Lowercasing matches how PostgreSQL folds unquoted names, so a table created through
            ' this helper can still be reached unquoted in lowercase.
            If c >= "A"c AndAlso c <= "Z"c Then
                sb.Append(Char.ToLowerInvariant(c))
            ElseIf c = """"c Then
                ' A doubled quote is how a literal double quote is written inside a quoted
                ' identifier; without it the name would end the identifier early.
                sb.Append("""""")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.Append(""""c).ToString()
    End Function

    ''' <summary>
    ''' Turns a value into a SQL literal: Nothing and any casing of "null" become NULL, plain
    ''' numbers go in unquoted, and everything else becomes a single-quoted string with inner
    ''' apostrophes doubled.
    ''' </summary>
    Private Shared Function LiteralValorSql(ByVal valor As String) As String
        If valor Is Nothing Then Return "NULL"
        Dim numero As Double
        ' Parsing uses the invariant culture with the Float style, so " 3.5e2 " is accepted and
        ' returned as 3.5e2, while "1,5" fails here and becomes '1,5'. "NaN" and "Infinity" can
        ' parse under this culture, so they are excluded and end up quoted.
        If Double.TryParse(valor, NumberStyles.Float, CultureInfo.InvariantCulture, numero) AndAlso Not Double.IsNaN(numero) AndAlso Not Double.IsInfinity(numero) Then
            Return valor.Trim
        End If
        ' The numeric test runs first, so only text that is not a number can reach the null check.
        If String.Equals(valor.Trim, "null", StringComparison.OrdinalIgnoreCase) Then Return "NULL"
        ' For example, O'Brien becomes 'O''Brien'. Boolean text such as true is also returned
        ' quoted.
        Return "'" & valor.Replace("'", "''") & "'"
    End Function


    ''' <summary>
    ''' Sends one field change to the API (request id=6, with only the value URL-escaped) and
    ''' reports the outcome through BgIdeal. Any answer containing "Error", in any case, counts as a
    ''' failure. When the table is not listed in ListaTablasSincAbajo, the same change is also
    ''' written to the local database, either as an update by id or as a one-column insert that
    ''' returns the new id. For text the value is always quoted, so "12" or "null" is stored as
    ''' text. The other three types go through LiteralValorSql.
    ''' </summary>
    Private Sub ActualizarValor(ByVal tabla As String, ByVal valor As String, ByVal nomcampo As String, ByVal emp As Long, ByVal id As Long, ByVal tipoActualizacion As Char, ByVal tipoDato As String)
        ' Err.Erl in the handler reports the last numbered label that was reached. For example,
        ' 580 means the failure came from the local write.
        Try
10:         Dim SoloActualizar As Boolean = True
20:         For Each Item In ListaTablasSincAbajo
30:             If Item = tabla Then
40:                 SoloActualizar = False
50:                 Exit For
                End If
70:         Next
80:         Dim r As String = ApiConf("id=6&t=" & tabla & "&v=" & Uri.EscapeDataString(valor) & "&c=" & nomcampo & "&e=" & emp & "&i=" & id & "&ta=" & tipoActualizacion & "&td=" & tipoDato)
90:         Dim msg As New MessageSincronizacionBaseIdeal
100:        If tipoActualizacion = "u" Then
110:            If InStr(r, "Error", CompareMethod.Text) > 0 Then
120:                msg.Mensaje = "Error al Actualizar Dato:"
130:                msg.Campo = id & "-" & nomcampo
140:                msg.Estado = EstadoSincronizacion.ErrorAlActualizarDato
150:            Else
160:                msg.Mensaje = "Dato Actualizado Correctamente:"
170:                msg.Campo = id & "-" & nomcampo
180:                msg.Estado = EstadoSincronizacion.ActualizacionDatoCorrecta
190:            End If
200:        Else
210:            If InStr(r, "Error", CompareMethod.Text) > 0 Then
220:                msg.Mensaje = "Error al Insertar el Registro:"
230:                msg.Campo = id & "-" & nomcampo
240:                msg.Estado = EstadoSincronizacion.ErrorAlInsertarDato
250:            Else
260:                msg.Mensaje = "Registro Insertado Correctamente:"
270:                msg.Campo = id & "-" & nomcampo
280:                msg.Estado = EstadoSincronizacion.InsercionDeDatoCorrecta
290:            End If
300:        End If

310:        BgIdeal.ReportProgress(msg.Estado, msg)
320:        If SoloActualizar Then
330:            msg.Mensaje = "Actualizando Valor Local:"
340:            msg.Campo = id & "-" & nomcampo
350:            msg.Estado = EstadoSincronizacion.CampoNoExiste
360:            Dim sqlValor As String = ""
370:            If tipoActualizacion = "u" Then
380:                If tipoDato = "bigint" Then
390:                    sqlValor = "Update " + IdentificadorSql(tabla) + " set " + IdentificadorSql(nomcampo) + "=" + LiteralValorSql(valor) + " where id=" & id
400:                ElseIf tipoDato = "boolean" Then
410:                    sqlValor = "Update " + IdentificadorSql(tabla) + " set " + IdentificadorSql(nomcampo) + "=" + LiteralValorSql(valor) + " where id=" & id
420:                ElseIf tipoDato = "double precision" Then
430:                    sqlValor = "Update " + IdentificadorSql(tabla) + " set " + IdentificadorSql(nomcampo) + "=" + LiteralValorSql(valor) + " where id=" & id
440:                ElseIf tipoDato = "text" Then
450:                    sqlValor = "Update " + IdentificadorSql(tabla) + " set " + IdentificadorSql(nomcampo) + "='" + Replace(valor, "'", "''") + "' where id=" & id
460:                End If
470:            Else
480:                If tipoDato = "bigint" Then
490:                    sqlValor = "Insert into " + IdentificadorSql(tabla) + " (" + IdentificadorSql(nomcampo) + ") values (" + LiteralValorSql(valor) + ") returning id;"
500:                ElseIf tipoDato = "boolean" Then
510:                    sqlValor = "Insert into " + IdentificadorSql(tabla) + " (" + IdentificadorSql(nomcampo) + ") values (" + LiteralValorSql(valor) + ") returning id;"
520:                ElseIf tipoDato = "double precision" Then
530:                    sqlValor = "Insert into " + IdentificadorSql(tabla) + " (" + IdentificadorSql(nomcampo) + ") values (" + LiteralValorSql(valor) + ") returning id;"
540:                ElseIf tipoDato = "text" Then
550:                    sqlValor = "Insert into " + IdentificadorSql(tabla) + " (" + IdentificadorSql(nomcampo) + ") values ('" + Replace(valor, "'", "''") + "') returning id;"
560:                End If
570:            End If

580:            Dim ObjetoGuardar = New Cls_Conexion().RetEscalar(cadenaconexion.ToString, sqlValor)
590:            If tipoActualizacion = "u" Then
600:                If InStr(ObjetoGuardar, "Error", CompareMethod.Text) > 0 Then
610:                    msg.Mensaje = "Error al Actualizar Dato Local:"
620:                    msg.Campo = id & "-" & nomcampo
630:                    msg.Estado = EstadoSincronizacion.ErrorAlActualizarDato
640:                Else
650:                    msg.Mensaje = "Dato Local Actualizado Correctamente:"
660:                    msg.Campo = id & "-" & nomcampo
670:                    msg.Estado = EstadoSincronizacion.ActualizacionDatoCorrecta
680:                End If

690:            Else
700:                If InStr(ObjetoGuardar, "Error", CompareMethod.Text) > 0 Then
710:                    msg.Mensaje = "Error al Insertar el Registro Local:"
720:                    msg.Campo = id & "-" & nomcampo
730:                    msg.Estado = EstadoSincronizacion.ErrorAlInsertarDato
740:                Else
750:                    msg.Mensaje = "Registro Local Insertado Correctamente:"
760:                    msg.Campo = id & "-" & nomcampo
770:                    msg.Estado = EstadoSincronizacion.InsercionDeDatoCorrecta
780:                End If
790:            End If

800:            BgIdeal.ReportProgress(msg.Estado, msg)
810:        End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "ActualizarValor", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates an empty table with OIDS enabled and owned by postgres, then gives it its columns.
    ''' On success, the name is added to ListaTablasAbajo so ExisteEstaTablaAbajo finds it without a
    ''' new query. The remote and local structures are then fetched and passed to
    ''' CompararEstructuraTablas. Because the new table has no columns, every remote column is
    ''' added.
    ''' </summary>
    Private Sub CrearTabla(ByVal tabla As String)
        Try
10:         Dim sqlCrearTabla As String = "CREATE TABLE " + IdentificadorSql(tabla) + " () WITH (OIDS=TRUE,autovacuum_enabled=true);ALTER TABLE " + IdentificadorSql(tabla) + " OWNER TO postgres;"
20:         Dim resultadoCrearTabla As Boolean = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, sqlCrearTabla)
30:         Dim msg As New MessageSincronizacionBaseIdeal
40:         If resultadoCrearTabla = True Then
50:             msg.Mensaje = "Tabla Creada Correctamente "
60:             msg.Tabla = tabla
70:             msg.Campo = ""
80:             msg.Estado = EstadoSincronizacion.TablaCreada
90:             BgIdeal.ReportProgress(msg.Estado, msg)
100:            ListaTablasAbajo.Add(tabla)
110:            Dim ds As DataSet = ObtenerEstructuraTablaIdeal(tabla)
120:            Dim dtAbajo As DataTable = ObtenerEstructuraTablaAbajo(tabla)
130:            Dim dtIdeal As DataTable = ds.Tables(0)
140:            CompararEstructuraTablas(dtIdeal, dtAbajo, tabla)
150:        Else
160:            msg.Mensaje = "Error al crear Tabla"
170:            msg.Tabla = tabla
180:            msg.Campo = ""
190:            msg.Estado = EstadoSincronizacion.ErrorAlCrearTabla
200:            BgIdeal.ReportProgress(msg.Estado, msg)
210:        End If
        Catch ex As Exception
            ' If ObtenerEstructuraTablaIdeal returns Nothing, reading ds.Tables throws, and the
            ' log shows label 130.
            SaveError("Sincronizador", "MainWindow", "CrearTabla", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds to the local table each remote column whose cn value has no matching column_name
    ''' locally. Each missing column is reported on its own. One ALTER TABLE statement per column is
    ''' then joined into a single batch and run once. Columns that exist on both sides are left
    ''' unchanged, even when their types differ. When nothing is missing, no SQL runs and no summary
    ''' is reported.
    ''' </summary>
    Private Sub CompararEstructuraTablas(ByVal dtIdeal As DataTable, ByVal dtAbajo As DataTable, ByVal tabla As String)
        ' dtIdeal rows are read by cn (name), dt (type), in (nullable) and cd (default). dtAbajo
        ' rows are read by column_name. A Nothing table for either argument throws inside the
        ' loops.
        Try
10:         Dim msg As New MessageSincronizacionBaseIdeal
20:         Dim ListaCampos As List(Of String) = New List(Of String)
30:         For Each dr As DataRow In dtIdeal.Rows
40:             Dim campo As String = dr("cn")
50:             Dim ExisteCampo As Boolean = False
60:             For Each drAbajo As DataRow In dtAbajo.Rows
70:                 If drAbajo("column_name") = campo Then
80:                     ExisteCampo = True
90:                     Exit For
                    End If
110:            Next
120:            If Not ExisteCampo Then
130:                msg = New MessageSincronizacionBaseIdeal
140:                msg.Mensaje = "Campo No Existente:"
150:                msg.Tabla = tabla
160:                msg.Campo = campo
170:                msg.Estado = EstadoSincronizacion.CampoNoExiste
180:                BgIdeal.ReportProgress(msg.Estado, msg)
190:                ListaCampos.Add(campo)
200:            End If
210:        Next
220:        Dim sqlCampos As String = ""
230:        Dim strVerificacion As String = ""
240:        For Each Item In ListaCampos
250:            strVerificacion += Item + " "
260:            For Each dr As DataRow In dtIdeal.Rows
270:                If dr("cn") = Item Then
280:                    If InStr(dr("cd").ToString, "nextval", CompareMethod.Text) > 0 Then
290:                        sqlCampos += "ALTER TABLE " + IdentificadorSql(tabla) + " ADD COLUMN " + IdentificadorSql(Item) + " bigserial;"
300:                    Else
310:                        sqlCampos &= "ALTER TABLE " + IdentificadorSql(tabla) + " ADD COLUMN " + IdentificadorSql(Item) + " " & dr("dt") & " "
320:                        If dr("in") = "NO" Then
330:                            sqlCampos += " NOT NULL "
340:                        End If
350:                        If dr("cd").ToString.Length > 0 And InStr(dr("cd").ToString, "nextval", CompareMethod.Text) = 0 Then
360:                            sqlCampos &= " DEFAULT " & dr("cd")
370:                        End If
380:                        sqlCampos += ";"
390:                    End If
400:                End If
410:            Next
420:        Next
430:        If sqlCampos.Trim.Length > 0 Then
440:            Dim resultadoCrearTabla As Boolean = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, sqlCampos)
450:            If resultadoCrearTabla = True Then
460:                msg.Mensaje = "Campos Creados Correcatamente"
470:                msg.Tabla = tabla
480:                msg.Campo = strVerificacion
490:                msg.Estado = EstadoSincronizacion.CamposCreados
500:                BgIdeal.ReportProgress(msg.Estado, msg)
510:            Else
520:                msg.Mensaje = "Error al crear Campos"
530:                msg.Tabla = tabla
540:                msg.Campo = strVerificacion
550:                msg.Estado = EstadoSincronizacion.ErrorAlCrearCampos
560:                BgIdeal.ReportProgress(msg.Estado, msg)
570:            End If
580:        End If

590:        msg = Nothing
        Catch ex As Exception
            ' Because the whole batch runs as one call, one bad column makes the summary report an
            ' error that lists all the columns, separated by spaces.
            SaveError("Sincronizador", "MainWindow", "CompararEstructuraTablas", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the cached ListaTablasAbajo, filled by ObtenerTablasExistentesAbajo and extended
    ''' by CrearTabla, so no query is run. The comparison ignores case and surrounding spaces, so "
    ''' Ventas" matches "ventas".
    ''' </summary>
    Private Function ExisteEstaTablaAbajo(ByVal NombreTabla As String) As Boolean
        Try
10:         For Each Item In ListaTablasAbajo
20:             If Item.ToUpper.Trim = NombreTabla.ToUpper.Trim Then
30:                 Return True
                End If
50:         Next
60:         Return False
        Catch ex As Exception
            ' A Nothing name throws on ToUpper and lands here, so it is reported as not existing.
            SaveError("Sincronizador", "MainWindow", "ExisteEstaTablaAbajo", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads ListaTablasAbajo with the base tables of the public schema, in name order. This
    ''' method has no handler of its own, and MainWindow_Loaded wraps its call in a Try.
    ''' </summary>
    Private Sub ObtenerTablasExistentesAbajo()
        Dim sql = "Select table_name From INFORMATION_SCHEMA.TABLES Where TABLE_TYPE = 'BASE TABLE' and table_schema= 'public' order by table_name"
        Dim dt = New Cls_Conexion().Ds(cadenaconexion.ToString, sql, "tablas").Tables("tablas")
        ' The list is cleared only after the query has returned, so a failed query leaves the
        ' previous list in place.
        ListaTablasAbajo.Clear()
        Dim NombreTabla As String
        For Each row In dt.Rows
            NombreTabla = row("table_name")
            ListaTablasAbajo.Add(NombreTabla)
        Next
    End Sub

    ''' <summary>
    ''' Replaces ListaTablasSoloArriba with the "tabla" column of the API answer to id=3.
    ''' </summary>
    Private Sub ObtenerTablasSoloArriba()
        ' A failure while fetching or parsing happens before Clear and keeps the old list. A
        ' failure inside the loop leaves a partial list.
        Try
10:         Dim strRes = ApiConf("id=3")
20:         Dim ds As DataSet = jsonadataset(strRes)
30:         Dim dtTablasSincro = ds.Tables(0)
40:         ListaTablasSoloArriba.Clear()
50:         For Each row In dtTablasSincro.Rows
60:             Dim tabla = row("tabla")
70:             ListaTablasSoloArriba.Add(tabla)
80:         Next
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "ObtenerTablasSoloArriba", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces ListaIdBarras with the "id" column for table id_barras_cajas. numemp is set by
    ''' CargaHalSincronizacion, so calling this before that sends an empty or stale ne.
    ''' </summary>
    Private Sub ObtenerTablaidBarras()
        Try
10:         Dim strRes = ApiConf("id=8&ne=" + numemp + "&t=id_barras_cajas")
20:         Dim ds As DataSet = jsonadataset(strRes)
30:         Dim dtTablasSincro = ds.Tables(0)
40:         ListaIdBarras.Clear()
50:         For Each row In dtTablasSincro.Rows
60:             Dim id = row("id")
70:             ListaIdBarras.Add(id)
80:         Next
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "ObtenerTablaidBarras", "Sub", "", Err.Erl.ToString, ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the local columns of a table in ordinal order, using the same column names that
    ''' CompararEstructuraTablas expects. The name is matched exactly against table_name, so it must
    ''' be in the stored lowercase form.
    ''' </summary>
    Private Function ObtenerEstructuraTablaAbajo(ByVal Tabla As String) As DataTable
        Try
10:         Dim Dt = New Cls_Conexion().Ds(cadenaconexion.ToString, "select column_name,column_default,data_type,is_nullable FROM information_schema.columns WHERE table_name = '" + Replace(Tabla, "'", "''") + "' order by ordinal_position", "estructura").Tables("estructura")
20:         Return Dt
        Catch ex As Exception
            ' Returns Nothing on failure, so callers must check for it before reading Rows.
            SaveError("Sincronizador", "MainWindow", "ObtenerEstructuraTablaAbajo", "Function", "System.Data.DataTable", Err.Erl.ToString, ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fetches the remote structure of a table through API request id=2. The name is sent
    ''' unescaped.
    ''' </summary>
    Private Function ObtenerEstructuraTablaIdeal(ByVal Tabla As String) As DataSet
        ' Only the exact text "Error en la consulta SQL estructura tabla" is treated as a known
        ' error and returns Nothing. Any other answer that does not parse throws, is caught and
        ' also returns Nothing.
        Try
10:         Dim strRes = ApiConf("id=2&tabla=" + Tabla)
20:         If strRes = "Error en la consulta SQL estructura tabla" Then
30:             Return Nothing
            End If
50:         Dim ds = jsonadataset(strRes)
60:         Return ds
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "ObtenerEstructuraTablaIdeal", "Function", "System.Data.DataSet", Err.Erl.ToString, ex, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the parsed answer to API request id=1, or Nothing if the request or parsing throws.
    ''' </summary>
    Private Function ObtenerDsTabla(ByVal tablaWeb As String) As DataSet
10:     Try
20:         Dim r As String = ApiConf("id=1")
30:         Dim ds As DataSet = jsonadataset(r)
40:         Return ds
        Catch ex As Exception
60:         SaveError("Sincronizador", "MainWindow", "ObtenerDsTabla", "Function", "System.Data.DataSet", Err.Erl.ToString, ex, "")
70:         Return Nothing
        End Try
    End Function


End Class
End Namespace
