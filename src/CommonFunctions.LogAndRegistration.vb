Imports Microsoft.Win32
Imports System.IO
Imports System.Text.RegularExpressions

Partial Module CommonFunctions

#Region "функция записи данных в Log-файл"
    ''' <summary>
    ''' Appends one timestamped line to NameLOG in the LogPath folder. If the LogPath setting is
    ''' empty, a message is shown and nothing is written.
    ''' </summary>
    Sub SaveDebugInfo(text As String)
        If My.Settings("LogPath").ToString = "" Then
            MsgBox("Не указан путь к Log-файлу", MsgBoxStyle.Information)
            Exit Sub
        ElseIf Not Directory.Exists(My.Settings("LogPath").ToString) Then
            ' если нет папки создаем
            Try
                Directory.CreateDirectory(My.Settings("LogPath").ToString)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If

        If File.Exists(My.Settings("LogPath").ToString & "\" & NameLOG) Then
            ' Log-файл существует
            ' проверяем размер
            Dim info = New FileInfo(My.Settings("LogPath").ToString & "\" & NameLOG)
            ' mSize is taken as kilobytes, so mSize = 512 gives a limit of 524288 bytes. Once the
            ' limit is reached, the log replaces NameLOG.bak and the line below starts a new log.
            If info.Length >= mSize * 1024 Then
                ' bak
                Dim div As Integer = 1
                Dim newNameBak As String = "_" & div
                For Each foundFile As String In Directory.EnumerateFiles(My.Settings("LogPath").ToString, "*.bak")
                    Dim nm As String = Path.GetFileName(foundFile)
                    Dim num As Integer
                    If Integer.TryParse(nm.Replace(".bak", ""), num) Then
                        div = num + 1
                        newNameBak = "_" & div
                    End If
                Next
                Try
                    System.IO.File.Copy(My.Settings("LogPath").ToString & "\" & NameLOG, My.Settings("LogPath").ToString & "\" & NameLOG & ".bak", True)
                    System.IO.File.Delete(My.Settings("LogPath").ToString & "\" & NameLOG)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Information)
                End Try

            End If
        End If

        ' запись
        Dim sw As StreamWriter = New StreamWriter(My.Settings("LogPath").ToString & "\" & NameLOG, True)
        sw.Write(Date.Now & " : " & text & ControlChars.NewLine)
        sw.Close()

    End Sub
#End Region

#Region "функция удаления временных файлов из папки"
    ''' <summary>
    ''' Deletes only files whose name ends in ".kdf". A file that cannot be deleted is skipped so
    ''' the others are still tried.
    ''' </summary>
    Function KillAllTempFile(path_ As String) As Boolean
        Dim tempfolder As IO.DirectoryInfo = New DirectoryInfo(path_)
        Dim finfo As FileInfo
        For Each finfo In tempfolder.GetFiles
            Try
                If Right(finfo.Name, 4) = ".kdf" Then
                    File.Delete(path_ & "\" & finfo.Name)
                End If
            Catch ex As Exception

            End Try
        Next
    End Function
#End Region

#Region "Проверка наличия email"
    Public Function IsValidEmail(ByVal strIn As String) As Boolean
        ' Возвращает True или False (true - e-mail коректен)
        Return Regex.IsMatch(strIn, "^[\w-]+(?:\.[\w-]+)*@(?:[\w-]+\.)+[a-zA-Z]{2,7}$")
    End Function
#End Region

#Region "Определение версии программы и проверка наличия обновлений"
    Function GetVerApp(flCheck As Boolean) As String
        Dim data As String = ""
        Try
            data = System.Reflection.Assembly.GetExecutingAssembly().GetName.Version.ToString()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            data = ""
        End Try

        ' When flCheck is set, the version read above is not returned; the caller gets
        ' ForCheckUpdate after the update check.
        If flCheck Then
            ' проверяем обновления
            L_CheckUpdate(400)
            Return ForCheckUpdate
        Else
            GetVerApp = data
        End If

    End Function
#End Region

#Region "проверка на курсивы"
    ''' <summary>
    ''' Any "/" anywhere in the text counts as an italic marker.
    ''' </summary>
    Public Function CheckKursiv(ByVal str As String) As Boolean
        ' проверка наличия символов курсива
        If InStr(str, "/") > 0 Then Return True

        Return False
    End Function
#End Region

#Region "проверка прошла ли начальная регистрация"
    ''' <summary>
    ''' Replaces the shared connection on every call. Returns False only when initial registration
    ''' is started here.
    ''' </summary>
    Public Function CheckInitReg() As Boolean
        'проверка прошла ли начальная регистрация
        Settings.connect = New OleDb.OleDbConnection(StringConnect)

        If VBMSGBOX(2) = 3 Then
            ' выполнить начальную регистрацию
            IniStep2()
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#Region "начальная регистрация, Log-файл и обновления"
    ''' <summary>
    ''' Имя Log-файла в папке LogPath
    ''' </summary>
    Public NameLOG As String = "Реестр.log"

    ''' <summary>
    ''' Размер Log-файла в килобайтах, при котором он переносится в NameLOG.bak
    ''' </summary>
    Public mSize As Integer = 1024

    ''' <summary>
    ''' Версия, которую GetVerApp(True) возвращает после проверки обновлений
    ''' </summary>
    Public ForCheckUpdate As String = String.Empty

    ''' <summary>
    ''' Строка подключения, на которой остановился m_Connections
    ''' </summary>
    Public ReadOnly Property StringConnect As String
        Get
            Return connectionString_
        End Get
    End Property

    ''' <summary>
    ''' Состояние шага начальной регистрации: 3, пока шаг не пройден. Шаг 2 - выбор субъекта РФ:
    ''' он не пройден, пока m_ВзятьВходныеДанные не нашёл субъекта в Вход.
    ''' </summary>
    Public Function VBMSGBOX(stepReg As Integer) As Integer
        If stepReg = 2 AndAlso __codeSubj__ = "" Then Return 3
        Return 0
    End Function

    ''' <summary>
    ''' Начальная регистрация: выбор субъекта в WindowRegister ("new")
    ''' </summary>
    Public Sub IniStep2()
        Dim reg As New WindowRegister(CType(Application.Current.MainWindow, WindowMain), "new")
        reg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Источник обновлений нигде не указан, поэтому новейшая известная версия - текущая.
    ''' </summary>
    Public Sub L_CheckUpdate(timeout As Integer)
        ForCheckUpdate = GetVerApp(False)
    End Sub
#End Region

End Module
