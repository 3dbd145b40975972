' Edits one violation entry of the current contract for the parent contract panel, bound to the
' shared view model's TmpViolation. Save validates with checkInfo, then calls
' mdl.updateDate("violation", TypeWork). It then appends the entry to TmpContract.Violations when
' new, or copies it into SelectedViolation when editing. After that the panel returns to the
' parent view and clears the host area.
Imports System
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class cnt4Violation

    Public Property parentMe As cnt3Contract
    Public Property mdl As AppViewModel
    ''' <summary>
    ''' Holds "new" or "edit" and picks between adding and updating on save.
    ''' </summary>
    Public Property TypeWork As String

    Public Sub New(ByRef parent_ As cnt3Contract, ByRef _mdl As AppViewModel, ByVal typework_ As String)
        Try
            ' This call is required by the designer.
            Me.InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            Me.parentMe = parent_
            Me.mdl = _mdl
            TypeWork = typework_
            ' Binding to the view model lets the inputs write straight into mdl.TmpViolation.
            Me.DataContext = mdl
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Error!")
        End Try
    End Sub

#Region "Controls event"

    Private Sub onLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub onUnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub OnKeyDownTxt(sender As Object, e As KeyEventArgs)

    End Sub

    Public Function checkInfo() As Boolean
        ' With And, the save is blocked only when both the date and the number are empty; filling
        ' either one passes this check.
        If IsNothing(txtDCourt.SelectedDate) And txtNCourt.Text = "" Then 'проверка на заполнение
            MsgBox("Не веденны данные!", MsgBoxStyle.Information, "Невозможно сохранить")
            Return False
        ElseIf mdl.CheckUniqueness(mdl.TmpViolation, TypeWork) Then 'проверка на однакового суда
            MsgBox("Уже существует расторжение с такими же атрибутами!", MsgBoxStyle.Information, "Невозможно сохранить")
            Return False

        ElseIf TypeWork = "edit" Then 'проверка на изменения
            ' True leads to the "no changes" refusal, meaning TmpViolation equals the selected
            ' entry.
            If Uniqueness(mdl.TmpViolation, mdl.TmpContract.SelectedViolation) Then
                MsgBox("Не было никаких изменений!", MsgBoxStyle.Information, "Невозможно сохранить")
                Return False
            End If
            Return True
        Else
            Return True
        End If
    End Function

    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        ' Any other sender skips validation and falls through to closing the panel.
        If sender.Name = "butSave" Then
            If checkInfo() Then
                If mdl.updateDate("violation", TypeWork) Then
                    If TypeWork = "new" Then
                        ' The collection is created on first use so the first violation can be
                        ' added.
                        If IsNothing(mdl.TmpContract.Violations) Then mdl.TmpContract.Violations = New ObservableCollection(Of Violation)
                        mdl.TmpContract.Violations.Add(mdl.TmpViolation)
                    Else
                        ' Updates the selected object in place, so the contract keeps the same
                        ' instance.
                        mdl.TmpContract.SelectedViolation.MakeEqual(mdl.TmpViolation)
                    End If
                    ' Marks the stored entry as clean after a successful update.
                    mdl.TmpViolation.IsDirty = False
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        End If
        ' «Назад» and a stored save close this panel; a refused or failed save keeps its entries.
        parentMe.ViewPage("all", "back")
        Me.parentMe.AreaData.Content = Nothing
    End Sub

    Private Sub onDateChange(sender As Object, e As SelectionChangedEventArgs)

        If Not txtDCourt.Text = "" Then
            ' A date later than the current moment is dropped by clearing SelectedDate.
            If DateTime.Parse(txtDCourt.Text) > DateTime.Now Then
                txtDCourt.SelectedDate = Nothing
            End If
        End If
    End Sub

    Private Sub TextChangedDate(sender As Object, e As TextChangedEventArgs)
        Dim txt As TextBox = DirectCast(sender, TextBox)
        ' An emptied date box also clears SelectedDate, so the missing date is seen by checkInfo.
        If txt.Text = "" Then
            txtDCourt.SelectedDate = Nothing
        End If
    End Sub

#End Region


End Class
