' Builds a transfer archive from the local OLE DB database, and loads such an archive or a bare
' .dat database back, either replacing local data or merging into it. СоздатьПересФайл stamps the
' chosen rows with the export date in one transaction and then zips the database file at
' appPath\nameBD as data.dat. Импорт extracts that data.dat, checks it with
' ПроверкаНаДостоверность, copies its tables into the local database in one transaction and logs
' the outcome to fileProtocolLoad. Both export and import share the module-level connection
' `connect`, opening it only if it is closed and closing it in their Finally blocks, and both show
' the wait cursor until they return.
Imports System.IO.Path
Imports System.Security.Cryptography
Imports System.IO
Imports System.IO.Compression
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input

Module FunctionsForImportExport

#Region "пересылка/импорт/экспорт"

    ''' <summary>
    ''' Stamps the rows chosen for transfer and packs the database file into a dated zip. On success
    ''' nameFileZip receives the archive's full path and True is returned. Any failure returns False
    ''' and leaves nameFileZip unchanged. The stamps are committed before the file is read into the
    ''' archive, so if archiving then fails, the stamps stay in the database even though False is
    ''' returned.
    ''' </summary>
    Public Function СоздатьПересФайл(Cond1 As String, Cond2 As List(Of String), dateNewFile As DateTime, ByRef nameFileZip As String) As Boolean
        Try
            Mouse.OverrideCursor = Cursors.Wait
            If Directory.Exists(pathДанныеДляПересылки) = False Then Directory.CreateDirectory(pathДанныеДляПересылки)

            ' Apostrophes are dropped from the subject name here. Other characters invalid in file
            ' names are stripped before the archive's path is built.
            Dim fileName = String.Format("BD_РЕЕСТР_v{1}_{2}", appTitle.Substring(4), appVersion, __nameSubj__.Replace("'", ""))

            Dim comm As New OleDbCommand
            Dim allRec As Integer = 0
            Dim countRec As New Dictionary(Of String, Integer)

            ' `connect` is shared with the rest of the module, so it is opened only when it is not
            ' already open.
            If connect.State = ConnectionState.Open = False Then connect.Open()
            comm.Connection = connect
            Dim obTransaction As OleDbTransaction = connect.BeginTransaction
            comm.Transaction = obTransaction
            Try
                ' The date is written into the SQL text by convertDateTime, while the subject code
                ' goes in as a positional OleDb parameter. The parameters are cleared afterwards
                ' because the UPDATEs that follow use none, and OleDb binds parameters by
                ' position.
                comm.CommandText = String.Format("UPDATE Вход SET ДатаСозданияТранспорт = {0} WHERE КодСубъектаРФ = ?", convertDateTime(dateNewFile))
                comm.Parameters.AddWithValue("@codeSubj", __codeSubj__)
                comm.ExecuteNonQuery()
                comm.Parameters.Clear()
                For Each nameTable In New String() {"РеестрЛесопользователей", "Договоры", "Суды"}
                    allRec = 0
                    If nameTable = "РеестрЛесопользователей" Then
                        ' Cond1 is pasted in as a ready list of ИНН values, and each of Cond2 as a
                        ' complete WHERE condition. The caller must supply valid SQL fragments.
                        comm.CommandText = String.Format("UPDATE {0} SET ДатаВклФайл = {1} WHERE ИНН IN ({2});", nameTable, convertDateTime(dateNewFile.ToString), Cond1)
                        allRec = comm.ExecuteNonQuery
                    Else
                        ' Each condition in Cond2 runs as its own UPDATE against both Договоры and
                        ' Суды, and the affected counts are summed per table. An empty Cond2
                        ' stamps nothing in those two tables and records 0 for them.
                        For Each cond In Cond2
                            comm.CommandText = String.Format("UPDATE {0} SET ДатаВклФайл = {1} WHERE {2};", nameTable, convertDateTime(dateNewFile.ToString), cond)
                            allRec += comm.ExecuteNonQuery
                        Next
                    End If
                    countRec.Add(nameTable, allRec)
                Next
                obTransaction.Commit()
                obTransaction.Dispose()
            Catch ex As Exception
                ' Nothing is stamped, so no file is made and the caller marks nothing.
                obTransaction.Rollback()
                obTransaction.Dispose()
                Return False
            Finally
                ' The connection is closed after either the commit or the rollback, before the
                ' database file is read into the archive.
                If connect.State = ConnectionState.Open Then connect.Close()
            End Try

            ' Archives go into a subfolder named year_month_day from the current clock, with month
            ' and day zero-padded, so month 3 and day 7 end in _03_07. Exports made on the same
            ' day share this folder.
            Dim pathToArchive1 As String = pathДанныеДляПересылки & String.Format("\{0}_{1}_{2}", Year(Now).ToString, Month(Now).ToString.PadLeft(2, "0"), Day(Now).ToString.PadLeft(2, "0"))
            Directory.CreateDirectory(pathToArchive1)
            fileName = GetValidFileName(fileName)
            Dim pathZipFile As String = String.Format(pathToArchive1 & "\{0}.zip", fileName)
            ' The old zip must be deleted first. ZipFile.Open in Update mode opens an existing
            ' archive and would add a second data.dat entry to it instead of starting empty.
            If File.Exists(pathZipFile) = True Then File.Delete(pathZipFile)

            ' A loose data.dat left in the dated folder is removed; the archive entry below uses
            ' that same name.
            Dim pathDataFile As String = pathToArchive1 & "\data.dat"
            If File.Exists(pathDataFile) = True Then File.Delete(pathDataFile)

            __dateFileToZip__ = dateNewFile
            Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.Open(pathToArchive1 & "\" & fileName & ".zip", IO.Compression.ZipArchiveMode.Update)
                ' The database file becomes the archive's single entry, named data.dat. Импорт
                ' later extracts any entry whose name ends in .dat.
                archive.CreateEntryFromFile(appPath & "\" & nameBD, "data.dat", IO.Compression.CompressionLevel.Fastest)
            End Using
            nameFileZip = pathToArchive1 & "\" & fileName & ".zip"
            Return True
        Catch ex As Exception
            Return False
        Finally
            If connect.State = ConnectionState.Open Then connect.Close()
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Function

    ''' <summary>
    ''' Removes, without substitution, every character that Path.GetInvalidFileNameChars reports, so
    ''' a name containing a slash simply loses the slash. On an error it shows the message and
    ''' returns the name as far as it was cleaned.
    ''' </summary>
    Public Function GetValidFileName(filename_ As String) As String
        Try
            Dim invalidChars As Char() = Path.GetInvalidFileNameChars
            For Each ch As Char In invalidChars
                filename_ = filename_.Replace(ch, "")
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
        Return filename_
    End Function

    ''' <summary>
    ''' When replaceData is True, this asks for confirmation and replaces data. When it is False, it
    ''' merges without asking. Returns False on cancel, on a failed check or on a failed load.
    ''' </summary>
    Public Function Импорт(Optional replaceData As Boolean = True) As Boolean

        Dim successLoad As Boolean = False
        Dim successfully As Integer = 0
        Dim successUpload As Integer = 0
        Dim error_upload As Integer = 0
        Dim error_message As String = ""
        Dim rowAffectMain As Integer = 0
        ' isOpen becomes True once a file has been chosen. From then on, the Finally opens the
        ' protocol file whatever the outcome.
        Dim isOpen As Boolean = False

        Try
            Mouse.OverrideCursor = Cursors.Wait
            If replaceData Then
                ' Answering No returns before the file dialog appears; the Finally still restores
                ' the cursor.
                If MessageBox.Show("Внимание!" & vbCrLf & "Все данные в текущей бд будут удалены!" & vbCrLf & "Вы уверены, что готовы приступить к импорту информации?", "Удаление и импорт", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then Return False
            End If
            Dim dialog As New System.Windows.Forms.OpenFileDialog
            With dialog
                .AutoUpgradeEnabled = False
                .Filter = "Zip files (*.zip)|*.zip|BD files (*.dat)|*.dat"
                .Multiselect = False
                .DereferenceLinks = False
                .RestoreDirectory = True
                .InitialDirectory = appPath
            End With

            ' ShowDialog returns a DialogResult, and any non-zero value, Cancel included, converts
            ' to True. The file name stays empty after a cancel, so the check below is what skips
            ' a cancelled dialog.
            If dialog.ShowDialog Then
                If dialog.FileName <> "" Then
                    isOpen = True
                    Mouse.OverrideCursor = Cursors.Wait
                    Dim nameFileImp As String = IO.Path.GetFileName(dialog.FileName)
                    Dim pathImpFile As String = String.Empty, pathZipuse As String = String.Empty

                    ' A name containing .zip is treated as an archive. This is a case-sensitive
                    ' substring test, so it also matches .zip anywhere in the name.
                    If nameFileImp.Contains(".zip") Then
                        Using archive As System.IO.Compression.ZipArchive = System.IO.Compression.ZipFile.OpenRead(dialog.FileName)
                            For Each entry As IO.Compression.ZipArchiveEntry In archive.Entries
                                ' Every .dat entry is extracted over the same appPath\tmp.dat, so
                                ' when there are several, the last one in the archive is the one
                                ' imported. pathZipuse stays empty when the archive has no .dat
                                ' entry.
                                If entry.FullName.EndsWith(".dat", StringComparison.OrdinalIgnoreCase) Then
                                    entry.ExtractToFile(Combine(appPath, "tmp.dat"), True)
                                    pathZipuse = "tmp.dat"
                                End If
                            Next
                        End Using
                        pathImpFile = appPath & "\" & pathZipuse
                    Else
                        pathImpFile = dialog.FileName
                    End If
                    WriterTXT(fileProtocolLoad, "", False)
                    If connect.State = ConnectionState.Open = False Then connect.Open()
                    Dim comm As New OleDbCommand
                    comm.Connection = connect
                    Mouse.OverrideCursor = Cursors.Wait
                    Dim obTransaction As OleDbTransaction = connect.BeginTransaction
                    comm.Transaction = obTransaction
                    error_message = ""
                    ' The paths are compared as plain strings. Choosing the working database
                    ' itself as the .dat raises an error, which the outer Catch shows.
                    If appPath & "\" & nameBD = pathImpFile Then Throw New Exception("Вы пытаетесь загрузить базу из самой в себя")

                    ' An empty result means the file passed. Any other text is the reason for
                    ' rejection; it is written to the protocol and False is returned.
                    error_message = ПроверкаНаДостоверность(pathImpFile)
                    If error_message.Length > 0 Then
                        WriterTXT(fileProtocolLoad, "".PadLeft(90, "-"), True)
                        WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                        WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации"), True)
                        WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), pathImpFile), True)
                        WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ОШИБКА:", "".PadLeft(11, " "), error_message), True)
                        error_upload += 1
                        ' Nothing has been written to either database yet, so this rollback only
                        ' ends the open transaction.
                        obTransaction.Rollback()
                        obTransaction.Dispose()
                        successLoad = False
                        Return False
                    End If
                    Mouse.OverrideCursor = Cursors.Wait
                    WriterTXT(fileProtocolLoad, "".PadLeft(90, "-"), True)
                    WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ДАТА:", "".PadLeft(11, " "), Now.ToString("yyyy.MM.dd HH:mm")), True)
                    WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ДЕЙСТВИЕ:", "".PadLeft(7, " "), "Импорт информации"), True)
                    WriterTXT(fileProtocolLoad, String.Format("{0}{1}{2}", "ФАЙЛ:", "".PadLeft(11, " "), pathImpFile), True)
                    ' Each dictionary value completes "LEFT JOIN table ON …": it pairs an import
                    ' row (Upd) with a local row on the listed key columns and keeps only import
                    ' rows with no local match, detected by the local ИНН being Null. {0} is
                    ' filled with the table name, so for Прекращения the first column becomes
                    ' КодОснованияПрекращения. In merge mode, every main table except Арендодатели
                    ' needs an entry here, or cond.Item throws.
                    Try
                        ' A termination order may lack its number or date: with & '' two empty
                        ' values match, so a merge does not insert the same order again.
                        Dim cond As New Dictionary(Of String, String) From {
                             {"РеестрЛесопользователей", "Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"},
                             {"Договоры", "Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН  WHERE {0}.ИНН Is Null"},
                             {"ВидыИспользования", "Upd.КодВида = {0}.КодВида AND Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"},
                             {"Прекращения", "Upd.КодОснования{0} = {0}.КодОснования{0} AND Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"},
                             {"Суды", "Upd.НомерСудРешения = {0}.НомерСудРешения AND Upd.ДатаСудРешения = {0}.ДатаСудРешения AND Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"},
                             {"Документы", "Upd.Название = {0}.Название AND Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"},
                             {"Расторжения", "Upd.НомерПриказа & '' = {0}.НомерПриказа & '' AND Upd.ДатаПриказа & '' = {0}.ДатаПриказа & '' AND Upd.ТоргиСостоялись = {0}.ТоргиСостоялись AND Upd.ДоговорИлиТорг = {0}.ДоговорИлиТорг AND Upd.НомерДоговора = {0}.НомерДоговора AND Upd.ДатаДоговора = {0}.ДатаДоговора AND Upd.КодВидПраваПользования = {0}.КодВидПраваПользования AND Upd.КодСубъектаРФ = {0}.КодСубъектаРФ AND Upd.КодАрендодателя = {0}.КодАрендодателя AND Upd.ИНН = {0}.ИНН WHERE {0}.ИНН Is Null"}
                        }
                        For Each nameTable As String In listTablesMain
                            ' Each main table of the import file is copied to a _copy table first,
                            ' because the Арендодатели merge below rewrites codes inside the
                            ' import file. The last loop below puts the original rows back from these
                            ' copies and drops them.
                            comm.CommandText = String.Format("SELECT * INTO {0}_copy IN '{1}' FROM {0} IN '{1}'", nameTable, pathImpFile)
                            comm.ExecuteNonQuery()
                        Next
                        Mouse.OverrideCursor = Cursors.Wait
                        ' For each table, replaceData chooses between the key-matched merge and
                        ' the delete-and-copy path. Tables are processed in listTablesMain order.
                        For Each nameTable As String In listTablesMain
                            rowAffectMain = 0
                            If replaceData = False Then
                                If nameTable <> "Арендодатели" Then
                                    ' Import rows whose key columns equal those of an existing
                                    ' local row are not inserted, so rows already present locally
                                    ' are not added again.
                                    comm.CommandText = String.Format("INSERT INTO {0} SELECT Upd.* FROM (SELECT * FROM {0} IN '{1}')  AS Upd LEFT JOIN {0} ON " & cond.Item(nameTable), nameTable, pathImpFile)
                                    comm.ExecuteNonQuery()
                                Else
                                    Dim da As OleDbDataAdapter
                                    Dim dt As New DataTable("tmp")
                                    ' Finds lessors present in both databases under the same
                                    ' Название but with different codes. Column 0 holds the import
                                    ' code and column 1 the local code.
                                    comm.CommandText = String.Format("SELECT Upd.КодАрендодателя, {0}.КодАрендодателя FROM (SELECT * FROM {0} IN '{1}')  AS Upd INNER JOIN {0} ON Upd.Название = {0}.Название WHERE Upd.КодАрендодателя<>{0}.КодАрендодателя;", nameTable, pathImpFile)
                                    da = New OleDbDataAdapter(comm)
                                    da.Fill(dt)

                                    ' The next free code lies above the largest code in both
                                    ' files. For example, an imported maximum of 12 and a local
                                    ' maximum of 15 give 16. An empty table counts as a maximum of 0.
                                    comm.CommandText = String.Format("SELECT IIf(Upd.MaxKey1>Cur.MaxKey2,Upd.MaxKey1+1,Cur.MaxKey2+1) AS MaxKey FROM (SELECT IIf(Max(КодАрендодателя) Is Null,0,Max(КодАрендодателя)) AS MaxKey1 FROM Арендодатели IN '{1}')  AS Upd, (SELECT IIf(Max(КодАрендодателя) Is Null,0,Max(КодАрендодателя)) AS MaxKey2 FROM {0})  AS Cur;", nameTable, pathImpFile)
                                    ' CInt turns the scalar into the first free code, and each use
                                    ' of a fresh code below increments it.
                                    Dim maxKeyCur As Integer = CInt(comm.ExecuteScalar())
                                    For Each rwKey As DataRow In dt.Rows
                                        comm.CommandText = String.Format("SELECT COUNT(*) FROM {0} IN '{1}' WHERE КодАрендодателя = ?;", nameTable, pathImpFile)
                                        comm.Parameters.AddWithValue("@keyCur", rwKey.Item(1))
                                        ' If the import file already uses the local code for
                                        ' another lessor, that lessor is moved to a fresh code
                                        ' first. Otherwise the rename below would produce two
                                        ' rows with the same code.
                                        If comm.ExecuteScalar > 0 Then
                                            comm.Parameters.Clear()
                                            comm.CommandText = String.Format("UPDATE {0} IN '{1}' SET КодАрендодателя = {2} WHERE КодАрендодателя= ? ;", nameTable, pathImpFile, maxKeyCur)
                                            comm.Parameters.AddWithValue("@keyCur", rwKey.Item(1))
                                            comm.ExecuteNonQuery()
                                            ' The later rows that name the moved lessor follow it.
                                            For Each rwLater As DataRow In dt.Rows
                                                If rwLater.Item(0) = rwKey.Item(1) Then rwLater.Item(0) = maxKeyCur
                                            Next
                                            maxKeyCur += 1
                                        End If
                                        comm.Parameters.Clear()
                                        ' The import lessor then takes the local code. For
                                        ' example, with import A=1, B=2 and local A=2, the only
                                        ' pair is (1,2). Code 2 is already used by B in the import
                                        ' file, so B moves to 3 (both maxima are 2, plus 1), and
                                        ' then A changes from 1 to 2 to match the local row.
                                        comm.CommandText = String.Format("UPDATE {0} IN '{1}' SET КодАрендодателя = ? WHERE КодАрендодателя= ? ;", nameTable, pathImpFile)
                                        comm.Parameters.AddWithValue("@keyNew", rwKey.Item(1))
                                        comm.Parameters.AddWithValue("@keyOld", rwKey.Item(0))
                                        comm.ExecuteNonQuery()
                                        comm.Parameters.Clear()
                                    Next
                                    dt.Clear()
                                    dt = New DataTable("re")
                                    ' After the renames, an import lessor that shares a code with
                                    ' a local lessor but has a different name is a different
                                    ' lessor. Each such lessor is given a fresh code so that the
                                    ' final insert can add it.
                                    comm.CommandText = String.Format("SELECT Upd.КодАрендодателя FROM (SELECT * FROM {0} IN '{1}') AS Upd INNER JOIN {0} ON Upd.КодАрендодателя = {0}.КодАрендодателя WHERE Upd.Название <> {0}.Название;", nameTable, pathImpFile)
                                    da = New OleDbDataAdapter(comm)
                                    da.Fill(dt)
                                    If dt.Rows.Count > 0 Then
                                        ' No Null guard is needed here: a row in dt means both
                                        ' tables hold at least one lessor, so both maxima exist.
                                        comm.CommandText = String.Format("SELECT IIf(Upd.MaxKey1>Cur.MaxKey2,Upd.MaxKey1+1,Cur.MaxKey2+1) AS MaxKey FROM (SELECT Max(КодАрендодателя) AS MaxKey1 FROM Арендодатели IN '{1}')  AS Upd, (SELECT Max(КодАрендодателя) AS MaxKey2 FROM {0})  AS Cur;", nameTable, pathImpFile)
                                        maxKeyCur = CInt(comm.ExecuteScalar())
                                        For Each rwKey As DataRow In dt.Rows
                                            comm.CommandText = String.Format("UPDATE {0} IN '{1}' SET КодАрендодателя = {2} WHERE КодАрендодателя= ? ;", nameTable, pathImpFile, maxKeyCur)
                                            comm.Parameters.AddWithValue("@keyOld", rwKey.Item(0))
                                            comm.ExecuteNonQuery()
                                            comm.Parameters.Clear()
                                            maxKeyCur += 1
                                        Next
                                    End If
                                    ' Lessors renamed to a local code now match by code and are
                                    ' skipped. Only lessors new to the local database are added.
                                    comm.CommandText = String.Format("INSERT INTO {0} SELECT Upd.* FROM (SELECT * FROM {0} IN '{1}')  AS Upd LEFT JOIN {0} ON Upd.КодАрендодателя = {0}.КодАрендодателя WHERE {0}.КодАрендодателя Is Null;", nameTable, pathImpFile)
                                    comm.ExecuteNonQuery()
                                End If
                            Else
                                ' если обновление удалением
                                If {"РеестрЛесопользователей", "Арендодатели"}.Contains(nameTable) Then
                                    ' Replace mode empties these two tables, and the schema's
                                    ' cascade empties the contracts and their rows with them.
                                    comm.CommandText = String.Format("DELETE * FROM {0}", nameTable)
                                    comm.ExecuteNonQuery()
                                End If

                                ' rowAffectMain counts only this table's copied rows, because it
                                ' is reset at the start of each pass.
                                comm.CommandText = String.Format("INSERT INTO {0} SELECT * FROM {0} IN '{1}'", nameTable, pathImpFile)
                                rowAffectMain += comm.ExecuteNonQuery()
                            End If
                            successfully += 1
                        Next
                        ' Runs in both modes, although only the merge path changes the import
                        ' file.
                        For Each nameTable As String In listTablesMain
                            comm.CommandText = String.Format("DELETE * FROM {0} IN '{1}'", nameTable, pathImpFile)
                            comm.ExecuteNonQuery()
                            comm.CommandText = String.Format("INSERT INTO {0} IN '{1}' SELECT * FROM  {0}_copy IN '{1}'", nameTable, pathImpFile)
                            comm.ExecuteNonQuery()
                            ' The copy table is dropped by naming the import file through the
                            ' [;DATABASE=path] prefix rather than an IN clause.
                            comm.CommandText = String.Format("DROP TABLE [;DATABASE={1}].{0}_copy", nameTable, pathImpFile)
                            comm.ExecuteNonQuery()
                        Next
                        successLoad = True
                        obTransaction.Commit()
                        obTransaction.Dispose()
                        WriterTXT(fileProtocolLoad, "Успешно", True)
                        successUpload += 1
                    Catch ex As Exception
                        ' A failure anywhere in the copy, merge or restore steps rolls back the
                        ' local changes and is logged. The method then returns False through
                        ' successLoad.
                        WriterTXT(fileProtocolLoad, "Ошибка! " & ex.Message, True)
                        obTransaction.Rollback()
                        obTransaction.Dispose()
                        successLoad = False
                    End Try
                    ' Removes the extracted tmp.dat, which exists only when the import came from
                    ' an archive.
                    If pathZipuse <> String.Empty Then If File.Exists(appPath & "\" & pathZipuse) = True Then File.Delete(appPath & "\" & pathZipuse)
                    MsgBox("Готово. " & vbCrLf & "Подробности загрузки смотрите в файле " & "ПротоколЗагрузки" & ".txt", vbInformation, "Загрузка")
                End If
            End If
            Return successLoad
        Catch ex As Exception
            MsgBox("Ошибка Импорт: " & vbCrLf & ex.Message, vbExclamation, "Oшибка")
            Return False
        Finally
            ' The protocol file is opened whenever a file was chosen, including after a rejection
            ' or an error.
            If isOpen Then Process.Start(fileProtocolLoad)
            If connect.State = ConnectionState.Open Then connect.Close()
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string when nameFile passes every check, and otherwise a message naming the
    ''' file. The checks are that all main tables are present, that the database code and subject
    ''' code match this application, and that the main tables hold at least one row. It uses its own
    ''' connection, choosing the ACE or JET connection-string template to match the one already in
    ''' use.
    ''' </summary>
    Public Function ПроверкаНаДостоверность(ByVal nameFile As String) As String
        Try
            Dim countNotFoundTable As Integer = listTablesMain.Count  ' счетчик таблиц входящих в бд
            Dim countCurRecord As Integer
            Dim versionFromFile As String
            Dim conStr As String = IIf(connectionString_.Contains("ACE"), conStrACE, conStrJET)
            Using connectForExport As New OleDbConnection(String.Format(conStr, nameFile))
                Try
                    connectForExport.Open()

                    ' Restricting the schema query to type TABLE leaves out system tables and
                    ' views.
                    Dim dt As DataTable = connectForExport.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                    ' Проверка количества таблиц в базе
                    For i As Integer = 0 To dt.Rows.Count - 1
                        ' Each listed name found among the file's tables lowers the counter by
                        ' one, and a non-zero remainder converts to True. For example, finding 7
                        ' of 8 expected tables leaves 1, which rejects the file.
                        For j As Integer = 0 To listTablesMain.Count - 1
                            If dt.Rows(i)("TABLE_NAME").ToString = listTablesMain(j) Then
                                countNotFoundTable -= 1
                            End If
                        Next
                    Next

                    If countNotFoundTable Then Return String.Format("База не явлется {0} или база повреждена: {1}", appTitle, nameFile)

                    ' This cross-joins Версия and Вход, and every combination must carry appCodeBD
                    ' and the current subject code. If either table is empty, no row comes back
                    ' and neither code is checked.
                    Dim command As New OleDbCommand("SELECT Версия.Версия, Версия.КодБазы, Вход.КодСубъектаРФ FROM Версия, Вход;", connectForExport)
                    Dim reader = command.ExecuteReader
                    Do While reader.Read()
                        versionFromFile = reader(0).ToString
                        If appCodeBD <> reader(1).ToString Then
                            Return String.Format("Загружаемый файл не является файлом {0}: {1}", appTitle, nameFile)
                        End If
                        If __codeSubj__ <> reader(2).ToString Then Return ("Загружаемый файл пренадлежит другому субъекту: " & nameFile)
                    Loop
                    reader.Close()

                    countCurRecord = 0
                    For Each nameTable In listTablesMain
                        ' Row counts of all main tables are added together. Only a total of zero
                        ' rejects the file, so a single non-empty table is enough.
                        command.CommandText = String.Format("SELECT Count(*) AS [Cnt] FROM {0};", nameTable)
                        reader = command.ExecuteReader
                        Do While reader.Read()
                            countCurRecord += reader(0)
                        Loop
                        reader.Close()
                    Next
                    If countCurRecord = 0 Then
                        Return ("Загружаемый файл не содержит информации по выбранной организации." & nameFile)
                    End If

                    connectForExport.Close()
                Catch ex As Exception
                    ' Any exception while opening or reading the file, such as with a file that is
                    ' not a database, becomes a rejection message that includes the exception
                    ' text.
                    Return ("Ошибка при проверке БД " & nameFile & vbCrLf & ex.Message)
                End Try
            End Using

            Return ""
        Catch ex As Exception
            ' Errors outside the inner block, for example while building the connection or
            ' disposing it, return a shorter message without the exception text.
            Return ("Ошибка при проверке БД " & nameFile)
        End Try
    End Function

#End Region

End Module
