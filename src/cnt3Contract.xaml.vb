' Drives a WPF form that edits one contract, the working copy mdl.TmpContract, against the owner's
' stored contracts in mdl.TmpOwner. The constructor binds the view to the shared AppViewModel.
' onLoaded and viewExpanders then size grid rows and set captions from the contract's state, and
' most handlers rerun viewExpanders after a change. Saving, stopping, deleting and attaching go
' through mdl.updateDate, and the in-memory collections follow that call's True or False result.
' Court and violation records are edited in child controls that ViewPage puts into AreaData in
' place of the contract rows, until ViewPage("all") brings those rows back. A new contract must be
' saved once, which switches TypeWork to "edit", before courts or violations can be added.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows.Controls.Primitives
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging

Public Class cnt3Contract
    ''' <summary>
    ''' Set True after the first successful save in onSave; onAddCourt and onAddViolation require it
    ''' while TypeWork is still "new".
    ''' </summary>
    Public saveWas As Boolean = False
    ''' <summary>
    ''' Owning cnt2Owner. onSave scrolls its dtGridContracts to a newly added contract, and ViewPage
    ''' reaches one level higher through parentMe.parentMe for butContract and changeViewApp.
    ''' </summary>
    Public Property parentMe As cnt2Owner
    Public Property mdl As AppViewModel
    ''' <summary>
    ''' Holds "new" or "edit" in the shown code. Checks and layout branch on it, and onSave sets it
    ''' to "edit" after a successful save, so later saves pass "edit" to mdl.updateDate and use
    ''' MakeEqual instead of adding a contract.
    ''' </summary>
    Public Property TypeWork As String
    ''' <summary>
    ''' Child editors currently placed in AreaData; ViewPage creates them and clears them again on
    ''' "all".
    ''' </summary>
    Public Property TmpCourt As cnt4Court
    Public Property TmpViolation As cnt4Violation

    ''' <summary>
    ''' Parameters are passed ByRef but only read. Any exception is shown in a message box and not
    ''' rethrown, so construction still returns.
    ''' </summary>
    Sub New(ByRef parent_ As cnt2Owner, ByRef _mdl As AppViewModel, ByVal typework_ As String)
        Try
            InitializeComponent()
            parentMe = parent_ 'ссылка на род. элемент
            mdl = _mdl
            TypeWork = typework_
            ' XAML bindings resolve against the shared model, so edits on this form write straight
            ' into mdl.TmpContract.
            Me.DataContext = mdl 'привязка к глоб. моделе  

            ' Limits the calendar to dates up to now; typed dates are checked separately in
            ' datepickDateContract_SelectedDateChanged.
            datepickDateContract.DisplayDateEnd = DateTime.Now 'ограничение календаря по текущей дате
            ' Takes the form's language from the current culture, so bound dates and numbers are
            ' shown in local format.
            Me.Language = XmlLanguage.GetLanguage(CultureInfo.CurrentCulture.Name)
            ' The courts grid stays in ascending DateC order whatever order courts are added in.
            dtGridCourts.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("DateC", System.ComponentModel.ListSortDirection.Ascending))
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error!")
        End Try
    End Sub
    ''' <summary>
    ''' Typed text is not limited by DisplayDateEnd, so a parsed date later than now is cleared
    ''' here.
    ''' </summary>
    Private Sub datepickDateContract_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim dt As DatePicker = CType(sender, DatePicker)

        ' Empty text returns early, because Date.Parse throws on an empty string.
        If dt.Text = "" Then
            Exit Sub
        End If

        If Date.Parse(dt.Text) > DateTime.Now Then
            dt.Text = ""

        End If
    End Sub
    ''' <summary>
    ''' Toggles the uses row, treating a zero height value as the hidden state.
    ''' </summary>
    Private Sub onAddUsed(sender As Object, e As RoutedEventArgs)
        If RowWithUsed.Height.Value = 0 Then
            RowWithUsed.Height = New GridLength(100, GridUnitType.Auto)
        Else
            RowWithUsed.Height = New GridLength(0)
        End If
    End Sub
    Private Sub onHiddenUsed(sender As Object, e As RoutedEventArgs)
        RowWithUsed.Height = New GridLength(0)
    End Sub

    Private Sub onCheck(sender As Object, e As RoutedEventArgs)
        Console.WriteLine("12")
    End Sub

    ''' <summary>
    ''' Rebuilds the summary from the model, not from the ticked box alone, so it lists every item
    ''' marked isSelected: items A and C give "A; C". sender.Name is resolved late-bound, and any
    ''' sender not named checkboxUses refreshes the terminations text.
    ''' </summary>
    Private Sub onChangeChecked(sender As Object, e As RoutedEventArgs)
        If sender.Name = "checkboxUses" Then
            txtUsed.Text = String.Join("; ", mdl.TmpContract.Uses.Where(Function(Md) Md.isSelected).Select(Function(Md) Md.Name).ToList)
        Else
            txtTerminations.Text = String.Join("; ", mdl.TmpContract.Terminations.Where(Function(Md) Md.isSelected).Select(Function(Md) Md.Name).ToList)
        End If
    End Sub

    ''' <summary>
    ''' Opening the terminations row also closes the uses row, so at most one picker is open;
    ''' closing leaves the uses row unchanged.
    ''' </summary>
    Private Sub onAddTerminations(sender As Object, e As RoutedEventArgs)
        If RowWithTerminations.Height.Value = 0 Then
            RowWithTerminations.Height = New GridLength(100, GridUnitType.Auto)
            RowWithUsed.Height = New GridLength(0)
        Else
            RowWithTerminations.Height = New GridLength(0)
        End If
    End Sub
    Private Sub onHiddenTerminations(sender As Object, e As RoutedEventArgs)
        RowWithTerminations.Height = New GridLength(0)
    End Sub
    ''' <summary>
    ''' The sender's name picks the target: a name containing "Court" deletes the selected court,
    ''' any other name the selected violation. The item leaves its list only after mdl.updateDate
    ''' reports success, and the selection is cleared so no later action points at a removed row.
    ''' </summary>
    Private Sub butDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            If MessageBox.Show("Удалить эту запись?", "Удаление", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                If sender.Name.ToString.Contains("Court") Then
                    If Not IsNothing(mdl.TmpContract.SelectedCourt) Then
                        If mdl.updateDate("court", "delete") Then
                            mdl.TmpContract.Courts.Remove(mdl.TmpContract.SelectedCourt)
                            mdl.TmpContract.SelectedCourt = Nothing
                        End If

                    End If
                Else
                    If Not IsNothing(mdl.TmpContract.SelectedViolation) Then
                        If mdl.updateDate("violation", "delete") Then
                            mdl.TmpContract.Violations.Remove(mdl.TmpContract.SelectedViolation)
                            mdl.TmpContract.SelectedViolation = Nothing
                        End If

                    End If
                End If
            End If
            ' Runs even when the user answers No, so counts and grid visibility are refreshed
            ' either way.
            viewExpanders()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Gate before saving. Keys must be filled, an edit must differ from the stored contract, and
    ''' the uniqueness test must pass. Each failure shows its own message and returns False.
    ''' </summary>
    Function checkInfo() As Boolean
        Dim isUnique As Boolean = True 'допущение что договор уникальный за искл. редактирования
        If Not CheckKeys() Then 'проверка на заполн. ключей 
            MsgBox("Введите ключевые значения и сохраните!", vbInformation, "Невозможно сохранить")
            Return False
        Else
            If TypeWork = "edit" Then
                ' "all" compares the working copy with the selected stored contract; equality
                ' means there is nothing to save.
                If mdl.TmpContract.CheckEqual(mdl.TmpOwner.SelectedContract, "all") Then
                    MsgBox("Не было никаких изменений!", vbInformation, "Невозможно сохранить")
                    Return False
                End If
            End If


            ' A True result from CheckUniqueness is taken as a clash with an existing contract and
            ' blocks the save.
            isUnique = mdl.CheckUniqueness(mdl.TmpContract, TypeWork, "contract") 'проверка на уникальность
            If (isUnique) Then 'если !уникальн 
                MsgBox("Уже существует договор с такими же реквизитами!", vbInformation, "Невозможно сохранить")
                Return False

            End If


            Return True

        End If
    End Function

    ''' <summary>
    ''' Acts only when no tenant object is selected but text was typed. A name missing from the
    ''' АрендаторыВбд table is added through mdl.UpdateTenants and then selected by the Id of the
    ''' first tenant with that name. Any exception returns False.
    ''' </summary>
    Function checkArendator() As Boolean
        Try
            If IsNothing(mdl.TmpContract.CurrentTenant) Then
                Dim textTenant = cmbArendator.Text

                Dim exist As Boolean = (From row In ds.Tables("АрендаторыВбд").AsEnumerable()
                                     Where row.Field(Of String)("Название") = textTenant
                                     Select 1).ToList.Count > 0

                ' The existence query runs before this test, but an empty name never adds a
                ' tenant.
                If textTenant <> "" Then
                    If Not exist Then

                        mdl.UpdateTenants(textTenant)
                        ' Item(0) throws when no tenant with that name is found after the update,
                        ' and the Catch turns that into False.
                        cmbArendator.SelectedValue = (From tn In mdl.Tenants
                                                         Where tn.Name = textTenant
                                                         Select tn.Id).ToList.Item(0)
                    End If

                End If

            End If
            Return True
        Catch ex As Exception
            Return False

        End Try
    End Function
    ''' <summary>
    ''' Applies only to branched contracts with no CurrentBranch. A typed name not yet in
    ''' mdl.Branches is added as a new Branch and selected by assigning that name to the combo's
    ''' SelectedValue. Any exception returns False.
    ''' </summary>
    Function checkBranch() As Boolean
        Try
            If mdl.TmpContract.isBranched Then
                If IsNothing(mdl.TmpContract.CurrentBranch) Then
                    Dim textBranch = cmbBranch.Text

                    Dim exist As Boolean = (From row In mdl.Branches
                                            Where row.Name = textBranch
                                            Select 1).ToList.Count > 0

                    If textBranch <> "" Then
                        If Not exist Then
                            mdl.Branches.Add(New Branch(textBranch, ""))

                            cmbBranch.SelectedValue = (From tn In mdl.Branches
                                                             Where tn.Name = textBranch
                                                       Select tn.Name).ToList.Item(0)
                        End If
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' Runs only for the sender named butSave. The order matters: checkArendator and checkBranch
    ''' run first so a typed tenant or branch is already an entry and selected before checkInfo and
    ''' mdl.updateDate see the contract. The owner's list is touched only after updateDate succeeds.
    ''' </summary>
    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Console.WriteLine("onSave")
        Try

            If sender.Name = "butSave" Then
                Dim strError As String = String.Empty 'признак ошибки проверки на уник. договора

                If strError = "" Then
                    checkArendator()
                    checkBranch()
                    If Not checkInfo() Then
                        Exit Sub
                    End If

                    If mdl.updateDate("contract", TypeWork) Then
                        ' A new contract gets DateCreate and joins the owner's list, which is
                        ' created if absent, and is then selected and scrolled into view in the
                        ' parent grid. An edit gets DateEdit, and its values are copied into the
                        ' selected stored contract through MakeEqual.
                        If TypeWork = "new" Then
                            If IsNothing(mdl.TmpOwner.Contracts) Then mdl.TmpOwner.Contracts = New ObservableCollection(Of Contract)
                            ' The list gets a copy of TmpContract, which becomes the stored row
                            ' the screen edits.
                            mdl.TmpContract.DateCreate = DateTime.Now
                            Dim NewContract As New Contract(mdl.TmpContract)
                            mdl.TmpOwner.Contracts.Add(NewContract)
                            mdl.TmpOwner.SelectedContract = NewContract
                            parentMe.dtGridContracts.ScrollIntoView(NewContract)
                        Else
                            mdl.TmpContract.DateEdit = DateTime.Now
                            mdl.TmpOwner.SelectedContract.MakeEqual(mdl.TmpContract)
                        End If
                        saveWas = True
                    Else

                        MsgBox("Сохранение не возможно! Ошибка в данных.", vbExclamation, "Error")
                        Exit Sub
                    End If

                    ' After any successful save the form is in edit mode. viewExpanders then shows
                    ' documents and courts, the dirty flag is reset, and mdl.UpdateCountDogs is
                    ' called.
                    TypeWork = "edit"
                    Me.viewExpanders
                    mdl.TmpContract.IsDirty = False
                    mdl.UpdateCountDogs()
                Else

                    MsgBox(strError, vbExclamation, "Сохранение невозможно")
                End If

            Else
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Error")
        Finally
            ' Finally closes the shared connection however the save path ended, including the
            ' early Exit Sub returns.
            If connect.State = ConnectionState.Open Then connect.Close()

        End Try
    End Sub
    ''' <summary>
    ''' Recomputes layout from the working contract. The change-log column appears only once
    ''' DateCreate is set, and its edit and refusal rows show only for dates that are present. The
    ''' stop button caption follows DateDelete. In edit mode the documents row, counts and grids are
    ''' shown; otherwise documents are hidden and the court border is hidden.
    ''' </summary>
    Sub viewExpanders()
        If IsNothing(mdl.TmpContract.DateCreate) Then
            Me.rowLogChanges.Width = New GridLength(0)
        Else
            Me.txtDateCreate.Text = $"Создание: {mdl.TmpContract.DateCreate}"

            If IsNothing(mdl.TmpContract.DateEdit) Then
                Me.txtDateEdit.Text = ""
                Me.rowDateEdit.Height = New GridLength(0)

            Else
                Me.txtDateEdit.Text = $"Редактирование: {mdl.TmpContract.DateEdit}"
                Me.rowDateEdit.Height = New GridLength(100, GridUnitType.Auto)
            End If


            If IsNothing(mdl.TmpContract.DateDelete) Then
                Me.txtDateRemove.Text = ""
                Me.rowDateRemove.Height = New GridLength(0)
            Else
                Me.txtDateRemove.Text = $"Отказано: {mdl.TmpContract.DateDelete}"
                Me.rowDateRemove.Height = New GridLength(100, GridUnitType.Auto)
            End If

            Me.rowLogChanges.Width = New GridLength(100, GridUnitType.Auto)
        End If

        If Not IsNothing(mdl.TmpContract.DateDelete) Then
            butStopText.Text = "Удалить пометку об отказе"
        Else
            butStopText.Text = "Отказано о включении в Реестр"
        End If


        If TypeWork = "edit" Then
            ROWDocuments.Height = New GridLength(100, GridUnitType.Auto)
            ' Documents can be Nothing before the first attachment, so the count falls back to 0.
            Dim myCount = If(IsNothing(mdl.TmpContract.Documents), 0, mdl.TmpContract.Documents.Count)
            txtHeaderDocuments.Text = "ДОКУМЕНТЫ (всего " + myCount.ToString + ")"

            ' Each grid collapses when its collection is Nothing or empty. IIf evaluates both of
            ' its branches, and both are constants here.
            dtGridCourts.Visibility = IIf(Not (IsNothing(mdl.TmpContract.Courts) OrElse mdl.TmpContract.Courts.Count = 0), Visibility.Visible, Visibility.Collapsed)
            dtGridDocuments.Visibility = IIf(Not (IsNothing(mdl.TmpContract.Documents) OrElse mdl.TmpContract.Documents.Count = 0), Visibility.Visible, Visibility.Collapsed)
            ' The number comes from dtGridCourts.Items, so it counts what the grid currently
            ' holds.
            txtHeaderViolations.Text = "СУДЫ (всего " + dtGridCourts.Items.Count.ToString + ")"

            If Not IsNothing(mdl.TmpContract.Violations) Then
                If Not mdl.TmpContract.Violations.Count = 0 Then
                    ' ShowOrHidden flips the courts grid rather than forcing it open, so each call
                    ' of viewExpanders with violations present switches it to the opposite state.
                    ShowOrHidden("violation")
                End If
            End If
            borderCourt.Visibility = Visibility.Visible
        Else
            ROWDocuments.Height = New GridLength(0)
            borderCourt.Visibility = Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' In edit mode shows the stored type and the selected uses and terminations. A new contract
    ''' starts on the first type and the first tenant, so mdl.Tenants needs at least one item or
    ''' Item(0) throws. viewExpanders runs last so the layout matches TypeWork.
    ''' </summary>
    Private Sub onLoaded(sender As Object, e As RoutedEventArgs)
        If TypeWork = "edit" Then
            If Not IsNothing(mdl.TmpContract.TypeUsed) Then
                cmbType.SelectedValue = mdl.TmpContract.TypeUsed.CodeType
            End If
            ' The stored uses and termination reasons are shown as a tick would show them.
            txtUsed.Text = String.Join("; ", mdl.TmpContract.Uses.Where(Function(Md) Md.isSelected).Select(Function(Md) Md.Name).ToList)
            txtTerminations.Text = String.Join("; ", mdl.TmpContract.Terminations.Where(Function(Md) Md.isSelected).Select(Function(Md) Md.Name).ToList)
        Else
            Me.cmbType.SelectedIndex = 0
            Me.cmbArendator.SelectedIndex = 0
            Me.cmbArendator.SelectedItem = mdl.Tenants.Item(0)
        End If
        viewExpanders()
    End Sub


    ''' <summary>
    ''' Blocked until a new contract has been saved once, and also while TmpContract reports
    ''' HasError. Both selections are cleared so the court editor opens with no court or violation
    ''' selected.
    ''' </summary>
    Private Sub onAddCourt(sender As Object, e As RoutedEventArgs)

        If ((TypeWork = "new") And (Not saveWas)) Or (mdl.TmpContract.HasError) Then
            MsgBox("Сначала введите ключевые значения!", vbInformation, "Невозможно сохранить")
            Exit Sub
        End If
        If CheckKeys() Then
            mdl.TmpContract.SelectedCourt = Nothing
            mdl.TmpContract.SelectedViolation = Nothing
            ViewPage("court", "new")
        Else
            MsgBox("Сначала введите основные значения и сохранитесь", vbExclamation, "Error!")
        End If

    End Sub
    ''' <summary>
    ''' Same saved-once gate as onAddCourt but without the HasError test; the current selections are
    ''' left as they are.
    ''' </summary>
    Private Sub onAddViolation(sender As Object, e As RoutedEventArgs)
        If ((TypeWork = "new") And (Not saveWas)) Then
            MsgBox("Сначала введите ключевые значения!", vbInformation, "Невозможно сохранить")
            Exit Sub
        End If

        If CheckKeys() Then
            ViewPage("violation", "new")
        Else
            MsgBox("Сначала введите основные значения и сохранитесь", vbExclamation, "Error!")
        End If

    End Sub


    ''' <summary>
    ''' Shared by both grids. A sender name containing "Court" opens the selected court, any other
    ''' name the selected violation, and nothing happens without a selection.
    ''' </summary>
    Private Sub Row_DoubleClick(sender As Object, e As MouseButtonEventArgs)

        If IsNothing(IIf(sender.Name.contains("Court"), mdl.TmpContract.SelectedCourt, mdl.TmpContract.SelectedViolation)) Then
            Exit Sub
        End If
        ViewPage(IIf(sender.Name.contains("Court"), "court", "violation"), "edit")
    End Sub

    ''' <summary>
    ''' A new contract that was never edited fails at once. Otherwise the number, tenant, date and
    ''' type texts must be non-empty and the Terminations and Uses collections must exist. An
    ''' exception counts as failure.
    ''' </summary>
    Function CheckKeys() As Boolean
        Try
            If (TypeWork = "new") And (Not mdl.TmpContract.IsDirty) Then
                Return False
            End If

            If (txtNumberContract.Text = "") Or (cmbArendator.Text = "") Or (datepickDateContract.Text = "") Or (cmbType.Text = "") _
                Or (IsNothing(mdl.TmpContract.Terminations)) Or (IsNothing(mdl.TmpContract.Uses)) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Switches the body between the contract form and a child editor. "all" restores the contract
    ''' row, empties AreaData, drops both editors and their model records, refreshes the layout and
    ''' makes sure the top-level butContract toggle is checked.
    ''' </summary>
    Sub ViewPage(ByVal table As String, ByVal action As String) 'table - [court,violation,all], action:[edit,new]
        If table = "all" Then
            Me.rowContract.Height = New GridLength(100, GridUnitType.Star)
            Me.AreaData.Content = Nothing
            TmpCourt = Nothing
            Me.rowArea.Height = New GridLength(0)
            TmpViolation = Nothing

            mdl.TmpCourt = Nothing
            mdl.TmpViolation = Nothing
            Me.viewExpanders
            If Not parentMe.parentMe.butContract.IsChecked Then parentMe.parentMe.butContract.IsChecked = True
        Else
            ' Called with "court" for both court and violation editing, before the contract row is
            ' hidden.
            parentMe.parentMe.changeViewApp("court", "")
            Me.rowContract.Height = New GridLength(0)
            Me.rowArea.Height = New GridLength(100, GridUnitType.Star)
            If table = "court" Then
                ' "new" builds a blank model record and "edit" builds one from the selected item;
                ' the editor control then gets this form, the model and the action.
                If {"edit", "new"}.Contains(action) Then
                    If action = "new" Then
                        mdl.TmpCourt = New Court(Nothing, Nothing, Nothing, Nothing)
                    Else
                        mdl.TmpCourt = New Court(mdl.TmpContract.SelectedCourt)

                    End If

                    TmpCourt = New cnt4Court(Me, mdl, action)
                    Me.AreaData.Content = TmpCourt
                End If
            ElseIf table = "violation" Then
                If {"edit", "new"}.Contains(action) Then
                    If action = "new" Then
                        mdl.TmpViolation = New Violation(Nothing, Nothing)
                    Else
                        mdl.TmpViolation = New Violation(mdl.TmpContract.SelectedViolation)
                    End If

                    TmpViolation = New cnt4Violation(Me, mdl, action)
                    Me.AreaData.Content = TmpViolation
                End If
            End If

        End If

    End Sub
    Private Sub OnUnloaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub onRowEditEnd(sender As Object, e As DataGridRowEditEndingEventArgs)
        Console.WriteLine("onRowEditEnd")
    End Sub

    ''' <summary>
    ''' Shows a hand cursor while the pointer is over a button; Button_MouseLeave sets the arrow
    ''' back.
    ''' </summary>
    Sub Button_OnMouseEnter(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.Hand
    End Sub

    Sub Button_MouseLeave(ByVal sender As Object, ByVal e As EventArgs)
        Me.Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Toggles the refusal mark after mdl.updateDate("contract", "stop") succeeds. A missing
    ''' DateDelete is set to now on both the stored and the working contract, and an existing one is
    ''' cleared on both, so the two stay in step. viewExpanders then updates the refusal row and the
    ''' button caption.
    ''' </summary>
    Private Sub onStop(sender As Object, e As RoutedEventArgs)
        If mdl.updateDate("contract", "stop") Then
            If IsNothing(mdl.TmpContract.DateDelete) Then
                mdl.TmpOwner.SelectedContract.DateDelete = DateTime.Now
                mdl.TmpContract.DateDelete = DateTime.Now
            Else
                mdl.TmpOwner.SelectedContract.DateDelete = Nothing
                mdl.TmpContract.DateDelete = Nothing
            End If
            viewExpanders()
        End If

    End Sub

    ''' <summary>
    ''' The type "аренда" sets the АРЕНДОДАТЕЛЬ caption and keeps the uses picker available. Any
    ''' other type sets the ПРОДАВЕЦ caption, leaves only the use with Code "01" selected, writes
    ''' that use's name to txtUsed, and closes and hides the uses picker.
    ''' </summary>
    Private Sub onTypeUsedChange(sender As Object, e As SelectionChangedEventArgs)
        If Not IsNothing(mdl.TmpContract.TypeUsed) Then
            If mdl.TmpContract.TypeUsed.NameType = "аренда" Then
                txtCaptionArend.Text = "АРЕНДОДАТЕЛЬ"
                butAddUsed.Visibility = Visibility.Visible
            Else
                txtCaptionArend.Text = "ПРОДАВЕЦ"
                listboxUsed.SelectedIndex = 0
                For Each it In listboxUsed.Items
                    ' Each list item is cast to ModeUsed, so an item of another type would throw
                    ' here.
                    Dim md As ModeUsed = it
                    md.IsSelected = (md.Code = "01")
                    If md.Code = "01" Then
                        txtUsed.Text = md.Name
                    End If
                Next

                RowWithUsed.Height = New GridLength(0)
                butAddUsed.Visibility = Visibility.Collapsed
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies to txtNumberContract only. A leading "0" is refused, and so is any character other
    ''' than a letter, a digit, "/", "-" or ".". For example, "12/А-3" can be typed while "#" is
    ''' dropped.
    ''' </summary>
    Private Sub onPreviewText(sender As Object, e As TextCompositionEventArgs)
        Try
            Dim p As TextBox = CType(sender, TextBox)
            If sender.Name.ToString = "txtNumberContract" Then
                If p.Text.Length = 0 And e.Text = "0" Then
                    e.Handled = True
                End If
                If Char.IsLetterOrDigit(e.Text) Or {"/", "-", "."}.Contains(e.Text) Then
                Else
                    e.Handled = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try

    End Sub

    ''' <summary>
    ''' Marks the key handled once the trimmed text is longer than 250 characters. With 250 trimmed
    ''' characters a key still passes; with 251 it is handled.
    ''' </summary>
    Private Sub OnKeyDownText(sender As Object, e As KeyEventArgs) 'лимит ввода текста
        Try
            Dim len% = 250

            Dim p As TextBox = CType(sender, TextBox)
            If Trim(p.Text).Count > len Then
                e.Handled = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")

        End Try
    End Sub

    ''' <summary>
    ''' The button name, without "but" and lower-cased, picks the section, so a name such as
    ''' "butCourt" becomes "court".
    ''' </summary>
    Private Sub onShowCourtOrViolation(sender As Object, e As RoutedEventArgs)
        ShowOrHidden(sender.Name.ToString.Replace("but", "").ToLower)
    End Sub
    ''' <summary>
    ''' Each call toggles one row. Height 0 opens it as Auto with an up arrow; any other height
    ''' closes it with a down arrow. "court" also shows or hides txtTerminations together with its
    ''' row, and any value other than court or violation toggles the documents row.
    ''' </summary>
    Private Sub ShowOrHidden(Optional param As String = "court")
        If param = "court" Then
            If rowCourtArea.Height.Value = 0 Then
                ImgCourt.Source = New BitmapImage(New Uri("/img/arrow-top.png", UriKind.Relative))
                rowCourtArea.Height = New GridLength(100, GridUnitType.Auto)
                txtTerminations.Visibility = Visibility.Visible
            Else
                rowCourtArea.Height = New GridLength(0)
                txtTerminations.Visibility = Visibility.Hidden
                ImgCourt.Source = New BitmapImage(New Uri("/img/arrow-bottom.png", UriKind.Relative))
            End If
        ElseIf param = "violation" Then
            If rowGridCourts.Height.Value = 0 Then
                ImgViolation.Source = New BitmapImage(New Uri("/img/arrow-top.png", UriKind.Relative))
                rowGridCourts.Height = New GridLength(100, GridUnitType.Auto)
            Else
                rowGridCourts.Height = New GridLength(0)
                ImgViolation.Source = New BitmapImage(New Uri("/img/arrow-bottom.png", UriKind.Relative))
            End If
        Else
            If rowGridDocuments.Height.Value = 0 Then
                ImgDocument.Source = New BitmapImage(New Uri("/img/arrow-top.png", UriKind.Relative))
                rowGridDocuments.Height = New GridLength(100, GridUnitType.Auto)
            Else
                rowGridDocuments.Height = New GridLength(0)
                ImgDocument.Source = New BitmapImage(New Uri("/img/arrow-bottom.png", UriKind.Relative))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Acts only when the typed text matched no item. The text is cut to 250 characters. A name
    ''' missing from the АрендаторыВбд table is added with mdl.UpdateTenants, and the first tenant
    ''' with that name is selected through a new Tenant built from it. Empty text selects Tenant(0,
    ''' "").
    ''' </summary>
    Private Sub onLostFocusArendar(sender As Object, e As RoutedEventArgs)
        Dim cm As ComboBox = CType(sender, ComboBox)

        If IsNothing(cm.SelectedItem) Then
            Dim textTenant = cm.Text
            If Not IsNothing(cm.Text) AndAlso cm.Text <> "" Then
                textTenant = Mid(textTenant, 1, 250)
                cm.Text = textTenant

                Dim exist As Boolean = (From row In ds.Tables("АрендаторыВбд").AsEnumerable()
                                        Where row.Field(Of String)("Название") = textTenant
                                        Select 1).ToList.Count > 0
                If textTenant <> "" Then
                    If Not exist Then
                        mdl.UpdateTenants(textTenant)
                        Dim result = (From tn In mdl.Tenants
                                         Where tn.Name = textTenant
                                         Select tn).ToList

                        If result.Count > 0 Then
                            cmbArendator.SelectedItem = New Tenant(result.Item(0))
                        End If


                    End If
                End If

            Else
                cmbArendator.SelectedItem = New Tenant(0, "")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Cleans a typed branch name before it is kept. The regex removes everything except Latin and
    ''' Cyrillic letters (ё/Ё included), digits, hyphen and space. The name then starts at its first
    ''' letter and is cut to 250 characters, e.g. " 12-Северный!" becomes "Северный". If no letter
    ''' is left the box is cleared.
    ''' </summary>
    Private Sub onLostFocusBranch(sender As Object, e As RoutedEventArgs)
        Dim cm As ComboBox = CType(sender, ComboBox)

        If IsNothing(cm.SelectedItem) Then
            Dim textBranch = cm.Text
            If Not IsNothing(cm.Text) Then
                If cm.Text <> "" Then
                    Dim reg As Regex = New Regex("[^a-zA-Zа-яА-ЯёЁ0-9- ]")
                    textBranch = reg.Replace(textBranch, "") 'удаление недопустимых символов

                    ' indBegin stays 0 when no letter is found, so the letter test below at that
                    ' index decides whether anything usable is left.
                    Dim indBegin% = 0
                    For i As Integer = 0 To Len(textBranch) - 1 'поиск первого вкл. буквы
                        If Char.IsLetter(textBranch.Chars(i)) Then
                            indBegin = i

                            Exit For
                        End If

                    Next


                    If textBranch.Length > 0 AndAlso Char.IsLetter(textBranch.Chars(indBegin)) Then
                        textBranch = Mid(textBranch.Substring(indBegin), 1, 250) 'начало со слова
                        cm.Text = textBranch


                        Dim exist As Boolean = (From row In mdl.Branches
                                                Where row.Name = textBranch
                                                Select 1).ToList.Count > 0
                        ' A name not yet listed becomes a Branch and is set at once as the
                        ' contract's CurrentBranch; a name already listed changes nothing here.
                        If textBranch <> "" Then
                            If Not exist Then
                                Dim br As Branch = New Branch(textBranch, "")
                                mdl.Branches.Add(br)
                                mdl.TmpContract.CurrentBranch = br

                            End If
                        End If

                    Else
                        cm.Text = ""
                    End If

                End If
            Else
            End If

        End If
    End Sub


    ''' <summary>
    ''' Ticking the branch box gives the contract an empty Branch placeholder when none is set.
    ''' </summary>
    Private Sub onCheckedBranch(sender As Object, e As RoutedEventArgs)
        If IsNothing(mdl.TmpContract.CurrentBranch) Then
            mdl.TmpContract.CurrentBranch = New Branch("", "")
        End If
    End Sub
    ''' <summary>
    ''' Unticking cbxViolated clears both the violation text and DateViolation; unticking cbxBranch
    ''' removes the branch.
    ''' </summary>
    Private Sub onUnchecked(sender As Object, e As RoutedEventArgs)
        If sender.Name = "cbxViolated" Then
            txtDViol.Text = ""
            mdl.TmpContract.DateViolation = Nothing
        ElseIf sender.Name = "cbxBranch" Then
            mdl.TmpContract.CurrentBranch = Nothing
        Else

        End If
    End Sub

    Private Sub onCheckedViol(sender As Object, e As RoutedEventArgs)

        If IsNothing(mdl.TmpContract.DateViolation) Then
            If sender.Name = "cbxViolated" Then
                txtDViol.Text = ""
                mdl.TmpContract.DateViolation = DateTime.Now
                mdl.TmpContract.DateViolation = Nothing
            ElseIf sender.Name = "cbxBranch" Then
                mdl.TmpContract.CurrentBranch = Nothing
            Else
            End If
        End If

    End Sub
    ''' <summary>
    ''' Attaches one PDF. A contract holds at most 5 files, no two with the same file name, and each
    ''' must be at most 10485760 bytes (10 × 1024 × 1024). The new document joins the list before
    ''' mdl.updateDate runs and is removed again if that call fails.
    ''' </summary>
    Private Sub onAddDocument(sender As Object, e As RoutedEventArgs)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            If IsNothing(mdl.TmpContract.Documents) Then
                mdl.TmpContract.Documents = New ObservableCollection(Of DocumentPDF)
            End If
            If mdl.TmpContract.Documents.Count < 5 Then

                Dim openFiles As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
                openFiles.AutoUpgradeEnabled = False

                openFiles.Filter = "Pdf files (*.pdf)|*.pdf"
                openFiles.Multiselect = False
                openFiles.DereferenceLinks = False

                openFiles.RestoreDirectory = True

                openFiles.InitialDirectory = appPath
                Dim open As System.Windows.Forms.DialogResult = openFiles.ShowDialog()
                ' A cancelled dialog leaves FileName empty, and the next test stops there.
                If open <> System.Windows.Forms.DialogResult.None Then

                    If openFiles.FileName <> "" Then

                        Dim str As String
                        Mouse.OverrideCursor = Cursors.Wait
                        str = Path.GetFileName(openFiles.FileName)
                        If mdl.TmpContract.Documents.Count > 0 Then
                            If (From doc In mdl.TmpContract.Documents
                                 Where doc.Name = str
                                Select (1)).Count > 0 Then
                                MsgBox("К данному договору уже прикреплен файл с таким же названием!", vbInformation, "Файл не прикреплен")
                                Exit Sub

                            End If
                        End If
                        Dim info As New FileInfo(openFiles.FileName)

                        If info.Length > 10485760 Then
                            MsgBox("Размер прикрепленного файла должен быть меньше 10 МБ!", vbInformation, "Нельзя добавить файл")
                            Exit Sub
                        End If
                        Mouse.OverrideCursor = Cursors.Wait

                        ' The whole file is read into memory; the size limit keeps the CInt
                        ' conversion of the length in range.
                        Dim reader As BinaryReader = New BinaryReader(System.IO.File.OpenRead(openFiles.FileName))
                        Dim b As Byte() = reader.ReadBytes(CInt(info.Length))
                        reader.Close()
                        Dim newDoc As DocumentPDF
                        newDoc = New DocumentPDF(str, DateTime.Now, b)


                        mdl.TmpContract.Documents.Add(newDoc)

                        Me.dtGridDocuments.SelectedItem = New DocumentPDF(newDoc)
                        Me.dtGridDocuments.ScrollIntoView(newDoc)
                        mdl.TmpContract.SelectedDocument.MakeEqual(newDoc)

                        If mdl.updateDate("document", "new") Then
                            Me.viewExpanders

                            MsgBox("Файл прикреплен", vbInformation, "Готово")
                        Else
                            mdl.TmpContract.Documents.Remove(newDoc)
                        End If

                    End If
                End If
            Else
                MsgBox("К одному договору можно прикрепить не более 5 файлов!", vbInformation, "Нельзя добавить файл")

            End If

            ' Afterwards each stored contract whose key matches the working one is given the
            ' working Documents collection itself, so both refer to the same attachments. This
            ' also runs when nothing was attached.
            For Each cont In mdl.TmpOwner.Contracts
                If cont.CheckEqual(mdl.TmpContract, "key") Then
                    cont.Documents = mdl.TmpContract.Documents 'обновляем коллекцию договоров
                End If

            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        Finally
            ' Resets the wait cursor that was set at several points, including on the early Exit
            ' Sub returns.
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

    ''' <summary>
    ''' The selected document leaves the list only after mdl.updateDate confirms. viewExpanders then
    ''' refreshes the count in the documents header.
    ''' </summary>
    Private Sub onDeleteDoc(sender As Object, e As RoutedEventArgs)
        Try
            If Not IsNothing(mdl.TmpContract.SelectedDocument) Then
                If mdl.updateDate("document", "delete") Then
                    mdl.TmpContract.Documents.Remove(mdl.TmpContract.SelectedDocument)
                    mdl.TmpContract.SelectedDocument = Nothing
                    MsgBox("Файл удален", vbInformation, "Готово")
                End If

            End If
            viewExpanders()

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the selected document's bytes to pathСканы under its stored name. The folder is
    ''' created if missing, and FileMode.Create overwrites a file with the same name. Process.Start
    ''' then opens the file with the system's default handler.
    ''' </summary>
    Private Sub onDownLoadDoc(sender As Object, e As RoutedEventArgs)

        Try
            If Not IsNothing(mdl.TmpContract.SelectedDocument) Then

                If Not Directory.Exists(pathСканы) Then
                    Directory.CreateDirectory(pathСканы)
                End If
                Dim fName As String = pathСканы + "\" + mdl.TmpContract.SelectedDocument.Name
                Dim stream As FileStream = New FileStream(fName, FileMode.Create, FileAccess.Write, FileShare.None)
                stream.Write(mdl.TmpContract.SelectedDocument.DataFile, 0, mdl.TmpContract.SelectedDocument.DataFile.Length)
                stream.Close()
                Process.Start(fName)

            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try

    End Sub

    ''' <summary>
    ''' Backspace on an already empty date box clears the model date: the box named PART_TextBoxViol
    ''' clears DateViolation, and any other box clears DateOrder.
    ''' </summary>
    Private Sub OnKeyDatePicker(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        Try
            If e.Key = System.Windows.Input.Key.Back Then

                If sender.Text = "" Then
                    If sender.Name = "PART_TextBoxViol" Then
                        mdl.TmpContract.DateViolation = Nothing
                    Else
                        mdl.TmpContract.DateOrder = Nothing

                    End If
                End If
            Else

            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Ошибка")
        End Try
    End Sub
    ''' <summary>
    ''' Date boxes, whose names contain PART_TextBox, accept only digits, "." and "/". Boxes whose
    ''' names contain "Name" must start with a letter and refuse a "," or "-" typed right after the
    ''' same character, so after "ab-" another "-" is dropped.
    ''' </summary>
    Private Sub OnKeyDateTextInput(ByVal sender As Object, ByVal e As System.Windows.Input.TextCompositionEventArgs)
        Dim p As TextBox = CType(sender, TextBox)
        If sender.Name.ToString.Contains("PART_TextBox") Then
            Dim allown As String = "0123456789./"
            e.Handled = allown.IndexOf(e.Text) < 0

        ElseIf sender.Name.ToString.Contains("Name") Then
            If p.Text.Length = 0 And Not Char.IsLetter(e.Text) Then
                e.Handled = True
            End If
            If p.Text.Length > 0 Then
                Dim strLast As String = p.Text.Last.ToString
                If (e.Text = "," Or e.Text = "-") And strLast = e.Text Then
                    e.Handled = True
                End If
            End If


        End If

    End Sub
    ''' <summary>
    ''' Drops one trailing "." when focus leaves, so "12.05." becomes "12.05"; "12.." keeps its
    ''' first dot.
    ''' </summary>
    Private Sub onLostFocusText(sender As Object, e As RoutedEventArgs)
        Dim p As TextBox = CType(sender, TextBox)

        If p.Text.Length > 0 AndAlso CStr(p.Text.Last) = "." Then
            p.Text = p.Text.Substring(0, p.Text.Length - 1)
        End If
    End Sub
End Class
