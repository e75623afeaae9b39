' Stand-in for Hardcodet's TaskbarIcon (the window's tray icon), which can't be had here.
' While its Visibility is Visible it shows a Windows Forms NotifyIcon (placeholder art), otherwise
' it hides it; a click on the icon opens the TrayPopup content in a WPF Popup.
Imports System.Windows
Imports System.Windows.Controls.Primitives

Namespace Hardcodet.Wpf.TaskbarNotification
Public Class TaskbarIcon
    Inherits FrameworkElement

    Private ReadOnly icono As New System.Windows.Forms.NotifyIcon
    Private ReadOnly ventana As New Popup With {.StaysOpen = False, .Placement = PlacementMode.MousePoint}

    Public Property TrayPopup As UIElement

    Public Sub New()
        icono.Icon = System.Drawing.SystemIcons.Application
        icono.Visible = True
        AddHandler icono.MouseClick, Sub(sender, e)
                                         ventana.Child = TrayPopup
                                         ventana.IsOpen = TrayPopup IsNot Nothing
                                     End Sub
        AddHandler Dispatcher.ShutdownStarted, Sub(sender, e) icono.Dispose()
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property Is VisibilityProperty Then icono.Visible = (Visibility = Visibility.Visible)
    End Sub
End Class
End Namespace
