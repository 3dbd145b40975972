Imports System.Collections.ObjectModel
Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' The INN check, the uniqueness of an owner's INN and the contract count.
''' </summary>
Public Class OwnerTests

    ''' <summary>
    ''' Valid 10- and 12-digit INNs pass; changing the last digit, or giving 9 or 13 digits, fails.
    ''' </summary>
    <Theory>
    <InlineData("7707083893", True)>
    <InlineData("7707083894", False)>
    <InlineData("500100732259", True)>
    <InlineData("500100732250", False)>
    <InlineData("770708389", False)>
    <InlineData("7707083893000", False)>
    Public Sub CheckINN_TestsTheCheckDigitOfTenAndTwelveDigitINNs(inn As String, valid As Boolean)
        Assert.Equal(valid, CheckINN(inn))
    End Sub

    Private Shared Function ModelWith(ParamArray inns() As String) As AppViewModel
        ' Each owner is named after its INN, so only the INN tells owners apart.
        Return New AppViewModel With {.Owners = New ObservableCollection(Of Owner)(From inn In inns Select New Owner With {.INN = inn, .Name = "ООО " & inn})}
    End Function

    <Fact>
    Public Sub CheckUniqueness_NewOwner_IsADuplicateOnlyWhenItsINNIsTaken()
        Dim mdl = ModelWith("7707083893", "500100732259")
        ' A taken INN makes a new owner a duplicate even when its name differs.
        Assert.True(mdl.CheckUniqueness(New Owner With {.INN = "7707083893", .Name = "Другое имя"}, "new"))
        Assert.False(mdl.CheckUniqueness(New Owner With {.INN = "7736050003"}, "new"))
    End Sub

    <Fact>
    Public Sub CheckUniqueness_EditedOwner_KeepingItsINN_IsNoDuplicate_TakingAnother_Is()
        Dim mdl = ModelWith("7707083893", "500100732259")
        ' In edit mode the copy is compared with SelectedOwner: keeping its own INN is allowed,
        ' taking the second owner's INN is a duplicate, and an INN nobody holds is not.
        mdl.SelectedOwner = mdl.Owners(0)
        Dim edited As New Owner(mdl.SelectedOwner) With {.Name = "Новое имя"}
        Assert.False(mdl.CheckUniqueness(edited, "edit"))
        edited.INN = "500100732259"
        Assert.True(mdl.CheckUniqueness(edited, "edit"))
        edited.INN = "7736050003"
        Assert.False(mdl.CheckUniqueness(edited, "edit"))
    End Sub

    <Fact>
    Public Sub UpdateCountDogs_CountsTheContractsOfTheOwnersLeft()
        Dim mdl = ModelWith("7707083893", "500100732259", "7736050003")
        mdl.Owners(0).Contracts.Add(New Contract With {.Grade = "Д"})
        mdl.Owners(0).Contracts.Add(New Contract With {.Grade = "Т"})
        mdl.Owners(1).Contracts.Add(New Contract With {.Grade = "Д"})
        ' An owner whose Contracts is Nothing adds nothing and raises no error; tenders are
        ' counted too, giving 2 + 1 = 3.
        mdl.Owners(2).Contracts = Nothing
        mdl.UpdateCountDogs()
        Assert.Equal(3, mdl.CounterContracts)

        ' After the first owner is removed, only its two rows drop out of the count, leaving 1.
        mdl.Owners.RemoveAt(0)
        mdl.UpdateCountDogs()
        Assert.Equal(1, mdl.CounterContracts)
    End Sub

End Class
