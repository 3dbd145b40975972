Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' The comparisons of the small types that the jobs' rules use.
''' </summary>
Public Class SmallTypesTests

    <Fact>
    Public Sub TypeUse_CompareTo_OrdersByCodeThenByName()
        ' Sorting puts code "01" before "02" and, within the same code, "а" before "б".
        Dim types As New List(Of TypeUse) From {New TypeUse("02", "купля-продажа"), New TypeUse("01", "б"), New TypeUse("01", "а")}
        types.Sort()
        Assert.Equal({"01 а", "01 б", "02 купля-продажа"}, types.Select(Function(tp) tp.CodeType & " " & tp.NameType))
    End Sub

    <Fact>
    Public Sub EqualityOperators_CompareEveryValueField()
        Assert.True(New Tenant(1, "ООО Лес") = New Tenant(1, "ООО Лес"))
        Assert.True(New Tenant(1, "ООО Лес") <> New Tenant(2, "ООО Лес"))
        Assert.True(New TypeUse("01", "аренда") = New TypeUse("01", "аренда"))
        ' Names are compared with case: "аренда" and "Аренда" are not equal.
        Assert.True(New TypeUse("01", "аренда") <> New TypeUse("01", "Аренда"))
        ' Two reasons with the same code and name are equal even when IsSelected is set to False
        ' on one of them.
        Assert.True(New Termination("01", "Причина") = New Termination("01", "Причина") With {.IsSelected = False})
        Assert.True(New Termination("01", "Причина") <> New Termination("02", "Причина"))
        Assert.True(New Violation(New Date(2020, 1, 1), "1") = New Violation(New Date(2020, 1, 1), "1"))
        Assert.True(New Violation(New Date(2020, 1, 1), "1") <> New Violation(New Date(2020, 1, 2), "1"))
    End Sub

    <Fact>
    Public Sub Violation_Equality_WithoutDates_IsNeverEqual()
        ' Without dates two orders with the same number are never equal: = gives False and <>
        ' gives True.
        Assert.False(New Violation(Nothing, "1") = New Violation(Nothing, "1"))
        Assert.True(New Violation(Nothing, "1") <> New Violation(Nothing, "1"))
    End Sub

End Class
