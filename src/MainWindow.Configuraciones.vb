Imports Errores.mod_errores
Imports Variables
Imports Newtonsoft.Json
Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "configuraciones "
    ''' <summary>
    ''' For every store whose activo field is the text "t", pairs each unique setting with the
    ''' store's local row. When the local row exists but the web service holds a different id, a new
    ''' remote record is created, and the local row is detached (id_locales=0) if a new id came back
    ''' and differs. When no local row exists, the remote row is copied down if present; otherwise both
    ''' sides are created from valor_defecto, with "" when it is null.
    ''' </summary>
    Private Sub ConfLocal()

        Dim idabajo As Long
        Dim jsonLocales As String
        Dim jsonConf As String
        Dim dsjson As DataSet
        Dim dsjsonConf As DataSet
        Dim dt As DataTable
        Dim dtConf As DataTable
        Dim idLocal As Long
        Dim idConfLocalUnica As Long
        Dim dr As DataRow
        Dim drConf As DataRow
        Dim resp As String
        Dim valor As String
        ' Holds the three lookup fields: 0 is the "true"/"False" flag, 1 the local id, 2 the
        ' value.
        Dim arrayresp() As String
        Dim idabajoTablaArriba As Long
        Dim resultado As Boolean
10:     Dim msg As New MessageSincronizacionBaseIdeal()
20:     jsonLocales = ApiConf("id=8&ne=" & numemp & "&t=locales")
30:     dsjson = jsonadataset(jsonLocales)
40:     dt = dsjson.Tables(0)
60:     jsonConf = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_locales_unico")
70:     dsjsonConf = jsonadataset(jsonConf)
80:     dtConf = dsjsonConf.Tables(0)

100:    For Each dr In dt.Rows
            'Analizamos Los Locales Activos
110:        If dr.Item("activo") = "t" Then
120:            idLocal = dr.Item("id")
130:            For Each drConf In dtConf.Rows
                    ' Each setting runs in its own Try, so one failure is logged and the loop
                    ' moves on to the next setting and store.
                    Try
150:                    idConfLocalUnica = drConf.Item("id")
160:                    resp = Existe_idConfLocalUnico_EnTablaAbajo(idConfLocalUnica, idLocal)

                        'Condificion de la Primera Celda
170:                    arrayresp = resp.Split("|")
180:                    valor = arrayresp(2)

190:                    If arrayresp(0) = "true" Then

200:                        idabajo = arrayresp(1)

210:                        resultado = Existe_idConfLocalUnico_EnTablaArriba(idabajo, idConfLocalUnica, idLocal)

220:                        If resultado = False Then


                                ' Insertamos Aqui el Tema Arriba y Abajo.
230:                            idabajoTablaArriba = InsertarRegistroArribayAbajo(idLocal, idConfLocalUnica, arrayresp(2))

240:                            If idabajoTablaArriba > 0 AndAlso CLng(arrayresp(1)) <> idabajoTablaArriba Then
250:                                resultado = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "Update configuraciones_locales set id_locales=0 where id=" & idabajo)
                                End If
                                'Si no existe, tenemos tambie? que insertar Arriba.
                            Else
                                'Pena Si de verdad existe tenemos que ver si el registro arriba es el mismo
                                ' Si no es el mismo tenemos que ver en que columna lo metemos o Actualizamos

                            End If

                        Else
                            'Quiere decir que no se encontro el id_LocalUnico , ahora hay que tratar de buscar por el valor y el idRemoto

300:                        idabajoTablaArriba = Existe_idConfLocalUnico_EnTablaArriba(idConfLocalUnica, idLocal)

310:                        If idabajoTablaArriba > 0 Then
                                'Si existe el id_abajo=idarriba y lo actualizar el id_arriba para guardar el id_local
315:                            valor = jsonadataset(ApiConf("id=8&ne=" & numemp & "&t=configuraciones_locales")).Tables(0).Select("id in (" & idabajoTablaArriba & ")")(0).Item("valor").ToString
320:                            If InsertarValorIdLocalAbajo(idLocal, idConfLocalUnica, valor, idabajoTablaArriba) <> 0 Then

                                Else

                                End If

                            Else
                                ' a pesar que puede existir arriba el conf_locales_unico, no tiene ningun registro de valor entonces lo tenemos que insertar 
                                ' rollback tambien ya que actualizaria dos registros.
                                Dim val As String
380:                            If drConf.Item("valor_defecto") Is DBNull.Value Then
390:                                val = ""
                                Else
410:                                val = drConf.Item("valor_defecto")
                                End If

430:                            idabajoTablaArriba = InsertarRegistroArribayAbajo(idLocal, idConfLocalUnica, val)

440:                            If idabajoTablaArriba > 0 Then


                                Else

                                End If


                            End If

                        End If

                    Catch ex As Exception
                        ' Err.Erl reports the last numeric line label reached, which is why the
                        ' steps carry labels.
                        SaveError("Sincronizador", "MainWindow", "ConfLocal", "Sub", "", Err.Erl.ToString, ex, "")
                    End Try

                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns "true|id|valor" when the store has a local row for the setting, otherwise "False||".
    ''' Both forms split into three fields, so index 2 is always valid. A value containing "|" comes
    ''' back cut at its first pipe.
    ''' </summary>
    Private Function Existe_idConfLocalUnico_EnTablaAbajo(idConfLocalUnica As Long, idLocal As Long) As String
        Try
            Dim res As DataSet

