' Shows the owners registry in a grid bound to a shared AppViewModel, and handles editing,
' deleting, INN search and export to a file. Edit, add and delete hand control to the parent
' WindowMain through changeViewApp, and all three are refused while the model's IsExport flag is
' set. viewPanelImport switches between the normal layout and export mode. Entering export mode
' sets the combo box, whose SelectionChanged handler ticks the contracts' isIntoFile flags.
' onCreateFile gathers the ticked contracts, builds SQL filter text for СоздатьПересФайл, stamps
' the exported records with one timestamp and returns to the normal layout.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input




Public Class cnt1Reestr
    ''' <summary>
    ''' Stores the window and model for the handlers and binds the model as DataContext. mdl is
    ''' still Nothing while InitializeComponent runs, which onChangeExport guards against. A failure
    ''' is shown in a message box, and the control is left partly set up.
    ''' </summary>
    Public Sub New(ByRef mainWin As WindowMain, ByRef _mdl As AppViewModel)
        Try
            Mouse.OverrideCursor = Cursors.Wait
            InitializeComponent()
            parentMe = mainWin
            mdl = _mdl
            DataContext = _mdl
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        Finally
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

    Public mdl As AppViewModel
    Public parentMe As WindowMain

    Private Sub OwnerDoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
        Try
            If mdl.IsExport = True Then
                MsgBox("Вы находитесь в режиме подготовки к экспорту данных, редактирование, ввод новых и удаление запрещены", MsgBoxStyle.Information, "Нет")
                Exit Sub
            End If
            ' Exit Sub inside Try still runs Finally, so this wait cursor is reset even when no
            ' row is selected.
            Mouse.OverrideCursor = Cursors.Wait
            Dim i As Integer = dtGridMain.SelectedIndex
            If i = -1 Then Exit Sub
            parentMe.changeViewApp("owner", "edit")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub


    Private Sub onDelete(sender As Object, e As RoutedEventArgs)
        Try
            If mdl.IsExport = True Then
                MsgBox("Вы находитесь в режиме подготовки к экспорту данных, редактирование, ввод новых и удаление запрещены", MsgBoxStyle.Information, "Нет")
                Exit Sub
            End If
            Dim MessRes As MessageBoxResult = MessageBox.Show("Удалить этого лесопользователя?", "Удаление", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If MessRes <> MessageBoxResult.Yes Then Exit Sub
            ' The confirmation comes before this check, so with no owner selected the user is
            ' asked and then nothing happens.
            If IsNothing(mdl.SelectedOwner) Then Exit Sub
            ' updateDate runs while SelectedOwner still refers to the owner being removed. The
            ' selection is cleared only after Remove, and UpdateCountDogs runs last, after the
            ' collection has shrunk.
            mdl.updateDate("owner", "delete")
            mdl.Owners.Remove(mdl.SelectedOwner)
            mdl.SelectedOwner = Nothing
            mdl.UpdateCountDogs()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try
    End Sub


    Private Sub onAddOwner(sender As Object, e As RoutedEventArgs)
        Try
            If mdl.IsExport = True Then
                MsgBox("Вы находитесь в режиме подготовки к экспорту данных, редактирование, ввод новых и удаление запрещены", MsgBoxStyle.Information, "Нет")
                Exit Sub
            End If
            Mouse.OverrideCursor = Cursors.Wait
            ' Clearing the selection before switching means SelectedOwner no longer holds the
            ' previous owner when the "new" view opens.
            mdl.SelectedOwner = Nothing
            parentMe.changeViewApp("owner", "new")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error")
        Finally
            Mouse.OverrideCursor = Cursors.Arrow
        End Try
    End Sub

    Private Sub onSearchINN(sender As Object, e As RoutedEventArgs)
        ' Same effect as pressing Enter in the INN box.
        mdl.FilterString = txtSearchINN.Text
    End Sub
    Private Sub OnKeyDown_INN(sender As Object, e As Input.KeyEventArgs)
        Try
            ' Enter and Escape are handled before the length check, so they still work at any
            ' length. Enter is marked handled, so it only searches and does not press the default
            ' button (add an owner).
            If e.Key = Key.Enter Then
                mdl.FilterString = txtSearchINN.Text
                e.Handled = True
                Exit Sub
            End If
            If e.Key = Key.Escape Then
                txtSearchINN.Text = ""
                mdl.FilterString = txtSearchINN.Text
                Exit Sub
            End If
            ' Once the trimmed text is longer than 11 characters, any other key reaching this
            ' handler is marked handled. For example, at 12 characters a further key is swallowed,
            ' while at 11 it still passes.
            Dim maxLength As Integer = 11
            Dim t As TextBox = CType(sender, TextBox)
            If Trim(t.Text).Count > maxLength Then
                e.Handled = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub
    Private Sub onPreviewTextInput_INN(sender As Object, e As Input.TextCompositionEventArgs)
        Try
            Dim t As TextBox = CType(sender, TextBox)
            ' Only text found in the digit string passes. A letter or a comma gives IndexOf -1 and
            ' is blocked.
            e.Handled = "0123456789".IndexOf(e.Text) < 0
            If t.Text.Length > 0 AndAlso ((e.Text = "," Or e.Text = "-") And t.Text.Last.ToString = e.Text) Then
                e.Handled = True
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

    ''' <summary>
    ''' The control starts in the normal layout, with IsExport False and no export option selected.
    ''' </summary>
    Private Sub onLoadedWindow(sender As Object, e As RoutedEventArgs)
        Me.viewPanelImport(True)
    End Sub

    Private Sub onCancelFile(sender As Object, e As RoutedEventArgs)
        Me.viewPanelImport(True)
        ' Also switches the parent's toggle buttons back to the registry view.
        parentMe.butReestr.IsChecked = True
        parentMe.butExport.IsChecked = False
    End Sub

    ''' <summary>
    ''' mode False enters export mode and mode True leaves it. Column 1 of the header grid gets all
    ''' the width in export mode and none otherwise, while columns 0, 2 and 3 do the reverse, with
    ''' column 0 fixed at 40.
    ''' </summary>
    Public Sub viewPanelImport(mode As Boolean)
        If mode = False Then
            HeaderDataTable.ColumnDefinitions(0).Width = New GridLength(0)
            HeaderDataTable.ColumnDefinitions(3).Width = New GridLength(0)
            HeaderDataTable.ColumnDefinitions(2).Width = New GridLength(0)
            HeaderDataTable.ColumnDefinitions(1).Width = New GridLength(100, GridUnitType.Star)
            ' Setting index 0 raises onChangeExport, which marks every contract and overwrites any
            ' manual ticks.
            cmbExport.SelectedIndex = 0
            mdl.IsExport = True
        Else
            HeaderDataTable.ColumnDefinitions(0).Width = New GridLength(40)
            HeaderDataTable.ColumnDefinitions(2).Width = New GridLength(100, GridUnitType.Star)
            HeaderDataTable.ColumnDefinitions(3).Width = New GridLength(100, GridUnitType.Star)
            HeaderDataTable.ColumnDefinitions(1).Width = New GridLength(0)
            mdl.IsExport = False
            ' Setting -1 raises onChangeExport with no matching case, so the isIntoFile ticks stay
            ' as they were.
            cmbExport.SelectedIndex = -1
        End If
    End Sub

    Public Sub onVisibilityColumn(mode As Boolean)
        ' The grid's first column must be a template column, or this cast fails.
        Dim col As DataGridTemplateColumn = dtGridMain.Columns(0)
        If mode = False Then
            col.Visibility = Visibility.Hidden
        Else
            col.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub onCreateFile(sender As Object, e As RoutedEventArgs)
        ' One timestamp serves the whole export: it goes to СоздатьПересФайл, to the DateToFile of
        ' every exported owner and contract, and to the report.
        Dim dtStart As DateTime = DateTime.Now

        If IsNothing(mdl.Owners) Then
            MsgBox("В базе нет данных!", MsgBoxStyle.Information, "")
            Exit Sub
        End If

        If mdl.Owners.Count = 0 Then
            MsgBox("В базе нет данных!", MsgBoxStyle.Information, "")
            Exit Sub
        End If

        ' Contracts are collected across owners, skipping owners whose Contracts is Nothing. The
        ' export stops if there are none at all, before any ticks are looked at.
        Dim AllContracts As List(Of Contract) = (From own In mdl.Owners Where Not IsNothing(own.Contracts) From cnt In own.Contracts Select cnt).ToList
        If IsNothing(AllContracts) Then
            MsgBox("В базе нет договоров!", MsgBoxStyle.Information, "")
            Exit Sub
        End If
        If AllContracts.Count = 0 Then
            MsgBox("В базе нет договоров!", MsgBoxStyle.Information, "")
            Exit Sub
        End If
        'Only check Table
        Dim SelectedObjects As List(Of Object()) = (From own In mdl.Owners Where Not IsNothing(own.Contracts) From con In own.Contracts Where con.isIntoFile Select {con, own.INN}).ToList

        If SelectedObjects.Count = 0 Then MsgBox("Вы должны выбрать договоры", MsgBoxStyle.Information, "") : Exit Sub

        Dim sINN As String
        sINN = String.Empty
        Dim sContracts As List(Of String)


        ' Each distinct INN is escaped and quoted, e.g. INNs 123 and O'5 give '123', 'O''5'. The
        ' per-contract conditions built next read CurrentTenant, TypeUsed and DateContact.Value of
        ' every ticked contract without checks, and insert the tenant Id and CourtWas unquoted.
        sINN = "'" + String.Join("', '", (From t In SelectedObjects Select SqlText(t(1))).Distinct.ToList) + "'"

        'for contracts: one condition each, since Access refuses a WHERE of many of them
        sContracts = (From it In SelectedObjects
                                          Select String.Format("(ИНН='{0}' AND КодАрендодателя={1} AND КодСубъектаРФ='{2}' AND КодВидПраваПользования='{3}' AND ДатаДоговора={4} AND НомерДоговора='{5}' AND ДоговорИлиТорг='{6}' AND ТоргиСостоялись={7})",
                                      SqlText(it(1)), CType(it(0), Contract).CurrentTenant.Id, SqlText(CType(it(0), Contract).codeSubject), SqlText(CType(it(0), Contract).TypeUsed.CodeType), convertDate(CType(it(0), Contract).DateContact.Value), SqlText(CType(it(0), Contract).NumberContact), SqlText(CType(it(0), Contract).Grade), CType(it(0), Contract).CourtWas)).ToList
        ' sContracts has one entry per ticked contract, so it is not empty here. The test
        ' therefore skips the export when the only distinct INN is empty text, which yields ''.
        If sINN <> "''" Or sContracts.Count = 0 Then
            Dim curPath As String = ""
            ' curPath starts empty and is passed to both СоздатьПересФайл and L_Отчёт.
            If СоздатьПересФайл(sINN, sContracts, dtStart, curPath) Then
                For Each own In mdl.Owners
                    If IsNothing(own.Contracts) Then Continue For
                    For Each cnt In own.Contracts
                        ' Ticked contracts are stamped and their IsChanged cleared only after the
                        ' file succeeds, and their owner is stamped too. A later "new" selection
                        ' in onChangeExport then skips them until IsChanged is set again.
                        If cnt.isIntoFile Then own.DateToFile = dtStart : own.IsNewDirty = False : cnt.DateToFile = dtStart : cnt.IsChanged = False
                    Next
                Next
                L_Отчёт(parentMe, dtStart, curPath)
            Else
                MsgBox("Ошибка при создании транспортного файла", MsgBoxStyle.Information, "Ошибка")
            End If
            ' Runs after success and after failure, leaving export mode. The ticks stay set, since
            ' index -1 changes none of them.
            Me.viewPanelImport(True)
        End If
    End Sub

    Private Function SqlText(value As Object) As String
        ' Doubles single quotes for SQL literals, e.g. O'Neil becomes O''Neil. Nothing becomes
        ' empty text.
        Return Convert.ToString(value).Replace("'", "''")
    End Function


    Private Sub onChangeExport(sender As Object, e As SelectionChangedEventArgs)
        ' Needed because SelectionChanged can fire during InitializeComponent, before the
        ' constructor assigns mdl.
        If IsNothing(mdl) Then Exit Sub
        Dim c As ComboBox = CType(sender, ComboBox)
        ' Any other index, including -1 from viewPanelImport(True), leaves the flags untouched.
        Select Case c.SelectedIndex
            Case 0
                For Each own In mdl.Owners
                    If IsNothing(own.Contracts) Then Continue For
                    For Each cnt In own.Contracts
                        ' The "all" mode (index 0) marks every contract.
                        cnt.isIntoFile = True
                    Next
                Next
            Case 1
                For Each own In mdl.Owners
                    If IsNothing(own.Contracts) Then Continue For
                    For Each cnt In own.Contracts
                        ' The "new" mode (index 1) marks the contracts never exported (a DateToFile
                        ' of Nothing or 1/1/1940) and those exported earlier whose IsChanged flag is
                        ' still set.
                        If IsNothing(cnt.DateToFile) OrElse cnt.DateToFile = #1/1/1940# Then cnt.isIntoFile = True Else cnt.isIntoFile = cnt.IsChanged
                    Next
                Next
        End Select
    End Sub
End Class
