' A WPF control for entering a new contract ("bargain") of the owner shown in the parent cnt2Owner
' control, or for editing one. The same control also attaches PDF documents to that contract. All
' edits go to mdl.TmpContract, a working object shared through AppViewModel. On save it is checked
' by checkInfo, written with mdl.updateDate, and then either added to mdl.TmpOwner.Contracts or
' copied into SelectedBargain with MakeEqual. TypeWork ("new" or "edit") picks the path, and a
' successful save turns it into "edit". Document attach and delete, and the refusal mark, each
' call updateDate at once, without waiting for the Save button.
Imports System.Diagnostics.CodeAnalysis
Imports _РеестрНедобросовестных.Settings
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text.RegularExpressions
Public Class cnt3Bargain
    ''' <summary>
    ''' The parent whose dtGridBargains grid is scrolled to the saved contract.
    ''' </summary>
    Public Property parentMe As cnt2Owner
    Public Property mdl As AppViewModel
    ''' <summary>
    ''' Expected to be "new" or "edit". onLoaded treats any value other than "edit" as a new record.
    ''' </summary>
    Public Property TypeWork As String
    ''' <summary>
    ''' An exception during setup is shown in a message box and swallowed, so the control may still
    ''' open partly set up.
    ''' </summary>
    Sub New(ByRef parent_ As cnt2Owner, ByRef _mdl As AppViewModel, typework_ As String)
        Try
            InitializeComponent()
            parentMe = parent_
            mdl = _mdl
            TypeWork = typework_
            'Обязательное ограничение
            Me.Language = System.Windows.Markup.XmlLanguage.GetLanguage(System.Globalization.CultureInfo.CurrentCulture.Name)
            Me.DataContext = mdl
            ' Only hides future days in the calendar. A future date typed by hand is cleared in
            ' onSelectedDateChanged.
            dateBargain.DisplayDateEnd = Date.Now
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error!")
        End Try
    End Sub
    Private Sub onLoaded(sender As Object, e As RoutedEventArgs)
        ' Setting SelectedIndex raises onTypeDateChanged, which writes CourtWas back. Index 0
        ' therefore stands for CourtWas = True in both directions.
        If TypeWork = "edit" Then
            If mdl.TmpContract.CourtWas Then cmbTypeDate.SelectedIndex = 0 Else cmbTypeDate.SelectedIndex = 1
            ' The stored uses are shown as a tick would show them.
            txtUsed.Text = String.Join("; ", (From Md In mdl.TmpContract.Uses Where Md.IsSelected = True Select Md.Name).ToList)
        Else
            ' These defaults also raise the selection handlers, so a new contract starts with
            ' CourtWas = True.
            cmbTypeDate.SelectedIndex = 0
            cmbArendator.SelectedIndex = 0
            cmbType.SelectedIndex = 0
        End If
        viewApp()
    End Sub
    ''' <summary>
    ''' Runs only for butSave. Checks run first, then the database write, and the in-memory owner
    ''' list changes only if updateDate returns True.
    ''' </summary>
    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Try
            If sender.Name = "butSave" Then
                Dim err As String = String.Empty
                If err = "" Then
                    If checkInfo() = False Then
                        Exit Sub
                    End If
                    If mdl.updateDate("bargain", TypeWork) Then
                        If TypeWork = "new" Then
                            ' The contracts collection is created on first use, so an owner with
                            ' no contracts can take one.
                            If IsNothing(mdl.TmpOwner.Contracts) Then mdl.TmpOwner.Contracts = New ObservableCollection(Of Contract)
                            ' The grid gets a Contract built from TmpContract, not TmpContract
                            ' itself. It then becomes the selected row that later edits compare
                            ' against.
                            Dim NewContract As New Contract(mdl.TmpContract)
                            mdl.TmpOwner.Contracts.Add(NewContract)
                            mdl.TmpOwner.SelectedBargain = NewContract
                            parentMe.dtGridBargains.ScrollIntoView(NewContract)
                        Else
                            ' The edit stamp is set after the database write and before MakeEqual,
                            ' so the grid row shows it as well.
                            mdl.TmpContract.DateEdit = Date.Now
                            mdl.TmpOwner.SelectedBargain.MakeEqual(mdl.TmpContract)

                            parentMe.dtGridBargains.ScrollIntoView(mdl.TmpOwner.SelectedBargain)
                        End If
                    Else
                        MsgBox("Сохранение не возможно! Ошибка в данных.", vbExclamation, "Error")

                        Exit Sub
                    End If
                    ' After the first save the form stays open in edit mode. A second save is then
                    ' checked against SelectedBargain, and viewApp shows the documents row.
                    TypeWork = "edit"
                    ' Clearing IsDirty matters because CheckKeys refuses a "new" record that is
                    ' not dirty.
                    mdl.TmpContract.IsDirty = False
                    viewApp()
                    mdl.UpdateCountDogs()
                Else
                    MsgBox(err, vbExclamation, "Сохранение невозможно")
                End If
            Else
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            ' Exit Sub inside Try still reaches Finally, so the shared connection is closed on
            ' every path.
            If connect.State = ConnectionState.Open Then connect.Close()
        End Try
    End Sub
    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs)
        ' Reloads the marketplace list whenever the control leaves the visual tree.
        mdl.LoadMarketPlaces()
    End Sub
    ''' <summary>
    ''' Sizes the history panel and documents row to match TmpContract. A zero-pixel row is hidden,
    ''' and an Auto row is shown. With no DateCreate the whole history column collapses.
    ''' </summary>
    Sub viewApp()
        If IsNothing(mdl.TmpContract.DateCreate) Then
            rowLogChanges.Width = New GridLength(0)
        Else
            txtDateCreate.Text = $"Дата создания: {mdl.TmpContract.DateCreate}"
            If IsNothing(mdl.TmpContract.DateEdit) Then
                txtDateEdit.Text = ""
                rowDateEdit.Height = New GridLength(0)
            Else
                txtDateEdit.Text = $"Дата редактирования: {mdl.TmpContract.DateEdit}"
                rowDateEdit.Height = New GridLength(100, GridUnitType.Auto)
            End If
            rowLogChanges.Width = New GridLength(100, GridUnitType.Auto)
            If IsNothing(mdl.TmpContract.DateDelete) Then
                txtDateRemove.Text = ""
                rowDateRemove.Height = New GridLength(0)
            Else
                txtDateRemove.Text = $"Отказано: {mdl.TmpContract.DateDelete}"
                rowDateRemove.Height = New GridLength(100, GridUnitType.Auto)
            End If
        End If
        ' The button caption follows DateDelete, because onStop uses the same button both to set
        ' and to clear the refusal.
        If Not IsNothing(mdl.TmpContract.DateDelete) Then
            butStopText.Text = "Удалить пометку об отказе"
        Else
            butStopText.Text = "Отказано о включении в Реестр"
        End If
        ' Documents are shown only in edit mode, since they are attached to a contract that is
        ' already saved. A Nothing collection counts as 0.
        If TypeWork = "edit" Then
            ROWDocuments.Height = New GridLength(100, GridUnitType.Auto)
            Dim CountDoc As Integer = If(IsNothing(mdl.TmpContract.Documents), 0, mdl.TmpContract.Documents.Count)
            txtHeaderDocuments.Text = "ДОКУМЕНТЫ (всего " & CountDoc.ToString & ")"
        Else
            ROWDocuments.Height = New GridLength(0)
        End If
    End Sub
    Private Sub onUnchecked(sender As Object, e As RoutedEventArgs)
        ' Unticking the branch checkbox removes the branch. onCheckedBranch puts an empty Branch
        ' back when it is ticked again.
        If sender.Name = "cbxBranch" Then
            mdl.TmpContract.CurrentBranch = Nothing
        Else

        End If
    End Sub
    ''' <summary>
    ''' Acts only when the typed text matches no list item. Known names are left to the binding.
    ''' </summary>
    Private Sub onLostFocusBranch(sender As Object, e As RoutedEventArgs)
        If IsNothing(DirectCast(sender, ComboBox).SelectedItem) Then
            With DirectCast(sender, ComboBox)
                Dim NewName As String = .Text
                If Not IsNothing(.Text) AndAlso .Text <> "" Then
                    ' Keeps Latin and Cyrillic letters (ё/Ё too), digits, hyphen and space. Leading
                    ' non-letters are then cut. Example: "  12 ООО «Луч»" becomes "ООО Луч".
                    Dim r As New Regex("[^a-zA-Zа-яА-ЯёЁ0-9- ]")
                    NewName = r.Replace(NewName, "")
                    ' If the text has no letter at all, i stays 0. The test on the next check then
                    ' fails and the box is cleared, so "123" becomes "".
                    Dim i As Integer = 0
                    For iStart As Integer = 0 To Len(NewName) - 1
                        If Char.IsLetter(NewName(iStart)) Then
                            i = iStart
                            Exit For
                        End If
                    Next
                    If NewName <> "" AndAlso Char.IsLetter(NewName(i)) Then
                        ' Branch names are cut to 250 characters.
                        NewName = Mid(NewName.Substring(i), 1, 250)
                        .Text = NewName

                        ' Matching is by exact Name. A new branch is added to mdl.Branches and
                        ' made current only when no branch of that name exists.
                        Dim Exist As Boolean = (From row In mdl.Branches.Where(Function(row) row.Name = NewName)
                          Select 1).ToList.Count > 0
                        If NewName <> "" Then
                            If Not Exist Then
                                Dim CurBranch As New Branch(NewName, "")
                                mdl.Branches.Add(CurBranch)
                                mdl.TmpContract.CurrentBranch = CurBranch
                            End If
                        End If
                    Else
                        .Text = ""
                    End If
                End If
            End With
        Else

        End If
    End Sub
    ''' <summary>
    ''' Three gates run in order, each with its own message: key fields present, something changed
    ''' (edit only), and no duplicate. CheckUniqueness returning True means a duplicate exists.
    ''' </summary>
    Public Function checkInfo() As Boolean
        Dim err As Boolean = True
        If Not CheckKeys() Then
            MsgBox("Введите ключевые значения и сохраните!", vbInformation, "Невозможно сохранить")
            Return False
        Else
            If TypeWork = "edit" Then
                If mdl.TmpContract.CheckEqual(mdl.TmpOwner.SelectedBargain, "all") Then
                    MsgBox("Не было никаких изменений!", vbInformation, "Невозможно сохранить")
                    Return False
                End If
            End If
            err = mdl.CheckUniqueness(mdl.TmpContract, TypeWork, "bargain")
            If err Then
                MsgBox("Уже существует договор с такими же реквизитами!", vbInformation, "Невозможно сохранить")
                Return False
            End If
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns False for a new form nobody has touched, so its empty defaults are never saved.
    ''' </summary>
    Function CheckKeys() As Boolean
        Try
            If TypeWork = "new" And mdl.TmpContract.IsDirty = False Then Return False
            ' And binds tighter than Or, so the uses check fails only when txtUsed and cmbType are
            ' both empty. In VB, Nothing = "" is True, so a missing WWW also fails. Any exception
            ' from these checks also gives False.
            If dateBargain.Text = "" _
               Or txtLotContract.Text = "" _
               Or cmbArendator.Text = "" _
               Or txtUsed.Text = "" And cmbType.Text = "" _
               Or mdl.TmpContract.WWW = "" _
               Or IsNothing(mdl.TmpContract.Uses) _
                Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the "аренда" type lets the user pick uses. Any other type forces exactly one use, the
    ''' one with code "01", fills txtUsed with it and hides the picker.
    ''' </summary>
    Private Sub onTypeUsedChange(sender As Object, e As SelectionChangedEventArgs)
        If IsNothing(mdl.TmpContract.TypeUsed) = False Then
            If mdl.TmpContract.TypeUsed.NameType = "аренда" Then
                butAddUsed.Visibility = Visibility.Visible
            Else
                listboxUsed.SelectedIndex = 0
                For Each ModeUsed As ModeUsed In listboxUsed.Items
                    ModeUsed.IsSelected = If(ModeUsed.Code = "01", True, False)
                    If ModeUsed.Code = "01" Then txtUsed.Text = ModeUsed.Name
                Next
                RowWithUsed.Height = New GridLength(0)
                butAddUsed.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub
    ''' <summary>
    ''' A typed tenant name not in the list is cut to 250 characters and looked up in the
    ''' "АрендаторыВбд" table. If absent, it is added through UpdateTenants and then selected from
    ''' mdl.Tenants.
    ''' </summary>
    Private Sub onLostFocusArendar(sender As Object, e As RoutedEventArgs)
        If IsNothing(DirectCast(sender, ComboBox).SelectedItem) Then
            With DirectCast(sender, ComboBox)
                Dim NewName As String = .Text
                If Not IsNothing(.Text) AndAlso .Text <> "" Then
                    NewName = Mid(NewName, 1, 250)
                    .Text = NewName

                    Dim Exist As Boolean = (From row In ds.Tables("АрендаторыВбд").AsEnumerable.Where(Function(row) row.Field(Of String)("Название") = NewName)
                      Select 1).ToList.Count > 0
                    If NewName <> "" Then
                        If Not Exist Then
                            mdl.UpdateTenants(NewName)
                            Dim SelectedTenant = (From tn In mdl.Tenants.Where(Function(tn) tn.Name = NewName) Select tn).ToList
                            If SelectedTenant.Count > 0 Then cmbArendator.SelectedItem = New Tenant(SelectedTenant(0))
                        End If
                    End If
                Else
                    ' An empty entry selects a blank Tenant with id 0.
                    cmbArendator.SelectedItem = New Tenant(0, "")
                End If
            End With
        Else

        End If
    End Sub
    ''' <summary>
    ''' A typed marketplace name not in mdl.MarketPlaces is stored in WWW as it is, after a
    ''' 250-character cut.
    ''' </summary>
    Private Sub onLostFocusMarket(sender As Object, e As RoutedEventArgs)
        If IsNothing(DirectCast(sender, ComboBox).SelectedItem) Then
            With DirectCast(sender, ComboBox)
                Dim NewName As String = .Text
                If Not IsNothing(.Text) AndAlso .Text <> "" Then
                    NewName = Mid(NewName, 1, 250)
                    .Text = NewName

                    Dim Exist As Boolean = mdl.MarketPlaces.Contains(NewName)
                    If NewName <> "" Then
                        If Not Exist Then
                            mdl.TmpContract.WWW = NewName
                        End If
                    End If
                Else
                    ' Empty text stores an empty WWW, which CheckKeys then rejects.
                    mdl.TmpContract.WWW = NewName
                End If
            End With
        Else

        End If
    End Sub
    ''' <summary>
    ''' Скрывает меню выбора режима использования
    ''' </summary>
    Private Sub onHiddenUsed(sender As Object, e As RoutedEventArgs)
        RowWithUsed.Height = New GridLength(0)
    End Sub
    ''' <summary>
    ''' Toggles the uses picker. An Auto row's Value is not zero, so only a collapsed row reads as
    ''' hidden.
    ''' </summary>
    Private Sub onAddUsed(sender As Object, e As RoutedEventArgs)
        If RowWithUsed.Height.Value = 0 Then
            RowWithUsed.Height = New GridLength(100, GridUnitType.Auto)
        Else
            RowWithUsed.Height = New GridLength(0)
        End If
    End Sub
    Private Sub onSelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If sender.Name.ToString = "dateBargain" Then
            If dateBargain.Text <> "" Then
                ' Date.Parse uses the current culture, matching the Language set in the
                ' constructor. A date later than now is cleared.
                If Date.Parse(dateBargain.Text) > Date.Now Then
                    dateBargain.Text = ""
                End If
            End If
        End If
    End Sub
    Private Sub onChangeChecked(sender As Object, e As RoutedEventArgs)
        If sender.Name = "checkboxUses" Then
            ' Rebuilds the summary the same way onLoaded does, as the selected use names joined by
            ' "; ".
            txtUsed.Text = String.Join("; ", (From Md In mdl.TmpContract.Uses Where Md.IsSelected = True Select Md.Name).ToList)
        End If
    End Sub
    Private Sub onTypeDateChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The mdl guard covers selection events that can fire inside InitializeComponent, before
        ' mdl is assigned in the constructor.
        If Not IsNothing(mdl) Then
            Dim cbx = DirectCast(sender, ComboBox)
            If cbx.SelectedIndex = 0 Then
                mdl.TmpContract.CourtWas = True
            Else
                mdl.TmpContract.CourtWas = False
            End If
        End If
    End Sub
    Private Sub onPreviewText(sender As Object, e As Input.TextCompositionEventArgs)
        Try
            With DirectCast(sender, TextBox)
                ' For the contract number, a leading "0" is refused. After that only letters,
                ' digits, "/" and "-" are accepted.
                If sender.Name.ToString = "txtNumberContract" Then
                    If .Text.Length = 0 And e.Text = "0" Then e.Handled = True
                    If Char.IsLetterOrDigit(e.Text) = False And (Array.Exists(New String() {"/", "-"}, Function(x) x = e.Text)) = False Then e.Handled = True
                End If
            End With
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try
    End Sub

    Private Sub OnKeyDownText(sender As Object, e As KeyEventArgs)
        Try
            Const LengthText As Integer = 250
            Dim txt = DirectCast(sender, TextBox)
            ' The check runs before the key takes effect. At exactly 250 trimmed characters a key
            ' is still allowed, so the text can reach 251 before further keys are blocked.
            If Trim(txt.Text).Count > LengthText Then e.Handled = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub
    ''' <summary>
    ''' Toggles the documents grid and swaps the arrow image to match.
    ''' </summary>
    Private Sub onShowDocument(sender As Object, e As RoutedEventArgs)
        If rowGridDocuments.Height.Value = 0 Then
            ImgDocument.Source = New BitmapImage(New Uri("/img/arrow-top.png", UriKind.Relative))
            rowGridDocuments.Height = New GridLength(100, GridUnitType.Auto)
        Else
            rowGridDocuments.Height = New GridLength(0)
            ImgDocument.Source = New BitmapImage(New Uri("/img/arrow-bottom.png", UriKind.Relative))
        End If
    End Sub
    ''' <summary>
    ''' Rules for attaching: at most 5 files, no repeated file name on this contract, and a size of
    ''' 10485760 bytes (10 × 1024 × 1024) or less. The whole file is read into memory.
    ''' </summary>
    Private Sub onAddDocument(sender As Object, e As RoutedEventArgs)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            If IsNothing(mdl.TmpContract.Documents) Then mdl.TmpContract.Documents = New ObservableCollection(Of DocumentPDF)
            If mdl.TmpContract.Documents.Count < 5 Then
                Dim ofd As New System.Windows.Forms.OpenFileDialog
                ofd.AutoUpgradeEnabled = False
                ofd.Filter = "Pdf files (*.pdf)|*.pdf"
                ofd.Multiselect = False
                ofd.DereferenceLinks = False
                ofd.RestoreDirectory = True
                ofd.InitialDirectory = appPath
                Dim result As System.Windows.Forms.DialogResult = ofd.ShowDialog()
                ' Any nonzero DialogResult counts as True here, so a cancelled dialog is caught by
                ' the empty file name test below.
                If result Then
                    If Not ofd.FileName = "" Then
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim NameFile As String = Path.GetFileName(ofd.FileName)
                        If mdl.TmpContract.Documents.Count > 0 Then
                            If (From doc In mdl.TmpContract.Documents.Where(Function(doc) doc.Name = NameFile)
                                       Select 1).Count > 0 Then
                                MsgBox("К данному договору уже прикреплен файл с таким же названием!", MsgBoxStyle.Information, "Файл не прикреплен")
                                Exit Sub
                            End If
                        End If
                        Dim sizeSelectedFile As Long = New FileInfo(ofd.FileName).Length
                        If sizeSelectedFile > 10485760 Then
                            MsgBox("Размер прикрепленного файла должен быть меньше 10 МБ!", MsgBoxStyle.Information, "Нельзя добавить файл")
                            Exit Sub
                        End If
                        Mouse.OverrideCursor = Cursors.Wait
                        Dim fStream As FileStream = File.OpenRead(ofd.FileName)
                        Dim binaryReader As New BinaryReader(fStream)
                        ' CInt is safe because the size was already limited to 10 MB above.
                        Dim binaryData As Byte() = binaryReader.ReadBytes(CInt(sizeSelectedFile))
                        binaryReader.Close()
                        Dim NewDoc As New DocumentPDF(NameFile, Date.Now, binaryData)
                        mdl.TmpContract.Documents.Add(NewDoc)
                        dtGridDocuments.SelectedItem = New DocumentPDF(NewDoc)
                        dtGridDocuments.ScrollIntoView(NewDoc)
                        ' updateDate("document", "new") works from SelectedDocument, so it is
                        ' filled from the new document first. If the write fails, the document is
                        ' taken out of the list again.
                        mdl.TmpContract.SelectedDocument.MakeEqual(NewDoc)

                        If mdl.updateDate("document", "new") Then
                            viewApp()
                            MsgBox("Файл прикреплен", vbInformation, "Готово")
                        Else
                            mdl.TmpContract.Documents.Remove(NewDoc)
                        End If
                    End If
                End If
            Else
                MsgBox("К одному договору можно прикрепить не более 5 файлов!", MsgBoxStyle.Information, "Нельзя добавить файл")
            End If

            ' Every owner contract whose key fields match TmpContract gets the same Documents
            ' collection, so its count stays current. This also runs when nothing was attached.
            For Each contr In mdl.TmpOwner.Contracts
                With contr
                    If .CheckEqual(mdl.TmpContract, "key") Then .Documents = mdl.TmpContract.Documents
                End With
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        Finally
            ' Exit Sub inside Try still reaches Finally, so the wait cursor is always reset.
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub
    Private Sub onDeleteDoc(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(mdl.TmpContract.SelectedDocument) Then
                ' The database row is deleted first. The list changes only if that succeeds.
                If mdl.updateDate("document", "delete") Then
                    mdl.TmpContract.Documents.Remove(mdl.TmpContract.SelectedDocument)
                    mdl.TmpContract.SelectedDocument = Nothing
                    MsgBox("Файл удален", vbInformation, "Готово")
                End If
            End If
            viewApp()
            ' The open tender's stored row gets the current collection.
            mdl.TmpOwner.SelectedBargain.Documents = mdl.TmpContract.Documents
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try
    End Sub
    Private Sub onDownLoadDoc(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(mdl.TmpContract.SelectedDocument) Then
                If Not Directory.Exists(pathСканы) Then
                    Directory.CreateDirectory(pathСканы)
                End If
                ' The file is written to the scans folder under its stored name, replacing any
                ' file of that name (FileMode.Create). It is then opened with the program
                ' associated with it.
                Dim strFileName As String = pathСканы & "\" & mdl.TmpContract.SelectedDocument.Name
                Dim myFile As IO.FileStream = New IO.FileStream(strFileName, FileMode.Create, FileAccess.Write, FileShare.None)
                myFile.Write(mdl.TmpContract.SelectedDocument.DataFile, 0, mdl.TmpContract.SelectedDocument.DataFile.Length)
                myFile.Close()
                System.Diagnostics.Process.Start(strFileName)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try
    End Sub
    Private Sub onCheckedBranch(sender As Object, e As RoutedEventArgs)
        ' Ticking the branch checkbox puts an empty Branch in place, so the branch fields have an
        ' object to bind to.
        If IsNothing(mdl.TmpContract.CurrentBranch) Then
            mdl.TmpContract.CurrentBranch = New Branch("", "")
        Else
        End If
    End Sub
    ''' <summary>
    ''' Toggles the refusal mark after the database call succeeds. A null DateDelete is set to now,
    ''' and an existing one is cleared, on both the working copy and the grid row. viewApp then
    ''' updates the caption.
    ''' </summary>
    Private Sub onStop(sender As Object, e As RoutedEventArgs)
        Try
            If mdl.updateDate("contract", "stop") Then
                If IsNothing(mdl.TmpContract.DateDelete) Then
                    mdl.TmpOwner.SelectedBargain.DateDelete = Date.Now
                    mdl.TmpContract.DateDelete = Date.Now
                Else
                    mdl.TmpOwner.SelectedBargain.DateDelete = Nothing
                    mdl.TmpContract.DateDelete = Nothing
                End If
                viewApp()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
    End Sub
End Class
