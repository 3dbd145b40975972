''' <summary>
''' Startup opens WindowMain.xaml through StartupUri; no code here.
''' </summary>
Class Application

    ' Events such as Startup, Exit, and DispatcherUnhandledException
    ' can be handled in this file.

End Class