10:         res = New Cls_Conexion().Ds(cadenaconexion.ToString, "Select * from configuraciones_locales where id_locales=" & idLocal & " and id_configuraciones_locales_unico=" & idConfLocalUnica, "conf")
20:         If res.Tables.Count = 0 Then
30:             Return "False||"
            Else
                Dim dt As DataTable
50:             dt = res.Tables(0)
60:             If dt.Rows.Count > 0 Then
70:                 Return "true|" & dt.Rows(0).Item("id") & "|" & dt.Rows(0).Item("valor")
                Else
90:                 Return "False||"
                End If
            End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Existe_idConfLocalUnico_EnTablaAbajo", "Function", "System.String", Err.Erl.ToString, ex, "")
            ' A Nothing result makes the caller's Split throw, and the caller's Catch skips that
            ' setting.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' True when the remote row for this store and setting has the same id as the local row, and
    ''' also after any re-link attempt, whatever its outcome. False only when the service returns no
    ''' table or no matching row.
    ''' </summary>
    Private Function Existe_idConfLocalUnico_EnTablaArriba(id_Abajo As Long, idConfLocalUnica As Long, idLocal As Long) As Boolean
        Try
            Dim res As DataSet
            Dim respuesta As String
10:         respuesta = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_locales")
20:         res = jsonadataset(respuesta)

30:         If res.Tables.Count > 0 Then
                Dim dt As DataTable

40:             dt = res.Tables(0)
                Dim dr() As DataRow
                ' Only the first matching remote row is used, and any further duplicates are
                ' ignored.
                dr = dt.Select("id_locales in (" & idLocal & ") and  id_configuraciones_locales_unico in (" & idConfLocalUnica & ")")
50:             If dr.Count > 0 Then

60:                 If dr(0).Item("id") = id_Abajo Then
70:                     Return True
                        ' No hay necesidad de Hacer Una actualizacion arriba
                    Else
                        '   No existe con ese id
                        ' Que pasaria si en el Arriba ya existe el mismo idLocalUnico y el mismo idLocal
                        ' resulta que que si existe o no, es hay que hacer el rollback y actualizar

                        Dim rta As Boolean

90:                     rta = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "Update configuraciones_locales set idreal=0 , id_locales=0 where id=" & id_Abajo)
100:                    If rta = False Then

                        End If

                        ' The local copy reuses the remote id as its own id, so counting that id
                        ' decides between insert and update.
                        Dim can As Integer

120:                    can = New Cls_Conexion().RetEscalar(cadenaconexion.ToString, "Select count(*) from configuraciones_locales where id=" & CLng(dr(0).Item("id")))
130:                    If can = 0 Then

                            Dim resultado As Integer
140:                        resultado = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "INSERT INTO configuraciones_locales(id, id_configuraciones_locales_unico, valor, idreal, id_locales) VALUES (" & CLng(dr(0).Item("id")) & "," & idConfLocalUnica & ",'" & Replace(dr(0).Item("valor").ToString(), "'", "''") & "', " & CLng(dr(0).Item("id")) & "," & idLocal & ") returning id;")
150:                        If resultado < 1 Then
160:                            Return True
                            End If
                            ' Reached whether or not the insert reported success.
                            Return True
                        Else

                            ' A True result converts to -1 in VB, so 0 - (-1) gives id = 1 and
                            ' passes the check below.
                            Dim id As Long
                            ' se actualizan aqui los campos
                            'Si tienen el mismo valor de idConfLocalUnico , se actualiza la configuraciones_locales,
                            ' Independientemente de el Idreal , aqui lo que se predica es que puede que no sea el mismo id el que exista arriba pero si el que haya creado
                            'primero ;
200:                        id = 0 - New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "update configuraciones_locales set id_configuraciones_locales_unico=" & idConfLocalUnica & ",valor='" & Replace(dr(0).Item("valor").ToString(), "'", "''") & "', idreal=" & CLng(dr(0).Item("id")) & ",id_locales=" & idLocal & " where id=" & CLng(dr(0).Item("id")))
210:                        If id > 0 Then
220:                            Return True
                            Else
                                'No se pudo actualizar el arriba , ocurre un error
                            End If
                            'Cuando no Actualice
                        End If

                        ' De Ser el Valor diferente y estar el id_abajo<>idark entonces hay q hacer una actualizacion
                        ' Tendriamos Que Comparar ambos id Locales Unicos , sino y ambos idLocales son diferentes es un registro distinto
260:                    Return True
                    End If

                Else
290:                Return False ' Cuando no Existe Hay que hacer una insercion
                End If
            Else
320:            Return False

            End If

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Existe_idConfLocalUnico_EnTablaArriba", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same name, two arguments: returns the remote id for this store and setting, or 0 when there
    ''' is none or the request fails. The caller treats any value &gt; 0 as found.
    ''' </summary>
    Private Function Existe_idConfLocalUnico_EnTablaArriba(idConfLocalUnica As Long, idLocal As Long) As Long
        Try
            Dim res As DataSet
            Dim respuesta As String
10:         respuesta = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_locales")
20:         res = jsonadataset(respuesta)

30:         If res.Tables.Count > 0 Then
                Dim dt As DataTable
40:             dt = res.Tables(0)
                Dim dr() As DataRow

                dr = dt.Select("id_locales in (" & idLocal & ") and  id_configuraciones_locales_unico in (" & idConfLocalUnica & ")")
50:             If dr.Count > 0 Then

60:                 Return dr(0).Item("id")
                Else
                    '   No existe con ese id
80:                 Return 0
                End If
            Else
110:            Return 0
            End If



        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "Existe_idConfLocalUnico_EnTablaArriba", "Function", "System.Int64", Err.Erl.ToString, ex, "")
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Updates (tp=u) when a remote row matches idabajo on id_configuraciones_globales_unico,
    ''' otherwise inserts (tp=i). Failure is recognised only by the text "Error en la consulta",
    ''' compared case-insensitively.
    ''' </summary>
    Private Function InsertarActualizar_RegistroArriba(idabajo As Long, idLocal As Long, idConfiguracionLocalUnica As Long, valor As String) As Boolean
        Try
            Dim res As DataSet
            Dim resp As String
            Dim resp2 As String
