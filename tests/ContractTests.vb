Imports System.Collections.ObjectModel
Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' What makes two contracts or tenders the same, and the uniqueness check run
''' before one is saved.
''' </summary>
Public Class ContractTests

    ''' <summary>
    ''' Every contract built here shares one INN, tenant, subject, kind of right and date, so two of
    ''' them differ only in the number and grade passed in; its two uses and single termination
    ''' start unticked, which lets a later tick show up as a difference.
    ''' </summary>
    Private Shared Function NewContract(number As String, Optional grade As String = "Д") As Contract
        Return New Contract With {
            .INN = "7707083893", .CurrentTenant = New Tenant(0, "Лесной орган"), .codeSubject = "22",
            .TypeUsed = New TypeUse("01", "аренда"), .DateContact = New Date(2020, 3, 5), .NumberContact = number, .Grade = grade,
            .Uses = New ObservableCollection(Of ModeUsed) From {New ModeUsed("01", "Заготовка древесины"), New ModeUsed("02", "Заготовка живицы")},
            .Terminations = New ObservableCollection(Of Termination) From {New Termination("01", "Невнесение арендной платы") With {.IsSelected = False}}}
    End Function

    <Fact>
    Public Sub CheckEqual_KeyComparesTheKeyOnly_AllAlsoTheEditedFieldsAndTicks()
        ' The "key" comparison ignores the edited Note, while "all" also covers Note and the
        ' ticks.
        Dim stored = NewContract("12/А-3")
        Dim edited As New Contract(stored) With {.Note = "примечание"}
        Assert.True(edited.CheckEqual(stored, "key"))
        Assert.False(edited.CheckEqual(stored, "all"))

        edited.Note = stored.Note
        Assert.True(edited.CheckEqual(stored, "all"))
        ' The copy must hold its own use objects: ticking one leaves the stored contract's tick
        ' unchanged, so "all" finds a difference.
        edited.Uses(1).IsSelected = True
        Assert.False(edited.CheckEqual(stored, "all"))

        ' The grade and the tenant both belong to the key; a tenant with the same name but Id 5
        ' instead of 0 makes a different contract.
        Dim tender As New Contract(stored) With {.Grade = "Т"}
        Assert.False(tender.CheckEqual(stored, "key"))
        Dim otherTenant As New Contract(stored) With {.CurrentTenant = New Tenant(5, "Лесной орган")}
        Assert.False(otherTenant.CheckEqual(stored, "key"))
    End Sub

    ''' <summary>
    ''' Uniqueness of contracts is checked against TmpOwner's Contracts, so the helper puts the
    ''' owner there rather than in Owners.
    ''' </summary>
    Private Shared Function ModelWithOwnerOf(ParamArray contracts() As Contract) As AppViewModel
        Dim own As New Owner With {.INN = "7707083893"}
        For Each cnt In contracts
            own.Contracts.Add(cnt)
        Next
        Return New AppViewModel With {.TmpOwner = own}
    End Function

    <Fact>
    Public Sub CheckUniqueness_NewContract_IsADuplicateWhenItsKeyIsTaken()
        Dim mdl = ModelWithOwnerOf(NewContract("1"), NewContract("2"))
        ' Number "2" is taken, so the new contract is a duplicate and "3" is not; a tender
        ' numbered "2" does not clash with contract "2" because the grade differs.
        Assert.True(mdl.CheckUniqueness(NewContract("2"), "new", "contract"))
        Assert.False(mdl.CheckUniqueness(NewContract("3"), "new", "contract"))
        Assert.False(mdl.CheckUniqueness(NewContract("2", "Т"), "new", "bargain"))
    End Sub

    <Fact>
    Public Sub CheckUniqueness_EditedContractOrTender_IsComparedWithTheOthersOnlyWhenItsKeyChanged()
        ' In edit mode the copy is compared with the selected row (SelectedContract, or
        ' SelectedBargain for a tender), so keeping its own key is allowed; taking the number of
        ' another row of the same grade ("2", or "8" for tenders) makes it a duplicate.
        Dim mdl = ModelWithOwnerOf(NewContract("1"), NewContract("2"), NewContract("7", "Т"), NewContract("8", "Т"))
        mdl.TmpOwner.SelectedContract = mdl.TmpOwner.Contracts(0)
        mdl.TmpOwner.SelectedBargain = mdl.TmpOwner.Contracts(2)

        Dim contract As New Contract(mdl.TmpOwner.SelectedContract) With {.Note = "изменено"}
        Assert.False(mdl.CheckUniqueness(contract, "edit", "contract"))
        contract.NumberContact = "2"
        Assert.True(mdl.CheckUniqueness(contract, "edit", "contract"))

        Dim tender As New Contract(mdl.TmpOwner.SelectedBargain)
        Assert.False(mdl.CheckUniqueness(tender, "edit", "bargain"))
        tender.NumberContact = "8"
        Assert.True(mdl.CheckUniqueness(tender, "edit", "bargain"))
    End Sub

    <Fact>
    Public Sub UsesAndTheirTicks_AnnounceTheirChangesUnderTheNamesTheScreensBind()
        ' The names announced must match the bound property names, and they arrive in the order
        ' the setters ran.
        Dim use As New ModeUsed("01", "Заготовка древесины")
        Dim announced As New List(Of String)
        AddHandler use.PropertyChanged, Sub(sender, e) announced.Add(e.PropertyName)
        use.Code = "02"
        use.Name = "Заготовка живицы"
        use.IsSelected = True
        Assert.Equal({"Code", "Name", "IsSelected"}, announced)
    End Sub

    ''' <summary>
    ''' After an abandoned edit, a fresh copy brings back the stored values: Note stays unset, and
    ''' NoteC is the "" passed to the court's constructor rather than "брошено".
    ''' </summary>
    <Fact>
    Public Sub Reopening_TakesAFreshCopy_NotTheAbandonedEditsOfTheSameContractOrCourt()
        Dim stored = NewContract("1")
        Dim court As New Court(New Date(2021, 6, 1), "1", "Суд", "")
        Dim mdl As New AppViewModel With {.TmpContract = New Contract(stored) With {.Note = "брошено"},
                                          .TmpCourt = New Court(court) With {.NoteC = "брошено"}}
        mdl.TmpContract = New Contract(stored)
        mdl.TmpCourt = New Court(court)
        Assert.Null(mdl.TmpContract.Note)
        Assert.Equal("", mdl.TmpCourt.NoteC)
    End Sub

End Class
