' Gathers the program's database and helper routines around one shared OleDb connection, connect,
' which m_Connections must create before any other method here uses it. Each data method opens
' connect if it is closed and closes it before returning, so the connection is normally closed
' between calls. m_ВзятьВходныеДанные fills the module-level subject and year values that
' __removeStranger filters on. The dictionary loaders rebuild named tables of the shared DataSet
' ds from the parallel lists listDictName and listDictQuer. The rest are INN checksum, date
' literal, visual tree and text file helpers.
Imports System.IO
Imports System.Data.OleDb
Imports System.Windows

Module CommonFunctions


    ''' <summary>
    ''' Добавляем путь к базе данных
    ''' </summary>    
    Public Sub addDataDirectory()

        ' Location is the full path of the running assembly file, and GetDirectoryName strips the
        ' file name so only its folder is stored.
        Dim strDirectory As String = System.Reflection.Assembly.GetExecutingAssembly().Location

        Dim strDirectoryName As String = System.IO.Path.GetDirectoryName(strDirectory)

        ' Connection strings that contain |DataDirectory| resolve it from this AppDomain value, so
        ' it must be set before any such connection opens.
        AppDomain.CurrentDomain.SetData("DataDirectory", strDirectoryName)

    End Sub

    ''' <summary>
    ''' Устанавливаем конектор, ACE или JET
    ''' </summary>    
    Public Function m_Connections() As Boolean
        ' Tries the ACE provider first, and any failure to open falls back to JET. The result
        ' tells the caller which one is in use: True for ACE, False for JET, with
        ' connectionString_ keeping the matching string. If JET also fails, its exception is not
        ' caught and reaches the caller. The connection is left open.
        Try
            connect = New OleDbConnection(connectionStringACE)
            connect.Open()
            connectionString_ = connectionStringACE
            Return True
        Catch ex As Exception
            connect = New OleDbConnection(connectionStringJET)
            connect.Open()
            connectionString_ = connectionStringJET
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Reads the input settings from the first row of Вход joined with _СловарьСубъектовРФ on
    ''' КодСубъектаРФ, and any further rows are ignored. Returns True only when year, subject code
    ''' and subject name are all non-empty.
    ''' </summary>
    Public Function m_ВзятьВходныеДанные() As Boolean
        Try
            Dim str As String
            Dim dt As DataTable
            If connect.State <> ConnectionState.Open Then connect.Open()
            str = "SELECT Inp.Год, Inp.КодСубъектаРФ, SlS.НаименованиеСубъектаРФ, Inp.ДатаСозданияТранспорт" &
                    " FROM Вход As Inp INNER JOIN _СловарьСубъектовРФ As SlS ON Inp.КодСубъектаРФ = SlS.КодСубъектаРФ;"

            dt = New DataTable("tmp")
            Using ad = New OleDbDataAdapter(str, connect)
                ad.Fill(dt)
                Console.WriteLine("Входные настройки: ")
                Console.WriteLine("Кол-во записей: " & dt.Rows.Count.ToString())
            End Using
            ' The three values are reset before the checks, so on a False return every value not
            ' yet reached stays empty. For example, an empty subject code leaves __codeSubj__ and
            ' __nameSubj__ empty while __codeYear__ is already set.
            __codeYear__ = ""
            __codeSubj__ = ""
            __nameSubj__ = ""

            If dt.Rows.Count = 0 Then Return False
            If dt.Rows(0)(0).ToString() = "" Then Return False
            __codeYear__ = dt.Rows(0)(0).ToString()
            If dt.Rows(0)(1).ToString() = "" Then Return False
            __codeSubj__ = dt.Rows(0)(1).ToString()
            If dt.Rows(0)(2).ToString() = "" Then Return False
            __nameSubj__ = dt.Rows(0)(2).ToString()
            ' The creation date is optional, and an empty cell gives Nothing. Convert.ToDateTime
            ' parses the text with the current culture. An unparsable value throws, and the Catch
            ' then shows it in a message box and returns False.
            If dt.Rows(0)(3).ToString() <> "" Then
                __dateFileToZip__ = Convert.ToDateTime(dt.Rows(0)(3).ToString())
            Else
                __dateFileToZip__ = Nothing
            End If

            connect.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
            Return False
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try

    End Function

    Public Sub __removeStranger()
        Dim command_Remove As OleDbCommand
        Dim str As String
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            command_Remove = New OleDbCommand
            command_Remove.Connection = connect
            ' With no subject code nothing is deleted, so m_ВзятьВходныеДанные must have filled
            ' __codeSubj__ first.
            If Not String.IsNullOrEmpty(__codeSubj__) Then
                ' OleDb binds ? placeholders by position, so the parameter name is only a label.
                str = "DELETE FROM Договоры WHERE КодСубъектаРФ <> ?;"
                command_Remove.CommandText = str
                command_Remove.Parameters.AddWithValue("@codeSubj", __codeSubj__)
                command_Remove.ExecuteNonQuery()
                ' Cleared because the next statement has no placeholders.
                command_Remove.Parameters.Clear()
                ' This must run after the contract delete. It removes registry rows whose ИНН no
                ' longer has any row in Договоры (the LEFT JOIN leaves КодАрендодателя null), so
                ' users whose contracts were just deleted for other subjects are removed too.
                command_Remove.CommandText = "DELETE FROM РеестрЛесопользователей " & _
                "WHERE ИНН IN (SELECT Rst.ИНН FROM РеестрЛесопользователей As Rst LEFT JOIN Договоры As Dg " &
                "ON Rst.ИНН = Dg.ИНН WHERE Dg.КодАрендодателя Is Null)"
                command_Remove.ExecuteNonQuery()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Удаление арендодателей без договоров
    ''' </summary>    
    Public Function m_ClearTenantsWithoutContracts() As String
        ' Runs the saved query _УдалениеАрендодателяБезДоговора as a stored procedure. The caller
        ' gets an empty string on success and the exception message otherwise.
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            Dim command_Remove As OleDbCommand
            command_Remove = New OleDbCommand
            command_Remove.Connection = connect
            command_Remove.CommandType = CommandType.StoredProcedure
            command_Remove.CommandText = "_УдалениеАрендодателяБезДоговора"
            command_Remove.ExecuteNonQuery()
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Function

    Public Sub m_ВзятьСловариВDataSet()
        Dim command_Dicts As OleDbCommand
        Dim ad_Dicts As OleDbDataAdapter
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            command_Dicts = New OleDbCommand
            command_Dicts.Connection = connect
            ad_Dicts = New OleDbDataAdapter
            ' Entry dd of listDictName names the table filled by the query at entry dd of
            ' listDictQuer. If the counts differ, nothing is loaded and no error is shown.
            If listDictName.Count = listDictQuer.Count Then
                For dd As Integer = 0 To listDictName.Count - 1
                    command_Dicts.CommandText = listDictQuer(dd)
                    ad_Dicts = New OleDbDataAdapter(command_Dicts)
                    ' The old table is removed first because Fill into an existing table would add
                    ' the new rows to the old ones instead of replacing them.
                    If ds.Tables.Contains(listDictName(dd)) Then
                        ds.Tables.Remove(listDictName(dd))
                    End If
                    ' A failing query stops the loop, and tables loaded before it stay in ds.
                    ad_Dicts.Fill(ds, listDictName(dd))
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            connect.Close()
        End Try
    End Sub

    Public Sub UpdateTB(Optional ByVal newValue As String = "", Optional ByVal newId As Integer = 0)
        Dim command_Dicts As OleDbCommand
        Dim ad_Dicts As OleDbDataAdapter
        Dim strQuer As String
        Dim indexI As Integer
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            command_Dicts = New OleDbCommand
            command_Dicts.Connection = connect
            ' An empty newValue skips the insert and only refreshes the table.
            If newValue <> "" Then
                ' КодСубъекта is stored as an empty string, and single quotes are stripped from
                ' the name.
                strQuer = "INSERT INTO Арендодатели (КодАрендодателя, КодСубъекта, Название) VALUES(?,'', ?);"
                command_Dicts.CommandText = strQuer
                command_Dicts.Parameters.AddWithValue("@id", newId)
                command_Dicts.Parameters.AddWithValue("@name", newValue.Replace("'", ""))
                command_Dicts.ExecuteNonQuery()
                command_Dicts.Parameters.Clear()
            End If
            ad_Dicts = New OleDbDataAdapter
            ' Only the АрендаторыВбд entry is reloaded. If that name is not in listDictName,
            ' FindIndex gives -1 and the list lookup throws. The error is then shown after any
            ' insert has already run.
            indexI = listDictName.FindIndex(Function(x) x = "АрендаторыВбд")
            command_Dicts.CommandText = listDictQuer(indexI)
            ad_Dicts = New OleDbDataAdapter(command_Dicts)
            If ds.Tables.Contains(listDictName(indexI)) Then
                ds.Tables.Remove(listDictName(indexI))
            End If
            ad_Dicts.Fill(ds, listDictName(indexI))
            connect.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sums the first n-1 digits, each times a weight from the last n-1 entries of c. For n = 10,
    ''' digit i uses c(1 + i), so c(2) to c(10); for n = 12 it uses c(0) to c(10). The double Mod
    ''' turns a remainder of 10 into 0: s = 21 gives 21 Mod 11 = 10, then 10 Mod 10 = 0.
    ''' </summary>
    Private Function KontrSumINN(ByVal n As Integer, ByVal inn As String) As Integer
        Dim i, s As Integer
        Dim c() As Integer = New Integer(0 To 10) {3, 7, 2, 4, 10, 3, 5, 9, 4, 6, 8}
        s = 0
        For i = 1 To n - 1
            s += Convert.ToInt32(inn.Substring(i - 1, 1)) * c(11 - n + i)
        Next
        KontrSumINN = s Mod 11 Mod 10
    End Function

    ''' <summary>
    ''' Only lengths 10, 11 and 12 are checked, and the last digit must equal the checksum of the
    ''' digits before it. A non-digit character makes Convert.ToInt32 throw a FormatException, which
    ''' is not caught here.
    ''' </summary>
    Public Function CheckINN(ByVal inn As String) As Boolean
        Select Case inn.Length
            Case 10
                CheckINN = Convert.ToInt32(inn.Substring(9, 1)) = KontrSumINN(10, inn)
            Case 11
                CheckINN = Convert.ToInt32(inn.Substring(10, 1)) = KontrSumINN(11, inn)
            Case 12
                CheckINN = Convert.ToInt32(inn.Substring(11, 1)) = KontrSumINN(12, inn)
            Case Else
                CheckINN = False
        End Select
    End Function

    ''' <summary>
    ''' Builds an Access date literal with the month first, whatever the current culture, after the
    ''' DateAndTime functions parse the text as a date. Parts are not zero padded, so day 5 of month
    ''' 3 gives #3/5/year#.
    ''' </summary>
    Public Function convertDate(ByVal curDate As String) As String
        Return String.Format("#{0}/{1}/{2}#", DateAndTime.Month(curDate), DateAndTime.Day(curDate), DateAndTime.Year(curDate))
    End Function

    ''' <summary>
    ''' Same layout with the time added. Hour runs from 0 to 23, so 2 PM gives 14, and minutes and
    ''' seconds are not padded, so 7 minutes gives :7.
    ''' </summary>
    Public Function convertDateTime(ByVal curDate As String) As String
        Return String.Format("#{0}/{1}/{2} {3}:{4}:{5}#", DateAndTime.Month(curDate), DateAndTime.Day(curDate), DateAndTime.Year(curDate),
                             DateAndTime.Hour(curDate), DateAndTime.Minute(curDate), DateAndTime.Second(curDate))
    End Function

    ''' <summary>
    ''' Удаление дополнительных таблиц, _copy
    ''' </summary>    
    Public Sub DropAdditionalTables()
        Dim rest() As String
        Dim curTable As DataTable
        Dim tableNames As List(Of String)
        Dim commandDop As OleDbCommand
        Try
            If connect.State <> ConnectionState.Open Then connect.Open()
            ' The restrictions are catalog, schema, table name and type. Only the fourth is set,
            ' so the schema lists only tables of type TABLE, and column 2 of each row is the table
            ' name.
            rest = New String() {Nothing, Nothing, Nothing, "TABLE"}
            curTable = connect.GetSchema("Tables", rest)
            tableNames = New List(Of String)
            For Each row As DataRow In curTable.Rows
                tableNames.Add(row.ItemArray(2).ToString())
            Next
            commandDop = New OleDbCommand
            commandDop.Connection = connect
            ' Drops the _copy table of a name in listTablesMain only if it exists. Any error in
            ' the method is ignored.
            For Each nameTable As String In listTablesMain
                If tableNames.Contains(nameTable & "_copy") Then
                    commandDop.CommandText = String.Format("DROP TABLE {0}_copy ", nameTable)
                    commandDop.ExecuteNonQuery()
                End If
            Next
            connect.Close()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Поис элемента DataGrid
    ''' </summary>    
    Public Function FindVisualChild(Of childItem As DependencyObject)(ByVal obj As DependencyObject) As childItem
        ' Searches depth-first: each child is tested before its own children are searched, so the
        ' first match in that order is returned. Returns Nothing when no descendant has the type.
        Dim i As Integer
        For i = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = System.Windows.Media.VisualTreeHelper.GetChild(obj, i)
            If Not child Is Nothing AndAlso TypeOf child Is childItem Then
                Return CType(child, childItem)
            Else
                Dim childOfChild As childItem = FindVisualChild(Of _
                    childItem)(child)
                If Not childOfChild Is Nothing Then
                    Return childOfChild
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Param True appends and False overwrites. The text is written in code page 1251 followed by a
    ''' line break. Any error is ignored, so the caller gets no sign of a failed write.
    ''' </summary>
    Public Sub WriterTXT(ByRef nameFile As String, ByRef strNew As String, Optional ByVal Param As Boolean = True)
        Try
            If Not System.IO.File.Exists(nameFile) Then
                ' Create or overwrite the file.
                Dim fs As FileStream = File.Create(nameFile)
                fs.Close()
            End If
            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(nameFile, Param, System.Text.Encoding.GetEncoding(1251))
                sw.WriteLine(strNew)
                sw.Dispose()
                sw.Close()
            End Using
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' очистка всех парметров
    ''' </summary>
    Public Function m_ClearAllData() As Boolean
        ' The open happens outside the Try, so a failed open reaches the caller.
        If connect.State <> ConnectionState.Open Then connect.Open()
        ' All deletes share one transaction. A failure in any table rolls back every delete before
        ' it and returns False.
        Dim tran As OleDbTransaction = connect.BeginTransaction()
        Dim command_Del As OleDbCommand = New OleDbCommand With {.Connection = connect, .Transaction = tran}
        Dim str As String
        Try
            For Each item As String In listTablesMain
                str = String.Format("DELETE * FROM {0}", item)
                command_Del.CommandText = str
                command_Del.ExecuteNonQuery()
            Next
            tran.Commit()
            Return True
        Catch ex As Exception
            tran.Rollback()
            Return False
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Function

    ''' <summary>
    ''' Выгружается актуальный шаблон реестра
    ''' </summary>
    Public Function __getTemplateXLS(Optional ByVal nameTemplate As String = "") As Boolean
        ' Returns False when no template row matches or on any error, including an empty Файл cell
        ' that cannot be cast to a byte array.
        Try
            Dim binaryFile As Byte() = Nothing
            ' An empty name selects the template named by Shablon_Reestr.
            If nameTemplate = "" Then nameTemplate = Shablon_Reestr
            If connect.State <> ConnectionState.Open Then connect.Open()
            If Not Directory.Exists(pathДанныеДляПересылки) Then
                Directory.CreateDirectory(pathДанныеДляПересылки)
            End If
            Dim command_dicts As OleDbCommand = New OleDbCommand
            command_dicts.Connection = connect
            Dim dtt As DataTable
            Dim ad As OleDbDataAdapter
            Dim ff As String
            dtt = New DataTable("tmp")
            command_dicts.CommandText = "SELECT Файл FROM Шаблоны WHERE Название = ?;"
            command_dicts.Parameters.AddWithValue("@name", nameTemplate)
            ad = New OleDbDataAdapter(command_dicts)
            ad.Fill(dtt)
            If dtt.Rows.Count = 0 Then Return False
            'находим файл шаблона в таблице Шаблоны
            binaryFile = dtt.Rows(0)(0)
            ' The output is always Реестр_шаблон.xlsx in pathДанныеДляПересылки, and
            ' FileMode.Create overwrites an existing copy.
            ff = pathДанныеДляПересылки + "\Реестр_шаблон.xlsx"
            'создаем файл
            Using stream As New FileStream(ff, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                stream.Write(binaryFile, 0, binaryFile.Length)
                stream.Close()
            End Using
            dtt.Clear()
            Return True
        Catch ex As Exception
            Return False
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Function

End Module