10:         resp = ApiConf("id=8&ne=" & numemp & "&t=configuraciones_locales")
20:         res = jsonadataset(resp)
            ' Tables(0) is read without a count check, so an empty response throws and the
            ' function returns False.
            Dim dt As DataTable

30:         dt = res.Tables(0)
            Dim dr() As DataRow

40:         dr = dt.Select("id_configuraciones_globales_unico in (" & idabajo & ")")
50:         If dr.Count > 0 Then
60:             resp2 = ApiConf("id=11&t=configuraciones_locales&e=" & numemp & "&i=" & idabajo & "&v=" & Uri.EscapeDataString(valor) & "&l=" & idLocal & "&icu=" & idConfiguracionLocalUnica & "&tp=u")
70:             If InStr(resp2, "Error en la consulta", CompareMethod.Text) > 0 Then
80:                 Return False
                Else
100:                Return True
                End If
            Else

130:            resp2 = ApiConf("id=11&t=configuraciones_locales&e=" & numemp & "&i=" & idabajo & "&v=" & Uri.EscapeDataString(valor) & "&l=" & idLocal & "&icu=" & idConfiguracionLocalUnica & "&tp=i")
140:            If InStr(resp2, "Error en la consulta", CompareMethod.Text) > 0 Then
150:                Return False
                Else
