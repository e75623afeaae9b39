Imports Variables.mod_variablesglobales
Imports Errores.mod_save_errores
Imports System.Threading
Imports System.Windows.Threading
Imports System.Xaml
Imports System.IO

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Downloads the server's rows for one table into the local database and returns log entries as
    ''' "code~text|" strings, which BgBajar_DoWork splits and reports. For each server row it looks
    ''' up a matching local row, builds an UPDATE if one exists or an INSERT if not, runs it through
    ''' LimpiarNull and, on success, calls sincronizador1.php with id=actada so the server marks
    ''' that row as received. Each step catches its own errors, so the result is always a string,
    ''' possibly empty, and never Nothing.
    ''' </summary>
    Private Function SincronizaTablaAbajo(ByVal nombretabla As String) As String
        ' inicio is set to a new step number as the method advances, so a debugger shows how far
        ' it got.
        Dim inicio As Integer = 10
        ' Collects every entry in order, using 50 for a written row, 30 for a failed write or a
        ' failed confirmation, and 35 for an exception.
        Dim registros_actualizados As String = ""
        Dim instruccion As String
        inicio = 20
        Try
            inicio = 30
            instruccion = ""
            inicio = 40
            Dim Idactualizar As String = ""
            inicio = 50
            Dim valor_tabla_update As String = "0"
            inicio = 60

            ' c1 serves every local query and statement in this method, and cadenaconexion
            ' supplies the connection string each time.
            Dim c1 As New Cls_Conexion
            Dim resultado As Boolean
            Dim Camposestructura As Data.DataSet
            Dim dtsjson As DataSet
            inicio = 70

            Dim VARCONT_TABLAS As String
            inicio = 80
            ' Both branches send the same request, so configuraciones_maquinas and
            ' configuraciones_locales are fetched exactly like any other table.
            If nombretabla = "configuraciones_maquinas" Or nombretabla = "configuraciones_locales" Then
                inicio = 90
                VARCONT_TABLAS = conectarrstr("id=insa&emp=" + numemp + "&tab=" + nombretabla + "&idlocal=" & Id_del_Local)
                inicio = 100
            Else
                inicio = 110
                VARCONT_TABLAS = conectarrstr("id=insa&emp=" + numemp + "&tab=" + nombretabla + "&idlocal=" & Id_del_Local)
                inicio = 120
            End If
            inicio = 130
            ' When jsonadataset gives Nothing, the method returns an empty string, which DoWork's
            ' split turns into one empty entry that it skips.
            dtsjson = jsonadataset(VARCONT_TABLAS)

            inicio = 140
            If dtsjson Is Nothing Then
                inicio = 150
                Return ""
            End If
            inicio = 170
            ' The column list comes from the local schema, not from the JSON, so only columns that
            ' exist locally are written, in their ordinal order.
            If nombretabla = "empleados" Then
                inicio = 180
                If sincronizar_pass = False Then
                    inicio = 190
                    ' With sincronizar_pass off, clave is left out of the employee column list, so
                    ' neither the UPDATE nor the INSERT touches it and local passwords stay as
                    ' they are.
                    instruccion = "select column_name FROM information_schema.columns WHERE table_name = '" & nombretabla & "' and column_name<>'clave' order by ordinal_position"
                    inicio = 200
                Else
                    inicio = 210
                    instruccion = "select column_name FROM information_schema.columns WHERE table_name = '" & nombretabla & "' order by ordinal_position"
                    inicio = 220
                End If
                inicio = 230
            Else
                inicio = 240
                instruccion = "select column_name FROM information_schema.columns WHERE table_name = '" & nombretabla & "' order by ordinal_position"
                inicio = 250
            End If
            inicio = 260
            ' Camposestructura is read once per table and reused for every server row below.
            Camposestructura = c1.Ds(cadenaconexion.ToString, instruccion, nombretabla)
            inicio = 270
            ' A dataset with no tables writes nothing and returns only the entries gathered so
            ' far, which here is an empty string.
            If dtsjson.Tables.Count > 0 Then
                inicio = 280
                inicio = 290
                Dim dtscmaquinas As Data.DataTable = Nothing
                inicio = 300
                ' The local machine settings for this local are loaded once, ordered by
                ' id_configuraciones_maquinas_unico, so the loop below can check whether a setting
                ' already exists here.
                If nombretabla = "configuraciones_maquinas" Then
                    inicio = 310
                    dtscmaquinas = New Cls_Conexion().Ds(cadenaconexion.ToString, "Select * from configuraciones_maquinas where id_locales=" & Id_del_Local & " order by id_configuraciones_maquinas_unico", "confmaq").Tables("confmaq")
                    inicio = 320
                End If
                inicio = 330
                For Each row_tabla As DataRow In dtsjson.Tables(0).Rows 'Fila de los datos json
                    inicio = 340
                    ' Only configuraciones_maquinas and empleados_ctrclave_permisos get a filter,
                    ' and every other table sends each server row straight to the lookup.
                    If nombretabla = "configuraciones_maquinas" Then
                        inicio = 350
                        Dim valor_tabla_temv = row_tabla("id_configuraciones_maquinas_unico")
                        ' For the settings numbered 7 to 17, 20 and 22, a local row with the same
                        ' id_configuraciones_maquinas_unico wins, and the server row is skipped.
                        ' Every other setting number is always written from the server.
                        If valor_tabla_temv = 7 OrElse valor_tabla_temv = 8 OrElse valor_tabla_temv = 9 OrElse
                                valor_tabla_temv = 10 OrElse valor_tabla_temv = 11 OrElse valor_tabla_temv = 12 OrElse
                                valor_tabla_temv = 13 OrElse valor_tabla_temv = 14 OrElse valor_tabla_temv = 15 OrElse
                                valor_tabla_temv = 16 OrElse valor_tabla_temv = 17 OrElse
                                valor_tabla_temv = 20 OrElse valor_tabla_temv = 22 Then
                            inicio = 360
                            Dim bloqueproc As Boolean = False
                            inicio = 370
                            ' The scan goes through every local row and does not stop at the first
                            ' match. It only decides whether to skip.
                            For Each row_tem As DataRow In dtscmaquinas.Rows
                                inicio = 380
                                If row_tem("id_configuraciones_maquinas_unico") = row_tabla("id_configuraciones_maquinas_unico") Then
                                    inicio = 390
                                    bloqueproc = True
                                    inicio = 400
                                End If
                                inicio = 410
                            Next
                            inicio = 420
                            ' Jumping to continuefor skips the write and the confirmation, so the
                            ' server is not told about that row and will still list it as pending.
                            If bloqueproc = True Then
                                inicio = 430
                                GoTo continuefor
                            End If
                            inicio = 450
                        End If

                        inicio = 460
                    ElseIf nombretabla = "empleados_ctrclave_permisos" Then

                        inicio = 470
                        ' Permission rows that belong to another local are skipped without a log
                        ' entry and without confirmation.
                        If row_tabla("id_locales") <> Id_del_Local Then
                            inicio = 480
                            GoTo continuefor
                        End If
                        inicio = 500
                    End If
                    inicio = 510
                    ' The server's id is used both as the key for a later local UPDATE and as the
                    ' reg value in the confirmation.
                    Idactualizar = row_tabla("id").ToString
                    inicio = 520
                    If nombretabla = "clientes" Then
                        inicio = 530
                        ' Clients are matched by cedula rather than by id, so a client created
                        ' locally with a different id is updated and not duplicated. Because the
                        ' pattern is built with LIKE, a cedula containing % or _ can match more
                        ' than one row, and only the first match's id is used in the UPDATE below.
                        instruccion = "select * FROM " & nombretabla & " WHERE cedula like '" & row_tabla("cedula").ToString.Replace("'", "''") & "'"
                        inicio = 540
                    Else
                        inicio = 550
                        instruccion = "select * FROM " & nombretabla & " WHERE id='" & row_tabla("id").ToString.Replace("'", "''") & "'"
                        inicio = 560
                    End If
                    inicio = 570
                    ' The number of rows returned decides between UPDATE and INSERT. A missing
                    ' table or a failed query throws, and the outer handler ends the whole table.
                    Dim resultado_dat_act As Data.DataSet = c1.Ds(cadenaconexion.ToString, instruccion, nombretabla)
                    inicio = 580
                    If resultado_dat_act.Tables(0).Rows.Count > 0 Then
                        inicio = 590
                        ' The SET list is built column by column, and each value ends with a comma
                        ' that is removed once the loop is done.
                        instruccion = "update " & nombretabla & " set "
                        inicio = 600
                        'Funcion para actualizar
                        For Each row_tabla_estructura As DataRow In Camposestructura.Tables(0).Rows
                            inicio = 610
                            Dim nombre_columna_objeto As Object = Nothing
                            inicio = 620
                            Try
                                inicio = 630
                                ' The column name is read first, so the catch below can report
                                ' which column failed.
                                nombre_columna_objeto = row_tabla_estructura("column_name").ToString
                                inicio = 640
                                ' For clientes_datos, id_cliente is never updated, which keeps the
                                ' local link to the client that the INSERT branch resolved.
                                If (nombretabla = "clientes_datos") And nombre_columna_objeto = "id_cliente" Then
                                    'Cliente
                                    inicio = 650
                                Else
                                    inicio = 660
                                    ' id and idreal are never rewritten, so the row keeps the keys
                                    ' the WHERE clause relies on.
                                    If row_tabla_estructura("column_name").ToString <> "id" And row_tabla_estructura("column_name").ToString <> "idreal" Then
                                        inicio = 670
                                        ' The value is tested as a number, then as a date, then
                                        ' treated as text. A value such as "1,234" is numeric and
                                        ' is written as '1234'. A column that is missing from the
                                        ' JSON row throws, and the catch logs it and leaves that
                                        ' column out of the statement.
                                        If IsNumeric(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 680
                                            ' When sincronizar_pass includes clave, only its first
                                            ' four characters are stored. For example, "123456" is
                                            ' written as '1234', while a value shorter than four
                                            ' characters, such as "12", is left out, so the local
                                            ' password stays.
                                            If (nombretabla = "empleados") And nombre_columna_objeto = "clave" Then
                                                inicio = 690
                                                If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length < 4 Then
                                                    inicio = 700
                                                Else
                                                    inicio = 710
                                                    instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace(",", String.Empty).Substring(0, 4) & "',"
                                                    inicio = 720
                                                End If
                                                inicio = 730
                                            Else
                                                inicio = 740
                                                instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace(",", String.Empty) & "',"
                                                inicio = 750
                                            End If
                                            inicio = 760
                                        ElseIf IsDate(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 770
                                            ' The length chooses the format. A value longer than
                                            ' 10 characters is written as yyyy/MM/dd HH:mm:ss, a
                                            ' value of exactly 8 characters such as "14:30:00" is
                                            ' written as HH:mm:ss, and anything else is written as
                                            ' yyyy/MM/dd.
                                            If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length > 10 Then
                                                inicio = 780
                                                instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd HH:mm:ss") & "',"
                                                inicio = 790
                                            Else
                                                If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length = 8 Then
                                                    instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("HH:mm:ss") & "',"
                                                Else
                                                    inicio = 800
                                                    instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd") & "',"
                                                    inicio = 810
                                                End If
                                            End If
                                            inicio = 820
                                        Else
                                            inicio = 830
                                            ' Text is wrapped in single quotes, and each quote
                                            ' inside it becomes a PostgreSQL concatenation with
                                            ' chr(39). For example, it's becomes 'it' || chr(39)||
                                            ' 's'.
                                            instruccion = instruccion & row_tabla_estructura("column_name").ToString & "='" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace("'", "' || chr(39)|| '") & "',"
                                            inicio = 840
                                        End If
                                        inicio = 850
                                    End If
                                    inicio = 860
                                End If
                                inicio = 870
                            Catch ex As Exception
                                inicio = 880
                                Dim stret As String = ""
                                inicio = 890
                                If nombre_columna_objeto Is Nothing Then
                                    inicio = 900
                                    nombre_columna_objeto = "Nothing"
                                    inicio = 910
                                End If
                                inicio = 920
                                stret = ex.Message
                                inicio = 930
                                ' A failing column is logged with its name, or with "Nothing" if
                                ' the name was never read, and the rest of the row is still
                                ' written.
                                registros_actualizados = registros_actualizados & 35 & "~Error:Tablas Inferiores Estructura 1:" & nombretabla & "Nombre Columna:" & nombre_columna_objeto & ":" & stret & "|"
                                inicio = 940
                            End Try
                            inicio = 950
                        Next
                        inicio = 960
                        ' The WHERE clause drops the trailing comma first. For clientes it targets
                        ' the local id found by cedula, because the server id may differ.
                        If nombretabla = "clientes" Then
                            inicio = 970
                            instruccion = instruccion.Substring(0, instruccion.Length - 1) + " where id=" + resultado_dat_act.Tables(0).Rows(0)("id").ToString
                            inicio = 980
                        Else
                            inicio = 990
                            ' Every other table is updated by the server id, with its quotes
                            ' doubled to keep the literal intact.
                            instruccion = instruccion.Substring(0, instruccion.Length - 1) & " where id='" & Idactualizar.Replace("'", "''") & "'"
                            inicio = 1000
                        End If
                        inicio = 1010
                    Else
                        inicio = 1020
                        ' inst1actu collects column names and inst2actu collects their quoted
                        ' values, in the same order, for the INSERT.
                        Dim inst1actu As String = ""
                        inicio = 1030
                        Dim inst2actu As String = ""
                        inicio = 1040
                        For Each row_tabla_estructura As DataRow In Camposestructura.Tables(0).Rows
                            inicio = 1050
                            Dim nombre_columna_objeto As Object = Nothing
                            inicio = 1060
                            Try
                                inicio = 1070
                                ' Clients get different handling because their local id is not
                                ' copied from the server.
                                If nombretabla = "clientes" Then
                                    inicio = 1080
                                    nombre_columna_objeto = row_tabla_estructura("column_name").ToString
                                    inicio = 1090
                                    ' The id column is left out of the INSERT for clientes, so the
                                    ' server id is not stored in it.
                                    If nombre_columna_objeto = "id" Then
                                        'cliente campo id
                                        inicio = 1100
                                    ElseIf nombre_columna_objeto = "idreal" Then
                                        ' idreal receives the server id, which is later used by
                                        ' clientes_datos to find this client again.
                                        inicio = 1110
                                        inst1actu = inst1actu.Trim & row_tabla_estructura("column_name").ToString & ","
                                        inicio = 1120
                                        inst2actu = inst2actu.Trim & "'" & Idactualizar.Replace("'", "''") & "',"
                                        inicio = 1130
                                    Else
                                        inicio = 1140
                                        inst1actu = inst1actu.Trim & row_tabla_estructura("column_name").ToString & ","
                                        inicio = 1150
                                        ' The value formatting matches the UPDATE branch: commas
                                        ' are removed from numbers, dates are formatted by length,
                                        ' and quotes in text become chr(39).
                                        If IsNumeric(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 1160
                                            inst2actu = inst2actu.Trim & "'" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace(",", String.Empty) & "',"
                                            inicio = 1170
                                        ElseIf IsDate(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 1180
                                            If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length > 10 Then
                                                inicio = 1190
                                                inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd HH:mm:ss") & "',"
                                            Else
                                                If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length = 8 Then
                                                    inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("HH:mm:ss") & "',"
                                                    inicio = 1200
                                                Else
                                                    inicio = 1210
                                                    inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd") & "',"
                                                    inicio = 1220
                                                End If
                                            End If
                                            inicio = 1230
                                        Else
                                            inicio = 1240
                                            inst2actu = inst2actu.Trim & "'" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace("'", "' || chr(39)|| '") & "',"
                                            inicio = 1250
                                        End If
                                        inicio = 1260
                                    End If
                                    inicio = 1270
                                    'Else de la condicion cliente
                                Else
                                    inicio = 1280
                                    nombre_columna_objeto = row_tabla_estructura("column_name").ToString
                                    inicio = 1290
                                    ' For every table except clientes, the column name is added
                                    ' before its value is read, including id, so the server id is
                                    ' copied into the local row.
                                    inst1actu = inst1actu.Trim & row_tabla_estructura("column_name").ToString & ","
                                    inicio = 1300
                                    ' For clientes_datos, id_cliente arrives as the server's
                                    ' client id and is turned into the local client id through
                                    ' clientes.idreal.
                                    If (nombretabla = "clientes_datos") And nombre_columna_objeto = "id_cliente" Then
                                        inicio = 1310
                                        Dim idcliente As String = "0"
                                        inicio = 1320
                                        Try
                                            inicio = 1330
                                            ' The lookup uses the value the server sent, which
                                            ' must equal the idreal stored when that client was
                                            ' inserted.
                                            Dim buscarclie As String = "select id  from clientes where idreal='" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace("'", "''") & "'"
                                            inicio = 1340
                                            Dim resultclie As Data.DataSet = c1.Ds(cadenaconexion.ToString, buscarclie, "ccliente")
                                            inicio = 1350
                                            ' If no client matches or the lookup throws, idcliente
                                            ' stays "0", and that value is inserted.
                                            If resultclie.Tables(0).Rows.Count > 0 Then
                                                inicio = 1360
                                                idcliente = resultclie.Tables(0).Rows(0)(0).ToString
                                                inicio = 1370
                                            End If
                                            inicio = 1380
                                        Catch ex As Exception
                                            inicio = 1390
                                        End Try
                                        inicio = 1400
                                        inst2actu = inst2actu.Trim & "'" & idcliente & "',"
                                        inicio = 1410
                                    Else
                                        inicio = 1420
                                        If IsNumeric(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 1430
                                            inst2actu = inst2actu.Trim & "'" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace(",", String.Empty) & "',"
                                            inicio = 1440
                                        ElseIf IsDate(row_tabla(row_tabla_estructura("column_name").ToString).ToString) = True Then
                                            inicio = 1450
                                            If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length > 10 Then
                                                inicio = 1460
                                                inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd HH:mm:ss") & "',"
                                            Else
                                                If row_tabla(row_tabla_estructura("column_name").ToString).ToString.Length = 8 Then
                                                    inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("HH:mm:ss") & "',"
                                                    inicio = 1470
                                                Else
                                                    inicio = 1480
                                                    inst2actu = inst2actu.Trim & "'" & Convert.ToDateTime(row_tabla(row_tabla_estructura("column_name").ToString).ToString).ToString("yyyy/MM/dd") & "',"
                                                    inicio = 1490
                                                End If
                                            End If
                                            inicio = 1500
                                        Else
                                            inicio = 1510
                                            inst2actu = inst2actu.Trim & "'" & row_tabla(row_tabla_estructura("column_name").ToString).ToString.Replace("'", "' || chr(39)|| '") & "',"
                                            inicio = 1520
                                        End If
                                        inicio = 1530
                                    End If
                                    inicio = 1540
                                End If
                                inicio = 1550
                            Catch ex As Exception
                                inicio = 1560
                                Dim stret As String = ""
                                inicio = 1570
                                If nombre_columna_objeto Is Nothing Then
                                    inicio = 1580
                                    nombre_columna_objeto = "Nothing"
                                    inicio = 1590
                                End If
                                inicio = 1600
                                stret = ex.Message
                                inicio = 1610
                                ' The message says Estructura 2 to tell INSERT-building errors
                                ' apart from the UPDATE ones logged as Estructura 1.
                                registros_actualizados = registros_actualizados & 35 & "~Error:Tablas Inferiores Estructura 2:" & nombretabla & "Nombre Columna:" & nombre_columna_objeto & ":" & stret & "|"
                                inicio = 1620
                            End Try
                            inicio = 1630
                        Next
                        inicio = 1640
                        ' Both lists end with a comma, so the last character is cut before the
                        ' lists are joined into the statement.
                        inst1actu = inst1actu.Substring(0, inst1actu.Length - 1)
                        inicio = 1650
                        inst2actu = inst2actu.Substring(0, inst2actu.Length - 1)
                        inicio = 1660
                        ' For example, columns a and b with values 1 and x give insert into t
                        ' (a,b) values ('1','x').
                        instruccion = "insert into " & nombretabla & " (" & inst1actu & ") values (" & inst2actu & ")"
                        inicio = 1670
                    End If
                    inicio = 1680
                    ' LimpiarNull runs the built statement, and its Boolean result alone decides
                    ' between the success and failure entries.
                    resultado = c1.LimpiarNull(cadenaconexion.ToString, instruccion)
                    inicio = 1690
                    ' The success entry is added before confirmation, so a row can be logged with
                    ' 50 and then with 30 if the server cannot be reached.
                    If resultado = True Then
                        inicio = 1700
                        registros_actualizados = registros_actualizados & 50 & "~Registo actualizado Correctamente|"
                        inicio = 1710
                        Dim Hoja_dato_recibido As String = ""
                        inicio = 1720
                        Dim httprequesthttps As String
                        ' The https flag chooses the scheme. link1 is the server found by
                        ' UbicarServidor in DoWork, and mihal and Id_del_Local identify this
                        ' terminal to the server.
                        If Variables.mod_variables.https = True Then
                            httprequesthttps = "https://" & link1.Trim & "/sincronizador1.php?id=actada&emp=" + mihal + "&reg=" + Idactualizar + "&tab=" + nombretabla + "&local=" & Id_del_Local
                        Else
                            httprequesthttps = "http://" & link1.Trim & "/sincronizador1.php?id=actada&emp=" + mihal + "&reg=" + Idactualizar + "&tab=" + nombretabla + "&local=" & Id_del_Local
                        End If
                        ' The reply body is read and kept but never checked. Only a request
                        ' failure counts as an error.
                        Try
                            inicio = 1730
                            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(httprequesthttps)
                            inicio = 1740
                            Dim response As System.Net.WebResponse = request.GetResponse()
                            inicio = 1750
                            Dim reader As StreamReader = New StreamReader(response.GetResponseStream())
                            inicio = 1760
                            Using reader
                                inicio = 1770
                                Hoja_dato_recibido = reader.ReadToEnd
                                inicio = 1780
                                reader.Close()
                                inicio = 1790
                            End Using
                        Catch ex As Exception
                            ' A failed confirmation leaves the local write in place, so the server
                            ' may send the same row again in a later run, where it will take the
                            ' UPDATE path.
                            registros_actualizados = registros_actualizados & 30 & "~Error al confirmar el registro " & Idactualizar & "|"
                        End Try
                        inicio = 1800
                    Else
                        inicio = 1810
                        ' Nothing is sent to the server for a failed write, so the row stays
                        ' pending there.
                        registros_actualizados = registros_actualizados & 30 & "~Error en actualizar el registro |"
                        inicio = 1820
                    End If
' The skipped rows from the machine-settings and permissions checks land here and move on to the
' next server row.
continuefor:
                    inicio = 1830
                Next
                inicio = 1840
            End If
            inicio = 1850
        Catch ex As Exception
            inicio = 1860
            Dim stret As String = ""
            inicio = 1870
            stret = ex.Message
            inicio = 1880
            ' An exception outside the per-column handlers ends this table. Entries gathered
            ' before it are kept, followed by this 35 entry with the table name.
            registros_actualizados = registros_actualizados & 35 & "~Error:Tablas Inferiores:" & nombretabla & ":" & stret & "|"
            inicio = 1890
        Finally
            inicio = 1900

        End Try
        inicio = 1910

        ' The string keeps its trailing "|", which DoWork removes before splitting it into
        ' entries.
        Return registros_actualizados
    End Function

End Class
End Namespace
