' Edits one court entry of the current contract for a parent contract panel, working on the shared
' view model's TmpCourt through data binding. Save runs checkInfo, then mdl.updateDate("court",
' TypeWork). On success it either appends TmpCourt to TmpContract.Courts or copies it into
' SelectedCourt, and then hands control back to the parent. The date and text inputs are filtered
' as they are typed, and future court dates are cleared.
Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class cnt4Court

    Public Property parentMe As cnt3Contract
    Public Property mdl As AppViewModel
    ''' <summary>
    ''' Compared against "new" and "edit"; it selects the add or update path on save.
    ''' </summary>
    Public Property TypeWork As String

    ''' <summary>
    ''' Errors during setup are shown in a message box instead of propagating, so the panel is still
    ''' built, with any later fields left unset.
    ''' </summary>
    Public Sub New(ByRef parent_ As cnt3Contract, ByRef _mdl As AppViewModel, ByVal typework_ As String)
        Try
            ' This call is required by the designer.
            Me.InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.parentMe = parent_
            Me.mdl = _mdl
            TypeWork = typework_
            ' Bindings in the markup resolve against the shared view model, so edits land directly
            ' in mdl.TmpCourt.
            Me.DataContext = mdl
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error!")
        End Try
    End Sub

    ''' <summary>
    ''' Emptying the date box also clears SelectedDate, so checkInfo treats the date as missing.
    ''' </summary>
    Private Sub TextChangedDate(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = DirectCast(sender, TextBox)
        If txt.Text = "" Then
            txtDCourt.SelectedDate = Nothing
        End If
    End Sub

    Public Function checkInfo() As Boolean
        ' Or evaluates both sides; either a missing date or an empty number blocks the save.
        If IsNothing(txtDCourt.SelectedDate) Or String.IsNullOrEmpty(txtNCourt.Text) Then 'проверка на заполнение
            MsgBox("Не веденны данные обязательные для заполнения!", MsgBoxStyle.Information, "Невозможно сохранить")
            Return False
        ElseIf mdl.CheckUniqueness(mdl.TmpCourt, TypeWork) Then 'проверка на однакового суда
            MsgBox("Уже существует суд с такими же реквизитами!", MsgBoxStyle.Information, "Невозможно сохранить")
            Return False

        ElseIf TypeWork = "edit" Then 'проверка на изменения
            ' A True result here leads to the "no changes" refusal, so it signals that TmpCourt
            ' still matches the selected court.
            If WereChanges(mdl.TmpCourt, mdl.TmpContract.SelectedCourt) Then
                MsgBox("Не было никаких изменений!", MsgBoxStyle.Information, "Невозможно сохранить")
                Return False
            End If
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Both buttons share this handler and are told apart by Name.
    ''' </summary>
    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        ' «Назад» returns to the contract and stores nothing.
        If sender.Name = "butBack" Then parentMe.ViewPage("all", "back")
        If sender.Name = "butSave" Then
            If checkInfo() Then
                ' If the view model's update returns False, nothing is added and the panel stays
                ' open.
                If mdl.updateDate("court", TypeWork) Then
                    If TypeWork = "new" Then
                        ' The collection is created on first use, so the first court of a contract
                        ' can be added.
                        If IsNothing(mdl.TmpContract.Courts) Then mdl.TmpContract.Courts = New ObservableCollection(Of Court)
                        mdl.TmpContract.Courts.Add(mdl.TmpCourt)
                        ' Selects and scrolls to the new row, so the parent grid shows what was
                        ' just stored.
                        parentMe.dtGridCourts.SelectedItem = mdl.TmpCourt
                        parentMe.dtGridCourts.ScrollIntoView(mdl.TmpCourt)
                        TypeWork = "edit"
                    Else
                        ' Copies values into the existing selected object instead of replacing it,
                        ' so the references held by the contract stay valid.
                        mdl.TmpContract.SelectedCourt.MakeEqual(mdl.TmpCourt)
                    End If
                    mdl.TmpCourt.IsDirty = False
                    parentMe.ViewPage("all", "back")
                    ' Clearing the host's content removes this panel after the parent switches its
                    ' view.
                    Me.parentMe.AreaData.Content = Nothing
                End If
            End If
        End If
    End Sub

    Private Sub datepickDateContract_SelectedDateChanged(sender As Object, e As SelectionChangedEventArgs)
        If sender.Name.ToString = "txtDCourt" Then
            If Not txtDCourt.Text = "" Then
                ' A date later than now is rejected by emptying the text, for example tomorrow's
                ' date.
                If DateTime.Parse(txtDCourt.Text) > DateTime.Now Then
                    txtDCourt.Text = ""
                End If
            End If
        End If
    End Sub

    Private Sub onLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub OnKeyDatePicker(sender As Object, e As KeyEventArgs)
        Try
            If e.Key = Key.Back Then
                ' Backspace on an already empty picker also clears the stored DateC in the model.
                If sender.Text = "" Then
                    mdl.TmpCourt.DateC = Nothing
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Ошибка")
        End Try
    End Sub

    Private Sub OnKeyDateTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim txt = DirectCast(sender, TextBox)
        If sender.Name.ToString.Contains("PART_TextBox") Then
            ' Date text accepts only digits, '.' and '/'; typing "a" gives IndexOf -1, so the key
            ' is swallowed.
            e.Handled = ("0123456789./".IndexOf(e.Text) < 0)
        ElseIf sender.Name.ToString.Contains("Name") Then
            ' A name must start with a letter.
            If txt.Text.Length = 0 And Not Char.IsLetter(e.Text) Then
                e.Handled = True
            End If
            ' A comma or hyphen cannot be typed twice in a row; after "A-", another "-" is
            ' rejected.
            If txt.Text.Length > 0 AndAlso ((e.Text = "," Or e.Text = "-") And txt.Text.Last.ToString = e.Text) Then
                e.Handled = True
            End If
        End If
    End Sub

End Class