170:                Return True
                End If

            End If

        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "InsertarActualizar_RegistroArriba", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The service creates the record and answers with its new id. That same number becomes both id
    ''' and idreal locally, so the two sides share one key. Returns 0 when the local insert fails.
    ''' </summary>
    Private Function InsertarRegistroArribayAbajo(idLocal As Long, idConfLocalUnica As Long, Valor As String) As Long
        Try
            Dim resp As String
10:         resp = ApiConf("id=10&t=configuraciones_locales&v=" & Uri.EscapeDataString(Valor) & "&e=" & numemp & "&l=" & idLocal & "&icu=" & idConfLocalUnica)
20:         If IsNumeric(resp) Then
                ' setval with true makes the next nextval on the named sequence return max+1. For
                ' example, a max of 57 gives 58.
                Dim resul As Boolean
30:             resul = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "Insert into configuraciones_locales(id,id_configuraciones_locales_unico,valor,idreal,id_locales) values ( " & resp & "," & idConfLocalUnica & ",'" & Replace(Valor, "'", "''") & "'," & resp & "," & idLocal & ")")
35:             If resul = False Then Return 0
                ' Read after the insert so the maximum includes the id just written.
                Dim maxlocal As Long
40:             maxlocal = New Cls_Conexion().RetEscalar(cadenaconexion.ToString, "Select max(id) as cont from configuraciones_locales")

50:             resul = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "SELECT pg_catalog.setval('configuraciones_locales_id_seq'," & maxlocal & ", true);")

            End If
70:         Return resp
        Catch ex As Exception
            ' A non-numeric reply also ends here: returning resp as Long throws on conversion, so
            ' callers receive 0.
            SaveError("Sincronizador", "MainWindow", "InsertarRegistroArribayAbajo", "Function", "System.Int64", Err.Erl.ToString, ex, "")
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Copies a remote row locally under its remote id idReal, inserting when that id is absent and
    ''' updating otherwise. Returns -1 on success and 0 on failure, including errors.
    ''' </summary>
    Private Function InsertarValorIdLocalAbajo(idLocal As Long, idConfLocalUnica As Long, Valor As String, idReal As Long) As Long
        Try
            Dim cant As Integer
10:         cant = New Cls_Conexion().RetEscalar(cadenaconexion.ToString, "Select count(*) from configuraciones_locales where id=" & idReal)
20:         If cant = 0 Then

                ' A True result counts as success on insert. On the update path the result must
                ' convert to -1, which is what True becomes.
                Dim resul As Boolean

30:             resul = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "INSERT INTO configuraciones_locales(id, id_configuraciones_locales_unico, valor, idreal, id_locales) VALUES (" & idReal & "," & idConfLocalUnica & ",'" & Replace(Valor, "'", "''") & "', " & idReal & "," & idLocal & ") returning id;")


40:             If resul = True Then
50:                 Return -1
                Else
70:                 Return 0
                End If
            Else
                'Paso siento raro Ya existe
                Dim contar As Long
100:            contar = New Cls_Conexion().SQLRollBack(cadenaconexion.ToString, "update configuraciones_locales set id_configuraciones_locales_unico=" & idConfLocalUnica & ",valor='" & Replace(Valor, "'", "''") & "', idreal=" & idReal & ",id_locales=" & idLocal & " where id=" & idReal)
110:            If contar = -1 Then
120:                Return -1
                Else
140:                Return 0
                End If
            End If
        Catch ex As Exception
            SaveError("Sincronizador", "MainWindow", "InsertarValorIdLocalAbajo", "Function", "System.Int64", Err.Erl.ToString, ex, "")
            Return 0
        End Try

    End Function
    Private Sub ConfMaquina()


    End Sub
#End Region


End Class
End Namespace
