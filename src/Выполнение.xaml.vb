Imports System.Windows

''' <summary>
''' Логика взаимодействия для Выполнение.xaml
''' </summary>
Public Class Выполнение
    ''' <summary>
    ''' Text shown by ShowViewModel.
    ''' </summary>
    Public ViewModel As String ' текущая модель меню


    Public Sub New()
        Try
            InitializeComponent()
            ' Init errors are ignored, so the window still opens.
            Text_NameSuj.Text = ""

        Catch ex As Exception

        End Try
    End Sub

    Public Sub ShowViewModel()
        MessageBox.Show(ViewModel)
    End Sub

End Class
