' Ends the process at startup when another process with the same name is already running, then
' sets the thread's formatting and UI culture to Ecuadorian Spanish. Failures are logged through
' SaveError instead of being raised, with Err.Erl giving the numeric line label where they
' occurred.
Imports System.Threading
Imports System.Windows
Imports Errores.mod_errores
Imports System.Globalization

Namespace Sincronizador
Public Class Application

    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup


        Try
10:         VerificarSoloUnSincronizador()
20:         Dim culture As CultureInfo = New CultureInfo("es-EC")
30:         Thread.CurrentThread.CurrentCulture = culture
40:         Thread.CurrentThread.CurrentUICulture = culture

        Catch ex As Exception
            SaveError("Sincronizador", "Application", "Application_Startup", "Sub", String.Empty, Err.Erl.ToString(), ex, "")
        End Try
    End Sub

    Private Sub VerificarSoloUnSincronizador()
        Try
10:         Dim Ct As Integer = EstaCorriendoSincronizador("Sincronizador")
20:         If Ct > 1 Then
30:             End
40:
            End If
        Catch ex As Exception
            SaveError("Sincronizador", "Application", "VerificarSoloUnSincronizador", "Sub", String.Empty, Err.Erl.ToString(), ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The upper bound of the returned array plus one is its length, so no match gives -1 + 1 = 0.
    ''' The count includes the current process, so it exceeds 1 only when another copy runs, and a
    ''' failed lookup also gives 0.
    ''' </summary>
    Public Function EstaCorriendoSincronizador(ByVal ProcessName As String) As Integer
        Dim Ct As Integer
20:     Try
30:         Ct = System.Diagnostics.Process.GetProcessesByName(ProcessName).GetUpperBound(0) + 1
        Catch ex As Exception
50:         Ct = 0
        End Try
        Return Ct
    End Function

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()> Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
End Namespace
