Imports System.Collections.ObjectModel
Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' Court decisions and termination orders of a contract.
''' </summary>
Public Class CourtAndViolationTests

    ''' <summary>
    ''' One shared date, so courts and orders on the same day differ only by their number.
    ''' </summary>
    Private Shared ReadOnly Day1 As New Date(2021, 6, 1)

    ''' <summary>
    ''' Courts and orders are checked against TmpContract's collections, so the helper fills those.
    ''' </summary>
    Private Shared Function ModelWith(courts As Court(), violations As Violation()) As AppViewModel
        Return New AppViewModel With {.TmpContract = New Contract With {
            .Courts = New ObservableCollection(Of Court)(courts), .Violations = New ObservableCollection(Of Violation)(violations)}}
    End Function

    <Fact>
    Public Sub CheckUniqueness_Court_IsADuplicateWhenDateAndNumberAreTaken()
        ' Only the date and number count: another name and note on "А01-1/2021" still make a
        ' duplicate, while a new number or the next day does not.
        Dim mdl = ModelWith({New Court(Day1, "А01-1/2021", "Арбитражный суд", ""), New Court(Day1, "А01-5/2021", "Арбитражный суд", "")}, {})
        Assert.True(mdl.CheckUniqueness(New Court(Day1, "А01-1/2021", "Другой суд", "другое"), "new"))
        Assert.False(mdl.CheckUniqueness(New Court(Day1, "А01-2/2021", "Арбитражный суд", ""), "new"))
        Assert.False(mdl.CheckUniqueness(New Court(Day1.AddDays(1), "А01-1/2021", "Арбитражный суд", ""), "new"))

        ' The panel edits a copy of the selected court: keeping its own date and number is no
        ' duplicate, taking another court's is.
        mdl.TmpContract.SelectedCourt = mdl.TmpContract.Courts(0)
        ' The edited copy is compared with SelectedCourt, so a change of name alone is not a
        ' duplicate, but the number of the second court on the same date is.
        Dim edited As New Court(mdl.TmpContract.SelectedCourt) With {.NameC = "Другой суд"}
        Assert.False(mdl.CheckUniqueness(edited, "edit"))
        edited.NumberC = "А01-5/2021"
        Assert.True(mdl.CheckUniqueness(edited, "edit"))
    End Sub

    <Fact>
    Public Sub WereChanges_IsTrueOnlyWhenNothingOfTheCourtChanged()
        ' WereChanges returns True for an unchanged copy and False as soon as NoteC or NameC
        ' differs.
        Dim stored As New Court(Day1, "1", "Суд", "примечание")
        Assert.True(WereChanges(New Court(stored), stored))
        Assert.False(WereChanges(New Court(stored) With {.NoteC = "другое"}, stored))
        Assert.False(WereChanges(New Court(stored) With {.NameC = "Другой суд"}, stored))
    End Sub

    <Fact>
    Public Sub CheckUniqueness_Violation_IsADuplicateWhenDateAndNumberAreTaken()
        ' The single stored order is "15-р" on Day1; in both "new" and "edit" mode a free number
        ' is not a duplicate.
        Dim mdl = ModelWith({}, {New Violation(Day1, "15-р")})
        Assert.True(mdl.CheckUniqueness(New Violation(Day1, "15-р"), "new"))
        Assert.False(mdl.CheckUniqueness(New Violation(Day1, "16-р"), "new"))
        Assert.False(mdl.CheckUniqueness(New Violation(Day1, "16-р"), "edit"))
    End Sub

    <Fact>
    Public Sub IsDirty_IsSetByAnEdit_AndClearedWhenTheSaveSetsItFalse()
        ' Setting a property marks the object dirty, and only an explicit False clears it.
        Dim court As New Court(Day1, "1", "Суд", "")
        Dim order As New Violation(Day1, "15-р")
        court.NoteC = "примечание"
        order.NumberP = "16-р"
        Assert.True(court.IsDirty AndAlso order.IsDirty)
        court.IsDirty = False
        order.IsDirty = False
        Assert.False(court.IsDirty OrElse order.IsDirty)
    End Sub

    ''' <summary>
    ''' The indexer by field name returns that field's error text, or "" when the field is valid.
    ''' </summary>
    Private Shared Function ErrorOf(viol As Violation, field As String) As String
        Return viol(field)
    End Function

    <Fact>
    Public Sub Violation_Errors_LengthOfNumber_RangeOfDate_AndBothEmpty()
        ' Number limit: 150 characters pass and 151 fail.
        Assert.Equal("", ErrorOf(New Violation(Day1, New String("1"c, 150)), "NumberP"))
        Assert.NotEqual("", ErrorOf(New Violation(Day1, New String("1"c, 151)), "NumberP"))
        Assert.Equal("", ErrorOf(New Violation(Date.Today, "1"), "DateP"))
        ' The date range is inclusive at both ends, from 1 January 1947 to today: 31 December 1946
        ' and tomorrow fail.
        Assert.Equal("", ErrorOf(New Violation(New Date(1947, 1, 1), "1"), "DateP"))
        Assert.NotEqual("", ErrorOf(New Violation(New Date(1946, 12, 31), "1"), "DateP"))
        Assert.NotEqual("", ErrorOf(New Violation(Date.Today.AddDays(1), "1"), "DateP"))
        ' An unset date (Nothing) produces no error, so the range check applies only to a given
        ' date.
        Assert.False(New Violation(Nothing, "1").HasError())

        Dim empty As New Violation()
        Assert.Equal("Все поля не могут быть пустыми!", empty("NumberP"))
        ' A violation with every field empty reports the both-empty message and holds two entries
        ' in Errors.
        Assert.Equal(2, empty.Errors.Count)
    End Sub

End Class
