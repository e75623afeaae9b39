' Stand-in for ComponentOne's C1.Util.Timer, which no registry here serves.
' Only what MainWindow calls: Interval, Tick, Start and Stop. WPF's DispatcherTimer does the work,
' so each Tick arrives on the thread that created the timer (the window's).
Namespace C1.Util
Public Class Timer
    Inherits System.Windows.Threading.DispatcherTimer
End Class
End Namespace
