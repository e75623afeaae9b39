' Compares each configured table's rows in DTCloud against the matching rows in DTIdeal for
' numemp, and repairs differences through ApiConf requests. For every entry in ListaTablasDatos it
' fetches both sides as JSON, turns them into DataSets with jsonadataset, and walks the cloud rows
' by id. When a matching row exists, each listed field is compared by its declared type, and a
' mismatch sends the cloud value to ActualizarValor. When no match exists, the row is created with
' its id and then filled field by field. Every step is reported through BgIdeal.ReportProgress,
' and failures are logged with SaveError or swallowed so the pass keeps going.
Imports System.Windows
Imports System.Windows.Threading
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Documents
Imports Xceed.Ftp
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports Errores.mod_errores

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Takes no arguments and reads the shared ListaTablasDatos, numemp and BgIdeal, so these must
    ''' be set before it runs. In every update and insert shown, the value sent comes from the cloud
    ''' row.
    ''' </summary>
    Private Sub AnalisisEstructura()

        ' This instance is replaced before every report, so each report gets its own object and
        ' later assignments never change a message already handed to ReportProgress.
        Dim MensajeBaseCloud As New MessageSincronizacionBaseIdeal
        Try
            ' Campos and TipoDato are read as parallel lists: the type at position n governs the
            ' field at position n. An exception that no inner handler catches, for example when
            ' the first response holds no table so Tables(0) fails, falls into the empty Catch at
            ' the end of this table, and the loop moves on to the next table without a log.
            For Each itemTabla In ListaTablasDatos
                Try
                    Dim Tabla As String = ""
                    Dim Campos As New List(Of String)
                    Dim TipoDatoCampos As New List(Of String)
                    Dim DTVCloud, DTVIdeal As DataSet
                    Dim DTIdeal As DataTable
                    Dim DTCloud As DataTable
                    Tabla = itemTabla.Tabla
                    Campos = itemTabla.Campos
                    TipoDatoCampos = itemTabla.TipoDato
                    MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                    MensajeBaseCloud.Mensaje = "Analizando Tabla:"
                    MensajeBaseCloud.Tabla = Tabla
                    MensajeBaseCloud.Estado = EstadoSincronizacion.AnalizandoEstructuraDeTabla
                    ' Estado is passed both as the progress value and inside the message, so a
                    ' handler can switch on either.
                    BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                    ' The first request names only the table. Its JSON is parsed, and the first
                    ' table of the result is taken as the cloud rows.
                    Dim json As String = ApiConf("id=5&tab=" + Tabla)
                    DTVCloud = jsonadataset(json)
                    DTCloud = DTVCloud.Tables(0)

                    ' The second request also carries numemp. An empty DataSet is allowed here and
                    ' leaves DTIdeal Nothing, which sends every cloud row to the insert path.
                    json = ApiConf("id=8&ne=" + numemp + "&t=" + Tabla)
                    DTVIdeal = jsonadataset(json)
                    If DTVIdeal.Tables.Count = 0 Then
                        DTIdeal = Nothing

                    Else
                        DTIdeal = DTVIdeal.Tables(0)
                    End If


                    Try
                        ' Cloud rows drive the pass, so rows that exist only in DTIdeal are never
                        ' visited.
                        For Each DR In DTCloud.Rows

                            Try
                                ' The id is converted to Long; a DBNull id throws and is logged by
                                ' the row-level catch.
                                Dim idCloud As Long = DR("id")
                                Dim RowsIdeal() As DataRow
                                If DTIdeal Is Nothing Then
                                    GoTo ingresarDatos
                                Else
                                    ' An ideal table with no rows also leaves RowsIdeal Nothing,
                                    ' so the row is inserted.
                                    If DTIdeal.Rows.Count = 0 Then
                                        RowsIdeal = Nothing
                                    Else
                                        ' For idCloud 42 the filter is "id in (42)". Only the
                                        ' first match, RowsIdeal(0), is compared below.
                                        RowsIdeal = DTIdeal.Select("id in (" & idCloud & ")")
                                    End If

                                    If RowsIdeal IsNot Nothing AndAlso RowsIdeal.Length > 0 Then

                                        Try
                                            Dim ic As Integer = 0
                                            ' ic keeps TipoDatoCampos in step with Campos. A
                                            ' field that fails (for example past the end of a
                                            ' shorter TipoDato) is logged, and the next field
                                            ' is compared.
                                            For Each CampoIndividual As String In Campos
                                                Try
                                                    MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                                                    MensajeBaseCloud.Tabla = Tabla
                                                    MensajeBaseCloud.Campo = idCloud & "-" & CampoIndividual

                                                    ' For boolean fields only the text "t" counts as
                                                    ' true; DBNull and any other value count as false.
                                                    ' So DBNull on one side and "f" on the other compare
                                                    ' equal, and nothing is updated.
                                                    If TipoDatoCampos(ic) = "boolean" Then
                                                        Dim ben As Boolean
                                                        Dim banIdeal As Boolean
                                                        If RowsIdeal(0).Item(CampoIndividual) Is DBNull.Value Then
                                                            banIdeal = False
                                                        ElseIf RowsIdeal(0).Item(CampoIndividual) = "t" Then
                                                            banIdeal = True
                                                        Else
                                                            banIdeal = False
                                                        End If

                                                        If DR(CampoIndividual) Is DBNull.Value Then
                                                            ben = False
                                                        ElseIf DR(CampoIndividual) = "t" Then
                                                            ben = True
                                                        Else
                                                            ben = False
                                                        End If
                                                        If banIdeal = ben Then
                                                            MensajeBaseCloud.Mensaje = "Dato Correcto:"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaCorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                        Else
                                                            MensajeBaseCloud.Mensaje = "Dato Incorrecto"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaIncorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                            ' ActualizarValor receives the cloud value, the
                                                            ' field, numemp and the row id, with the marker "u"c
                                                            ' and the type name. The three branches below call
                                                            ' it the same way.
                                                            ActualizarValor(Tabla, ben, CampoIndividual, numemp, idCloud, "u"c, "boolean")
                                                        End If
                                                    ElseIf TipoDatoCampos(ic) = "double precision" Then
                                                        Dim dpi As Double = IIf(IsDBNull(RowsIdeal(0).Item(CampoIndividual)), 0, RowsIdeal(0).Item(CampoIndividual))
                                                        ' Dots in the cloud value become commas before the
                                                        ' conversion to Double, so a cloud "12.5" is
                                                        ' converted from "12,5", while the ideal value is
                                                        ' converted as it comes. DBNull on either side
                                                        ' becomes 0, so a null against 0 compares equal.
                                                        Dim dpc As Double = IIf(IsDBNull(DR(CampoIndividual)), 0, DR(CampoIndividual).ToString.Replace(".", ","))
                                                        If dpi = dpc Then
                                                            MensajeBaseCloud.Mensaje = "Dato Correcto:"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaCorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                        Else
                                                            MensajeBaseCloud.Mensaje = "Dato Incorrecto"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaIncorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                            ActualizarValor(Tabla, dpc, CampoIndividual, numemp, idCloud, "u"c, "double precision")
                                                        End If
                                                    ElseIf TipoDatoCampos(ic) = "bigint" Then
                                                        ' Here too DBNull becomes 0, so a null bigint
                                                        ' matches a stored 0 and triggers no update.
                                                        Dim bii As Long = IIf(IsDBNull(RowsIdeal(0).Item(CampoIndividual)), 0, RowsIdeal(0).Item(CampoIndividual))
                                                        Dim bic As Long = IIf(IsDBNull(DR(CampoIndividual)), 0, DR(CampoIndividual))

                                                        If bii = bic Then
                                                            MensajeBaseCloud.Mensaje = "Dato Correcto:"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaCorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                        Else
                                                            MensajeBaseCloud.Mensaje = "Dato Incorrecto"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaIncorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                            ActualizarValor(Tabla, bic, CampoIndividual, numemp, idCloud, "u"c, "bigint")
                                                        End If

                                                    Else

                                                        ' Every type not named above is compared as text,
                                                        ' with DBNull read as "", so null and empty text
                                                        ' match. Updates from this branch are sent with the
                                                        ' type "text" whatever the declared type is.
                                                        Dim sii As String = IIf(IsDBNull(RowsIdeal(0).Item(CampoIndividual)), "", RowsIdeal(0).Item(CampoIndividual))
                                                        Dim sic As String = IIf(IsDBNull(DR(CampoIndividual)), "", DR(CampoIndividual))
                                                        If sii = sic Then
                                                            MensajeBaseCloud.Mensaje = "Dato Correcto:"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaCorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                        Else
                                                            MensajeBaseCloud.Mensaje = "Dato Incorrecto"
                                                            MensajeBaseCloud.Estado = EstadoSincronizacion.EstructuraTablaIncorrecta
                                                            BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                                            ActualizarValor(Tabla, sic, CampoIndividual, numemp, idCloud, "u"c, "text")
                                                        End If


                                                    End If

                                                Catch ex As Exception
                                                    SaveError("Sincronizador", "MainWindow", "AnalisisEstructura", "Sub", "", Err.Erl.ToString, ex, "")
                                                End Try
                                                ic = ic + 1
                                            Next
                                        Catch ex As Exception

                                        End Try

                                        ' Once the fields are compared, the row skips the insert
                                        ' block and goes straight to the end of its Try.
                                        GoTo FinBusqueda

                                    End If
ingresarDatos:
                                    ' Selects the same cloud row again by its id. If several cloud
                                    ' rows share the id, the values of the first one are inserted.
                                    Dim RowCloud() As DataRow = DTCloud.Select("id in (" & idCloud & ")")


                                    MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                                    MensajeBaseCloud.Mensaje = "Ingresando Registro Faltante"
                                    MensajeBaseCloud.Campo = idCloud
                                    MensajeBaseCloud.Estado = EstadoSincronizacion.Registro_Insertando
                                    BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)

                                    ' The row is first created with only its id, using ta=i and
                                    ' td=bigint. InStr returns 0 when the text is absent, so any
                                    ' response containing "Error" in any letter case counts as a
                                    ' failure, and then no field is sent.
                                    Dim insert As String = ApiConf("id=6&t=" & Tabla & "&c=id&v=" & idCloud & "&e=" & numemp & "&i=" & idCloud & "&ta=i&td=bigint")
                                    If InStr(insert, "Error", CompareMethod.Text) = 0 Then
                                        Dim ic As Integer = 0
                                        ' There is no Try per field here. An exception, for
                                        ' example when TipoDatoCampos is shorter than Campos,
                                        ' leaves this loop and is logged by the row-level catch,
                                        ' so the rest of this row's fields are not sent.
                                        For Each CampoIndividual As String In Campos
                                            ' Each field is sent as its own request with ta=u.
                                            ' Uri.EscapeDataString keeps characters such as & or =
                                            ' in the data from splitting the query string, and a
                                            ' DBNull value is sent as empty text.
                                            insert = ApiConf("id=6&t=" & Tabla & "&c=" & CampoIndividual & "&v=" & Uri.EscapeDataString(RowCloud(0).Item(CampoIndividual).ToString) & "&e=" & numemp & "&i=" & idCloud & "&ta=u&td=" & TipoDatoCampos(ic))
                                            If InStr(insert, "Error", CompareMethod.Text) > 0 Then
                                                MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                                                MensajeBaseCloud.Mensaje = "Error al ingresar valor en registro faltante"
                                                MensajeBaseCloud.Campo = idCloud & "-" & CampoIndividual
                                                MensajeBaseCloud.Estado = EstadoSincronizacion.Registro_ErrorAlInsertarCampoEnRegistro
                                                BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                            Else
                                                MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                                                MensajeBaseCloud.Mensaje = "Campo del registro ingresado correctamente"
                                                MensajeBaseCloud.Campo = idCloud & "-" & CampoIndividual
                                                MensajeBaseCloud.Estado = EstadoSincronizacion.REgistro_InsertadoCorrecatamenta
                                                BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)

                                            End If

                                            ic = ic + 1
                                        Next
                                    Else
                                        ' A failed row creation is reported with the same state as
                                        ' a failed field, and the message carries only the id.
                                        MensajeBaseCloud = New MessageSincronizacionBaseIdeal
                                        MensajeBaseCloud.Mensaje = "Error al insertar registro faltante"
                                        MensajeBaseCloud.Campo = idCloud
                                        MensajeBaseCloud.Estado = EstadoSincronizacion.Registro_ErrorAlInsertarCampoEnRegistro
                                        BgIdeal.ReportProgress(MensajeBaseCloud.Estado, MensajeBaseCloud)
                                    End If
                                End If
' Every exception for this row is caught and logged, and the loop moves on to the next cloud row.
FinBusqueda:
                            Catch ex As Exception
                                SaveError("Sincronizador", "MainWindow", "AnalisisEstructura", "Sub", "", Err.Erl.ToString, ex, "")
                            End Try

                        Next

                    Catch ex As Exception

                    End Try

                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
