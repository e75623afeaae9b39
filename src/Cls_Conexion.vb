' Runs PostgreSQL work through Npgsql, where every method takes a full connection string, opens
' its own connection, runs one statement and closes it again. Errors become return values such as
' False or Nothing, and every method except Conectarse logs them through SaveError, with Err.Erl
' reporting the numbered line label that failed. Conectarse, LimpiarNull and Ds reassign the
' shared field _con, while SQLRollBack and RetEscalar keep their connection in a local variable.
Imports System.Data
Imports Npgsql
Imports Errores.mod_errores

Namespace Sincronizador
Public Class Cls_Conexion
    Private _con As New NpgsqlConnection
    ''' <summary>
    ''' Only probes the connection string: it returns True if the connection opens and False on any
    ''' exception, which is not logged.
    ''' </summary>
    Public Function Conectarse(ByVal ruta As String) As Boolean
10:     Try
20:         _con = New NpgsqlConnection(ruta)
30:         _con.Open()
40:         _con.Close()
50:         Conectarse = True
        Catch
70:         Conectarse = False
        End Try
    End Function
    ''' <summary>
    ''' Executes sql as a non-query in a transaction, committing and returning True on success, or
    ''' rolling back and logging on failure; Finally closes the connection in every case.
    ''' </summary>
    Public Function LimpiarNull(ByVal ruta As String, ByVal sql As String) As Boolean
        Dim tran As NpgsqlTransaction
        Dim comm As NpgsqlCommand
        Dim resultado As Boolean
10:     resultado = False
20:
        ' abre conexio
30:     Try
40:
50:         _con = New NpgsqlConnection(ruta)
60:         _con.Open()
70:         tran = _con.BeginTransaction
80:         Try
90:             comm = New NpgsqlCommand(sql, _con)
100:            comm.ExecuteNonQuery()
110:            tran.Commit()
120:            resultado = True
130:
            Catch ex As Exception
140:            tran.Rollback()
                SaveError("Sincronizador", "Cls_Conexion", "LimpiarNull", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
150:
            End Try
160:
        Catch ex As Exception
            ' Catches failures that happen before the transaction exists, such as a connection
            ' that will not open.
            SaveError("Sincronizador", "Cls_Conexion", "LimpiarNull", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
        Finally
170:        _con.Close()
180:
        End Try
190:    Return resultado
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty DataSet, when the query fails, so callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function Ds(ByVal ruta As String, ByVal sql As String, ByVal tabla As String) As DataSet
        Dim resultado As DataSet
        Dim da As NpgsqlDataAdapter
10:     resultado = New DataSet
30:     Try
40:         _con = New NpgsqlConnection(ruta)
50:         _con.Open()
60:         da = New NpgsqlDataAdapter(sql, _con)
70:
            ' The connection is already open, so Fill leaves it open and Finally closes it.
            da.Fill(resultado, tabla)
80:
        Catch ex As Exception
90:         resultado = Nothing
            SaveError("Sincronizador", "Cls_Conexion", "Ds", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
100:
        Finally
110:        _con.Close()
120:
        End Try
130:    Return resultado
    End Function
    ''' <summary>
    ''' Commits the statement when it succeeds and rolls back only when it throws. transaction is
    ''' tested for Nothing because Open can fail before BeginTransaction, and the empty outer Catch
    ''' keeps a failing rollback or log call from escaping, so False is returned.
    ''' </summary>
    Public Function SQLRollBack(ByVal cadenaCnx As String, ByVal tSQl As String) As Boolean
        'ejecuta un DML y hace roolback 
        '   manejo de errores
10:     SQLRollBack = False ' PARA QUE DETECTE
20:     Try
30:         Dim cnx As NpgsqlConnection = Nothing
40:         Dim transaction As NpgsqlTransaction = Nothing
50:         Try
60:
70:             cnx = New NpgsqlConnection(cadenaCnx)
80:             cnx.Open()
90:             transaction = cnx.BeginTransaction()
100:            Dim dbcCommand As New NpgsqlCommand(tSQl, cnx)
110:            dbcCommand.ExecuteNonQuery()
120:            transaction.Commit()
130:            SQLRollBack = True
140:
            Catch ex As Exception
150:            SQLRollBack = False
160:            If transaction IsNot Nothing Then transaction.Rollback()
                SaveError("Sincronizador", "Cls_Conexion", "SQLRollBack", "Function", "System.Boolean", Err.Erl.ToString, ex, "")
170:
            Finally
180:            If Not (cnx Is Nothing) Then
190:                If cnx.State = ConnectionState.Open Then cnx.Close()
200:                cnx = Nothing
210:
                End If
220:
            End Try
230:
        Catch ex As Exception
240:
        End Try
250:    Return SQLRollBack
    End Function
    ''' <summary>
    ''' Returns the first column of the first row. A database NULL becomes 0, no row at all
    ''' (ExecuteScalar gives Nothing) becomes True, and an exception gives Nothing after logging.
    ''' </summary>
    Public Function RetEscalar(ByVal cadenaCnx As String, ByVal tSQL As String) As Object
        'funcion para ejecutar retono de valor en sincronizadores remotos
        '---------------------------------------------------------------------
10:     Dim l_Con As NpgsqlConnection = Nothing
20:     Try
30:
40:         l_Con = New NpgsqlConnection(cadenaCnx)
50:         l_Con.Open()
60:
            ' aquisenvia el query
70:         Dim retCmd As NpgsqlCommand = l_Con.CreateCommand
80:         retCmd.CommandText = tSQL
90:         Dim retorno = retCmd.ExecuteScalar
100:        If retorno Is DBNull.Value Then
110:            retorno = 0
120:
            End If
130:        If retorno Is Nothing Then
140:            ' nothing
                RetEscalar = True
            Else
160:            RetEscalar = retorno
            End If
        Catch ex As Exception
            SaveError("Conexiones", "cls_conexion", "retEscalar", "Function", "System.Object", Err.Erl, ex, "")
180:        RetEscalar = Nothing
        Finally
200:        If Not (l_Con Is Nothing) Then
210:            If l_Con.State = ConnectionState.Open Then l_Con.Close()
220:            l_Con = Nothing
230:
            End If
240:
        End Try
    End Function

End Class
End Namespace
