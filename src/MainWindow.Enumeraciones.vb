' Declares MainWindow's enumerations for signals, API choices and upload states, plus a plain
' message class holding text, status, table and field.
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports Npgsql
Imports NpgsqlTypes

Namespace Sincronizador
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Public Enum Semaforos
        Subida
        Bajada
        Api
        Ping
        Ideal
    End Enum

    ''' <summary>
    ''' Members start at 1, so a default ApiList value of 0 matches no member.
    ''' </summary>
    Public Enum ApiList
        RespaldoDeBase = 1
        InsertUpdateEnBase = 2
        SQLEnBase = 3
    End Enum

    ''' <summary>
    ''' The numbers set the order, not the letter prefixes: g_critico (35) falls between c_Problema
    ''' (30) and d_Correcto (50).
    ''' </summary>
    Public Enum EstadoSubida
        a_Incio = 0
        b_IniciaProceso = 20
        c_Problema = 30
        g_critico = 35
        d_Correcto = 50
        h_correcto_nombre_tabla = 51
        i_listado = 52
        e_TerminaProceso = 60
        f_Fin = 100
    End Enum


End Class

Public Class MessageSincronizacionBaseIdeal
    Public Property Mensaje As String
    Public Property Estado As EstadoSincronizacion
    Public Property Tabla As String
    Public Property Campo As String
End Class
End Namespace
