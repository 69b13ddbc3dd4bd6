' A WPF window that shows the assembly version in one of two modes fixed at construction. As a
' splash it hides the close button and closes itself after five seconds through a dispatcher
' timer; otherwise the user closes it with the button.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading

Public Class Splash
    Dim dt As New System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Overwritten by the constructor and read only in Splash_Loaded to pick the mode.
    ''' </summary>
    Dim isSplash As Boolean = True

    ' Holds the current tick
    Dim ticks As Integer = 0

    Public Sub New(ByVal splashscreen As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.isSplash = splashscreen

    End Sub

    Private Sub dispatcherTimerTick(ByVal sender As Object, ByVal e As EventArgs)

        ' Without stopping, the timer would keep ticking after the window closes.
        dt.Stop()

        Close()

        ' Makes WPF re-evaluate command CanExecute states once the splash is gone.
        CommandManager.InvalidateRequerySuggested()

    End Sub

    Private Sub btnCerrar_Click(sender As Object, e As RoutedEventArgs) Handles btnCerrar.Click
        Close()
    End Sub

    Private Sub Splash_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        tbVersion.Content = "Versión " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        If isSplash Then
            btnCerrar.IsEnabled = False
            btnCerrar.Visibility = Visibility.Hidden
            ' Hours, minutes, seconds: a five-second delay.
            dt.Interval = New TimeSpan(0, 0, 5)
            AddHandler dt.Tick, AddressOf dispatcherTimerTick
            dt.Start()
        Else
            btnCerrar.IsEnabled = True
            btnCerrar.Visibility = Visibility.Visible
        End If
    End Sub
    Private Sub Hyperlink_RequestNavigate(sender As Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        Dim uriToLaunch As String = e.Uri.AbsoluteUri
        Dim startInfo As New ProcessStartInfo()
        startInfo.FileName = uriToLaunch
        ' Lets the shell open the URL with its registered handler instead of running it as an
        ' executable.
        startInfo.UseShellExecute = True
        Process.Start(startInfo)
        ' Stops the Hyperlink from also attempting its own navigation.
        e.Handled = True
    End Sub

End Class
