' Builds the registry report of forest users for one inclusion date as an Excel workbook. L_Отчёт
' reads the Access database through the module's connect, counts the matching rows, opens the
' template in Excel through late-bound COM and inserts enough rows. It then fills one block per
' registry entry: its contracts, their court decisions, and the entry's name, address and INN.
' Finally it formats the sheet, saves the result under a folder named for today, quits Excel and
' opens that folder. CFRXLOut writes reader results into cells, L_РедактированиеФайла sets widths
' and borders, and KillEXCEL_V ends Excel processes left behind before and after the run.
Imports System.Windows.Input


Module L_Reports

#Region "функция формирования отчёта реестра"
    ''' <summary>
    ''' Records are chosen by ДатаВклФайл equal to dateNewFile_, matched to the second, and only
    ''' those with no ДатаУдаления. nameFileZip appears only in the final message.
    ''' </summary>
    Sub L_Отчёт(ByRef mainWin As WindowMain, dateNewFile_ As Date, nameFileZip As String)
        Dim i As Integer
        Dim sSQL As String = ""
        Dim myCommand As OleDb.OleDbCommand
        Dim myReader, myReaderIn, myReaderIn_2 As OleDb.OleDbDataReader
        ' pole has two uses: first the total row count from the two counting queries, then the
        ' running number written into column 1 for each entry.
        Dim pole As Integer = 0

        ' RowWS is the next sheet row to fill and starts at the template's first data row, 9.
        ' RowWS_2 keeps the first row of the entry being filled.
        Dim RowWS As Integer = 9
        Dim RowWS_2 As Integer = 9
        Dim pathTemplate As String

        'проверка наличия шаблона
        If __getTemplateXLS("") = False Then
            MsgBox("База данных поверждена, невозможно получить файл-шаблон!", MsgBoxStyle.Exclamation, "Ошибка")
            Exit Sub
        End If

        ' Every Exit Sub inside this Try still passes through Finally, which closes the connection
        ' and restores the cursor.
        Try
            Mouse.OverrideCursor = Cursors.Wait


            If connect.State <> ConnectionState.Open Then connect.Open()

            myCommand = New OleDb.OleDbCommand

            ' There are 21 widths, one for each report column: column 1 holds the number, columns
            ' 2–4 the entry, and columns 5–21 the contract fields.
            Dim ListWidthColumns As List(Of Integer) = New List(Of Integer) From {4, 21, 21, 10, 22, 8, 25, 10, 10, 33, 8, 10, 17, 8, 12, 10, 10, 22, 25, 25, 27}
            Dim nameSubject As String = ""
            ' The current directory is taken as the folder of the database file nameBD when
            ' building the QueryTables connection string, through which Excel reads the database
            ' itself.
            Dim PathFile As String = IO.Directory.GetCurrentDirectory()

            pathTemplate = Settings.pathДанныеДляПересылки & "\" & Settings.Shablon_Reestr
            'проверяем наличие шаблона
            If Dir(pathTemplate) = "" Then
                MsgBox("В текущей директории не найден файл шаблона " & Settings.Shablon_Reestr)
                Exit Sub
            End If

            ' Excel processes without a window are ended before a new one is started.
            KillEXCEL_V(False)

            If dateNewFile_.ToString = "" Or IsNothing(dateNewFile_) Then
                dateNewFile_ = Date.Now
                Exit Sub
            End If
            sSQL = "SELECT [_СловарьСубъектовРФ].НаименованиеСубъектаРФ " & _
                        " FROM _СловарьСубъектовРФ INNER JOIN Вход ON [_СловарьСубъектовРФ].КодСубъектаРФ = Вход.КодСубъектаРФ;"
            myCommand = New OleDb.OleDbCommand(sSQL, connect)
            myReaderIn = myCommand.ExecuteReader
            While myReaderIn.Read
                ' Only the first row is kept. If no subject matches Вход, nameSubject stays empty
                ' and the file is saved as "Реестр_НЛ_.xlsx".
                nameSubject = myReaderIn.Item(0)
                Exit While
            End While
            myReaderIn.Close()


            Dim dt_ As String ' дата по которой формируем реестр
            ' Builds an Access #…# literal in month/day/year order with unpadded hour, minute and
            ' second, so that 9 hours 5 minutes becomes "9:5".
            dt_ = Month(dateNewFile_) & "/" & Microsoft.VisualBasic.DateAndTime.Day(dateNewFile_) & "/" & Year(dateNewFile_) & " " & Hour(dateNewFile_) & ":" & Minute(dateNewFile_) & ":" & Second(dateNewFile_)


            sSQL = "SELECT РеестрЛесопользователей.Наименование, РеестрЛесопользователей.Адрес, РеестрЛесопользователей.ИНН, Арендодатели.Название, " & _
                " ТоргИлиДоговор.Наименование, Договоры.ПереченьВидовИспользования, Договоры.НомерДоговора, " & _
                " IIf([Договоры].[ДоговорИлиТорг]='Д',[Договоры].[ДатаДоговора],'') AS ДатаДоговора, Договоры.ПереченьПрекращений, Договоры.ДатаПриказа, " & _
                " Договоры.НомерПриказа, Суды.НаименованиеСуда, Суды.ДатаСудРешения, Суды.НомерСудРешения, " & _
                " IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]<>0,[Договоры].[ДатаДоговора],'') AS ДатаТоргов, " & _
                "IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]=0,[Договоры].[ДатаДоговора],'') AS ДатаНеТорг, " & _
                " Договоры.Адрес, Договоры.ПредпринятыеМеры, Договоры.Причины, Договоры.Примечание " & _
                " FROM ТоргИлиДоговор INNER JOIN (РеестрЛесопользователей INNER JOIN ((Арендодатели INNER JOIN Договоры On Арендодатели.КодАрендодателя = Договоры.КодАрендодателя) " & _
                "LEFT JOIN Суды On (Договоры.ТоргиСостоялись = Суды.ТоргиСостоялись) And (Договоры.ДоговорИлиТорг = Суды.ДоговорИлиТорг) And (Договоры.НомерДоговора = Суды.НомерДоговора) " & _
                "And (Договоры.ДатаДоговора = Суды.ДатаДоговора) And (Договоры.КодВидПраваПользования = Суды.КодВидПраваПользования) And (Договоры.КодСубъектаРФ = Суды.КодСубъектаРФ) " & _
                "And (Договоры.КодАрендодателя = Суды.КодАрендодателя) And (Договоры.ИНН = Суды.ИНН)) On РеестрЛесопользователей.ИНН = Договоры.ИНН) On ТоргИлиДоговор.Тип = Договоры.ДоговорИлиТорг " & _
                " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) and ((Договоры.ДатаУдаления) Is Null) and ((Договоры.ДатаВклФайл)=#" & dt_ & "#)) " & _
                " ORDER BY РеестрЛесопользователей.ИНН, Договоры.ДоговорИлиТорг, [Договоры].[ДатаРедактирования] & [Договоры].[ДатаСоздания]; "

            myCommand = New OleDb.OleDbCommand(sSQL, connect)
            ' Counts the rows of the first query. Its LEFT JOIN to Суды gives one row per matching
            ' court decision, or a single row when there is none.
            myReaderIn = myCommand.ExecuteReader
            pole = 0
            While myReaderIn.Read
                pole = pole + 1
            End While
            myReaderIn.Close()

            sSQL = "SELECT РеестрЛесопользователей.Наименование, РеестрЛесопользователей.Адрес, РеестрЛесопользователей.ИНН, Арендодатели.Название, " & _
                " [_СловарьВидПраваПользования].ВидПраваПользования, Договоры.ПереченьВидовИспользования, Договоры.НомерДоговора, " & _
                " IIf([Договоры].[ДоговорИлиТорг]='Д',[Договоры].[ДатаДоговора],'') AS ДатаДоговора, Договоры.ПереченьПрекращений, Договоры.ДатаПриказа, " & _
                " Договоры.НомерПриказа, " & _
                " IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]<>0,[Договоры].[ДатаДоговора],'') AS ДатаТоргов, " & _
                "IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]=0,[Договоры].[ДатаДоговора],'') AS ДатаНеТорг, " & _
                " Договоры.Адрес, Договоры.ПредпринятыеМеры, Договоры.Причины, Договоры.Примечание " & _
                " FROM _СловарьВидПраваПользования INNER JOIN (РеестрЛесопользователей INNER JOIN (ТоргИлиДоговор INNER JOIN (Арендодатели INNER JOIN Договоры ON Арендодатели.КодАрендодателя = Договоры.КодАрендодателя) " & _
                "ON ТоргИлиДоговор.Тип = Договоры.ДоговорИлиТорг) ON РеестрЛесопользователей.ИНН = Договоры.ИНН) ON [_СловарьВидПраваПользования].КодВидПраваПользования = Договоры.КодВидПраваПользования " & _
                " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) and ((Договоры.ДатаУдаления) Is Null) and ((Договоры.ДатаВклФайл)=#" & dt_ & "#)) " & _
                " ORDER BY РеестрЛесопользователей.ИНН, Договоры.ДоговорИлиТорг, [Договоры].[ДатаРедактирования] & [Договоры].[ДатаСоздания]; "
            myCommand = New OleDb.OleDbCommand(sSQL, connect)
            ' The second count is added to the first, so pole holds their sum, and the report
            ' stops only when both queries are empty.
            myReaderIn = myCommand.ExecuteReader
            While myReaderIn.Read
                pole = pole + 1
            End While
            myReaderIn.Close()
            If pole = 0 Then
                MsgBox("Нет данных для заполнения отчёта!!!")
                Exit Sub
            End If


            ' подключение к Excel
            Dim excelApp As New Object
            ' Excel is late-bound, so every call on excelApp, myWB and myWS is resolved at run
            ' time and needs Excel installed.
            excelApp = CreateObject("Excel.Application")

            myWB = excelApp.Workbooks.Open(filename:=pathTemplate)
            ' The template must contain a sheet named "реестр".
            myWS = excelApp.ActiveWorkbook.Sheets("реестр")

            myWS.select()

            ' наименование субъекта РФ
            myWS.cells(2, 9).value = nameSubject ' Наименование Субъекта РФ

            myWS.select()


            ' Inserts pole − 2 rows at row 10, and CopyOrigin 0 copies formatting from the row
            ' above. For example, pole = 5 inserts 3 rows, while pole ≤ 2 inserts none.
            If pole > 2 Then
                For i = 0 To pole - 3
                    myWS.cells(10, 1).EntireRow.Insert(CopyOrigin:=0)
                Next
            End If

            ' Returns one row per distinct INN for the date; each INN is one registry entry,
            ' numbered from 1.
            sSQL = "SELECT  РеестрЛесопользователей.ИНН " & _
                        " FROM РеестрЛесопользователей " & _
                        " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#)) " & _
                        " group by РеестрЛесопользователей.ИНН " & _
                        " ORDER BY РеестрЛесопользователей.ИНН; "
            myCommand = New OleDb.OleDbCommand(sSQL, connect)
            myReaderIn = myCommand.ExecuteReader
            pole = 1
            While myReaderIn.Read
                ' Gets the distinct contracts of this entry. Item(1) is the type, Item(2) the
                ' number and Item(5) the contract date, and these serve as keys in the queries
                ' below, with the date matched by day only.
                sSQL = "SELECT distinct РеестрЛесопользователей.ИНН, Договоры.ДоговорИлиТорг, Договоры.НомерДоговора, Договоры.ДатаПриказа, Договоры.НомерПриказа, Договоры.ДатаДоговора " & _
                       "FROM РеестрЛесопользователей INNER JOIN (ТоргИлиДоговор INNER JOIN (Арендодатели INNER JOIN Договоры On Арендодатели.КодАрендодателя = Договоры.КодАрендодателя) On ТоргИлиДоговор.Тип = Договоры.ДоговорИлиТорг) On РеестрЛесопользователей.ИНН = Договоры.ИНН " & _
                       " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) And (РеестрЛесопользователей.ИНН='" & myReaderIn.Item(0) & "') and ((Договоры.ДатаУдаления) Is Null)  and ((Договоры.ДатаВклФайл)=#" & dt_ & "#)) "
                myCommand = New OleDb.OleDbCommand(sSQL, connect)
                myReader = myCommand.ExecuteReader
                ' Keeps the entry's first row so that its name, address, INN and number can be
                ' written there once all its contracts are placed.
                RowWS_2 = RowWS
                While myReader.Read


                    ' запрос на получение строчек
                    sSQL = "SELECT Арендодатели.Название, " & _
                                        " [_СловарьВидПраваПользования].ВидПраваПользования, Договоры.ПереченьВидовИспользования, IIf([Договоры].[ДоговорИлиТорг]='Д',[Договоры].[НомерДоговора],'') AS НомерДоговора, " & _
                                        " IIf([Договоры].[ДоговорИлиТорг]='Д',[Договоры].[ДатаДоговора],'') AS ДатаДоговора, Договоры.ПереченьПрекращений, " & _
                                        " IIf(IsNull(Договоры.[ДатаПриказа]),'',Договоры.[ДатаПриказа]) AS ДатаПриказ, " & _
                                        " Договоры.НомерПриказа, '' as НаименованиеСуда, '' as ДатаСудРешения, '' as НомерСудРешения, " & _
                                        " IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]<>0,[Договоры].[ДатаДоговора] & ' лот №' & [Договоры].[НомерДоговора],'') AS ДатаТоргов, " & _
                                        "IIf([Договоры].[ДоговорИлиТорг]='Т' And [Договоры].[ТоргиСостоялись]=0,[Договоры].[ДатаДоговора] & ' лот №' & [Договоры].[НомерДоговора],'') AS ДатаНеТорг, " & _
                                        " Договоры.Адрес, Договоры.ПредпринятыеМеры, Договоры.Причины, IIf([НазваниеФилиала]<>'','- филиал: ' & [НазваниеФилиала] & ' (' & [АдресФилиала] & ')') &  IIf(Договоры.[Примечание] Is Null Or Договоры.[Примечание]='','',' - ' & Договоры.[Примечание]) & IIf([ДатаРасторжения] Is Null,'',IIf(Договоры.[Примечание] Is Null,'',' - ') & ' договор расторгнут в одностороннем порядке ' & [ДатаРасторжения]) as B3 " & _
                                        " FROM _СловарьВидПраваПользования INNER JOIN (РеестрЛесопользователей INNER JOIN (ТоргИлиДоговор INNER JOIN (Арендодатели INNER JOIN Договоры ON Арендодатели.КодАрендодателя = Договоры.КодАрендодателя) ON ТоргИлиДоговор.Тип = Договоры.ДоговорИлиТорг) " & _
                                        "ON РеестрЛесопользователей.ИНН = Договоры.ИНН) ON [_СловарьВидПраваПользования].КодВидПраваПользования = Договоры.КодВидПраваПользования " & _
                                        " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) and (РеестрЛесопользователей.ИНН='" & myReaderIn.Item(0) & "') and ((Договоры.ДатаУдаления) Is Null)  and ((Договоры.ДатаВклФайл)=#" & dt_ & "#) and [Договоры].ДоговорИлиТорг='" & myReader.Item(1) & "' and [Договоры].НомерДоговора='" & myReader.Item(2) & "' and  Договоры.ДатаДоговора=#" & Month(myReader.Item(5)) & "/" & Microsoft.VisualBasic.DateAndTime.Day(myReader.Item(5)) & "/" & Year(myReader.Item(5)) & "# ) "

                    ' The query table writes from column 5 (E): the 17 fields fill E through U.
                    ' The three empty court fields land in columns 13–15, which CFRXLOut fills
                    ' later.
                    With myWS.QueryTables.Add("OLEDB;Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & PathFile & "\" & nameBD & ";", myWS.Cells(RowWS, 5), sSQL)
                        ' RefreshStyle 0 overwrites the existing cells instead of inserting new
                        ' ones, and Refresh(False) returns only once the data is in place.
                        .RefreshStyle = 0
                        .Refresh(False)
                    End With

                    ' The query table puts its field-name header in RowWS and the data below it.
                    ' Deleting RowWS shifts the data up into RowWS.
                    myWS.Rows(RowWS).Delete(Shift:=-4162) ' xlShiftUp

                    If myReader.Item(1) = "Д" Then
                        sSQL = "SELECT Суды.НаименованиеСуда, Суды.ДатаСудРешения, Суды.НомерСудРешения " & _
                           " FROM РеестрЛесопользователей INNER JOIN ((ТоргИлиДоговор INNER JOIN (Арендодатели INNER JOIN Договоры On Арендодатели.КодАрендодателя = Договоры.КодАрендодателя) On ТоргИлиДоговор.Тип = Договоры.ДоговорИлиТорг) " & _
                           "LEFT JOIN Суды On (Договоры.ТоргиСостоялись = Суды.ТоргиСостоялись) And (Договоры.ДоговорИлиТорг = Суды.ДоговорИлиТорг) And (Договоры.НомерДоговора = Суды.НомерДоговора) " & _
                           "And (Договоры.ДатаДоговора = Суды.ДатаДоговора) And (Договоры.КодВидПраваПользования = Суды.КодВидПраваПользования) And (Договоры.КодСубъектаРФ = Суды.КодСубъектаРФ) " & _
                           "And (Договоры.КодАрендодателя = Суды.КодАрендодателя) And (Договоры.ИНН = Суды.ИНН)) On РеестрЛесопользователей.ИНН = Договоры.ИНН " & _
                           " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) and (РеестрЛесопользователей.ИНН='" & myReaderIn.Item(0) & "') and ((Договоры.ДатаУдаления) Is Null)  and ((Договоры.ДатаВклФайл)=#" & dt_ & "#) and [Договоры].ДоговорИлиТорг='" & myReader.Item(1) & "' and [Договоры].НомерДоговора='" & myReader.Item(2) & "' and  Договоры.ДатаДоговора=#" & Month(myReader.Item(5)) & "/" & Microsoft.VisualBasic.DateAndTime.Day(myReader.Item(5)) & "/" & Year(myReader.Item(5)) & "# ) order by Суды.ДатаСудРешения"

                        ' Writes the contract's court decisions from column 13 on the contract's
                        ' row, one row per decision in date order, leaving null fields blank.
                        CFRXLOut(myWS, sSQL, RowWS, 13)

                        myCommand = New OleDb.OleDbCommand(sSQL, connect)
                        myReaderIn_2 = myCommand.ExecuteReader


                        ' Runs the same query again only to count its rows and move RowWS past
                        ' them. A contract with no decision still gives one row of nulls through
                        ' the LEFT JOIN, so RowWS moves on by one.
                        While myReaderIn_2.Read
                            RowWS = RowWS + 1
                        End While
                        myReaderIn_2.Close()
                    Else
                        ' Contracts of any other type take exactly one row.
                        RowWS = RowWS + 1
                    End If
                End While
                myReader.Close()
                ' An entry none of whose contracts made this file still takes its own row.
                If RowWS = RowWS_2 Then RowWS = RowWS + 1

                sSQL = "Select РеестрЛесопользователей.Наименование, РеестрЛесопользователей.Адрес, РеестрЛесопользователей.ИНН " & _
                                " FROM РеестрЛесопользователей " & _
                                " WHERE (((РеестрЛесопользователей.ДатаВклФайл)=#" & dt_ & "#) And (РеестрЛесопользователей.ИНН='" & myReaderIn.Item(0) & "')) " & _
                                " group by РеестрЛесопользователей.Наименование, РеестрЛесопользователей.ИНН, РеестрЛесопользователей.Адрес, РеестрЛесопользователей.ИНН " & _
                                " ORDER BY РеестрЛесопользователей.ИНН; "

                ' Writes the entry's name, address and INN into columns 2–4 of its first row, and
                ' its running number into column 1.
                CFRXLOut(myWS, sSQL, RowWS_2, 2)
                myWS.cells(RowWS_2, 1).value = pole
                pole = pole + 1
            End While
            myReaderIn.Close()

            L_РедактированиеФайла(myWS, 21, ListWidthColumns)

            ' The folder is named for today's date, not dateNewFile_, with month and day padded to
            ' two digits (month 3 becomes "03"). It is not created here.
            Dim templatePath As String = Settings.pathДанныеДляПересылки & String.Format("\{0}_{1}_{2}", Year(Now()).ToString, Month(Now()).ToString.PadLeft(2, "0"c), Microsoft.VisualBasic.DateAndTime.Day(Now()).ToString.PadLeft(2, "0"c))
            Dim NewSheetPath As String = templatePath & "\Реестр_НЛ_" & nameSubject & ".xlsx"
            ' Any earlier file of the same name is removed so that SaveAs does not meet an
            ' existing file.
            If Dir(NewSheetPath) <> "" Then Kill(NewSheetPath)

            myWB.SaveAs(Filename:=NewSheetPath)
            myWB.close()

            myWS = Nothing
            myWB = Nothing

            ' Excel is quit first, and then any windowless Excel still running is ended.
            excelApp.quit()
            excelApp = Nothing

            KillKillEXCEL()

            connect.Close()

            ' The template copy in the transfer folder is removed after use, so the next report
            ' runs the template checks at its start again.
            If System.IO.File.Exists(Settings.pathДанныеДляПересылки & "\" & Settings.Shablon_Reestr) Then
                System.IO.File.Delete(Settings.pathДанныеДляПересылки & "\" & Settings.Shablon_Reestr)
            End If

            MsgBox(String.Format("Созданы транспортный файл {0} и файл Реестр_НЛ_{1}.xlsx.", nameFileZip, nameSubject))

            ' Sets the main window's buttons to show the registry as the current view.
            mainWin.butReestr.IsChecked = True
            mainWin.butExport.IsChecked = False

            ' Process.Start on a folder path opens that folder in the shell.
            System.Diagnostics.Process.Start(templatePath)

        Catch ex As Exception
            ' On error the method shows the message, ends windowless Excel and closes the
            ' connection. The workbook is not saved.
            MsgBox(ex.Message)
            KillKillEXCEL()
            If connect.State = ConnectionState.Open Then connect.Close()

        Finally

            If connect.State = ConnectionState.Open Then connect.Close()

            Mouse.OverrideCursor = Cursors.Arrow

        End Try


    End Sub
#End Region

#Region "вывод в Excel"
    ''' <summary>
    ''' Writes the records of sSQL, read through connect, into the sheet from the cell (row_,
    ''' column_): a record a row, a field a column. Null fields leave their cell as it is. Strings
    ''' go in as text (the apostrophe prefix), so that Excel turns no INN into a number and no
    ''' court number such as 12/3 into a date.
    ''' </summary>
    Sub CFRXLOut(ByVal sheet As Object, ByVal sSQL As String, ByVal row_ As Integer, ByVal column_ As Integer)
        ' Reads through the module's connect, which must already be open. The Using block closes
        ' the reader before returning.
        Using reader As OleDb.OleDbDataReader = New OleDb.OleDbCommand(sSQL, connect).ExecuteReader
            Dim i As Integer = 0
            While reader.Read
                For j As Integer = 0 To reader.FieldCount - 1
                    ' i offsets the row and j the column. For example, with row_ 9 and column_ 13,
                    ' the third field of the second record goes to cell (10, 15).
                    If Not IsDBNull(reader(j)) Then sheet.Cells(row_ + i, column_ + j).Value = If(TypeOf reader(j) Is String, "'" & reader(j), reader(j))
                Next
                i += 1
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Sets the widths of the report's first countColumns columns and the format of its table, from
    ''' the header row 7 down to the last used row over those columns: wrapped text, aligned to the
    ''' top, with thin borders. The title above keeps its line.
    ''' </summary>
    Sub L_РедактированиеФайла(ByVal sheet As Object, ByVal countColumns As Integer, ByVal widths As List(Of Integer))
        ' Widths are taken by index j − 1, so the list needs at least countColumns entries.
        For j As Integer = 1 To countColumns
            sheet.Columns(j).ColumnWidth = widths(j - 1)
        Next
        ' Finds the last used row even when UsedRange does not start at row 1: if it starts at row
        ' 2 and spans 30 rows, lastRow is 31.
        Dim lastRow As Integer = sheet.UsedRange.Row + sheet.UsedRange.Rows.Count - 1
        With sheet.Range(sheet.Cells(7, 1), sheet.Cells(lastRow, countColumns))
            .WrapText = True
            .VerticalAlignment = -4160 ' xlTop
            .Borders.LineStyle = 1 ' xlContinuous
        End With
    End Sub

    ''' <summary>
    ''' Ends the Excel processes a report may leave behind: those without a window, and with
    ''' withVisible the visible ones too.
    ''' </summary>
    Sub KillEXCEL_V(ByVal withVisible As Boolean)
        For Each proc As Process In Process.GetProcessesByName("EXCEL")
            ' A zero MainWindowHandle marks an Excel with no main window, such as one started
            ' through CreateObject. With withVisible set, Excel windows open for the user are
            ' ended as well, losing any unsaved work.
            If withVisible OrElse proc.MainWindowHandle = IntPtr.Zero Then proc.Kill()
        Next
    End Sub

    ''' <summary>
    ''' Ends the window-less Excel process left after the report's Excel has quit.
    ''' </summary>
    Sub KillKillEXCEL()
        KillEXCEL_V(False)
    End Sub
#End Region

End Module
