''' <summary>
''' The owner screen. It edits mdl.TmpOwner: an empty owner in "new" mode, a copy of SelectedOwner
''' in "edit" mode. Its two lists show the owner's contracts and tenders, and the one opened is
''' edited in AreaContract.
''' </summary>
Public Class cnt2Owner

    Public Property parentMe As WindowMain
    Public Property mdl As AppViewModel
    ''' <summary>
    ''' "new" until the owner is first stored, then "edit".
    ''' </summary>
    Public Property TypeWork As String

    Public Sub New(ByRef parent_ As WindowMain, ByRef _mdl As AppViewModel, ByVal typework_ As String)
        Try
            InitializeComponent()
            parentMe = parent_
            mdl = _mdl
            TypeWork = typework_
            mdl.TmpOwner = If(TypeWork = "new", New Owner(), New Owner(mdl.SelectedOwner))
            Me.DataContext = mdl
            ' Both lists show TmpOwner.Contracts: one the contracts, the other the tenders.
            dtGridContracts.ItemsSource = New ListCollectionView(mdl.TmpOwner.Contracts) With {.Filter = Function(cnt) CType(cnt, Contract).Grade = "Д"}
            dtGridBargains.ItemsSource = New ListCollectionView(mdl.TmpOwner.Contracts) With {.Filter = Function(cnt) CType(cnt, Contract).Grade = "Т"}
            ' The ticks of the transport file show only in export mode.
            colContractsIntoFile.Visibility = If(mdl.IsExport, Visibility.Visible, Visibility.Collapsed)
            colBargainsIntoFile.Visibility = colContractsIntoFile.Visibility
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

    Private Sub onPreviewTextINN(sender As Object, e As TextCompositionEventArgs)
        e.Handled = "0123456789".IndexOf(e.Text) < 0
    End Sub

    ''' <summary>
    ''' Checks the INN and its uniqueness, stores the owner and brings the register up to date. A
    ''' new owner joins the register and is edited further as a copy, which shares its contracts.
    ''' </summary>
    Private Sub onSave(sender As Object, e As RoutedEventArgs)
        Try
            If Not CheckINN(mdl.TmpOwner.INN) Then
                MsgBox("Неверный ИНН!", MsgBoxStyle.Information, "Невозможно сохранить")
                Exit Sub
            End If
            If mdl.CheckUniqueness(mdl.TmpOwner, TypeWork) Then
                MsgBox("Лесопользователь с таким ИНН уже есть в реестре!", MsgBoxStyle.Information, "Невозможно сохранить")
                Exit Sub
            End If
            If Not mdl.updateDate("owner", TypeWork) Then Exit Sub
            If TypeWork = "new" Then
                mdl.Owners.Add(mdl.TmpOwner)
                mdl.SelectedOwner = mdl.TmpOwner
                mdl.TmpOwner = New Owner(mdl.SelectedOwner)
            Else
                mdl.SelectedOwner.MakeEqual(mdl.TmpOwner)
            End If
            TypeWork = "edit"
            mdl.UpdateCountDogs()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Ошибка")
        End Try
    End Sub

    Private Sub onBack(sender As Object, e As RoutedEventArgs)
        parentMe.changeViewApp("reestr", "")
    End Sub

    ''' <summary>
    ''' butAddBargain adds a tender, butAddContract a contract: every kind of use and termination
    ''' reason unselected. The owner must be stored first, as its contracts are stored by its INN.
    ''' </summary>
    Private Sub onAddContract(sender As Object, e As RoutedEventArgs)
        If TypeWork = "new" Then
            MsgBox("Сначала сохраните лесопользователя!", MsgBoxStyle.Information, "Невозможно добавить")
            Exit Sub
        End If
        Dim grade As String = If(sender.Name = "butAddBargain", "Т", "Д")
        ' Nothing is selected until the new contract is stored and selected by its screen.
        mdl.TmpOwner.SelectedContract = Nothing
        mdl.TmpOwner.SelectedBargain = Nothing
        mdl.TmpContract = New Contract With {.Grade = grade, .codeSubject = __codeSubj__, .INN = mdl.TmpOwner.INN,
                                             .Uses = mdl.NewUses({}), .Terminations = mdl.NewTerminations({}), .IsDirty = False}
        ShowContract(grade, "new")
    End Sub

    ''' <summary>
    ''' Opens a copy of the double-clicked contract or tender, which becomes the stored row the
    ''' screen edits (a click in the lists alone does not change it). Its lessor, kind of right and
    ''' branch are taken from the lists that the screen's boxes show, so that the boxes select them.
    ''' </summary>
    Private Sub onOpenContract(sender As Object, e As MouseButtonEventArgs)
        Dim selected As Contract = CType(sender, DataGrid).SelectedItem
        If IsNothing(selected) Then Exit Sub
        If selected.Grade = "Т" Then mdl.TmpOwner.SelectedBargain = selected Else mdl.TmpOwner.SelectedContract = selected
        mdl.TmpContract = New Contract(selected)
        With mdl.TmpContract
            .CurrentTenant = If(mdl.Tenants.FirstOrDefault(Function(tn) tn.Id = .CurrentTenant?.Id), .CurrentTenant)
            .TypeUsed = If(mdl.TypesUsed.FirstOrDefault(Function(tp) tp.CodeType = .TypeUsed?.CodeType), .TypeUsed)
            .CurrentBranch = If(mdl.Branches.FirstOrDefault(Function(br) br.Name = .CurrentBranch?.Name), .CurrentBranch)
            .IsDirty = False
        End With
        ShowContract(selected.Grade, "edit")
    End Sub

    Private Sub ShowContract(ByVal grade As String, ByVal mode As String)
        If grade = "Т" Then
            AreaContract.Content = New cnt3Bargain(Me, mdl, mode)
        Else
            AreaContract.Content = New cnt3Contract(Me, mdl, mode)
        End If
        parentMe.butContract.IsChecked = True
    End Sub

End Class
