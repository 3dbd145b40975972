Imports System.IO
Imports System.Text
Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' The names and date literals of the transport file, the import protocol and
''' the format of the Excel register.
''' </summary>
Public Class ExportImportTests

    ''' <summary>
    ''' Each test writes into its own random temporary folder, so files from earlier runs cannot
    ''' affect the result.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub GetValidFileName_DropsWhatAFileNameCannotHold()
        ' The "/" is removed and everything else, including dots, spaces and Cyrillic letters, is
        ' kept.
        Assert.Equal("BD_РЕЕСТР_v1.1_Алтайский край", GetValidFileName("BD_РЕЕСТР_v1.1_Алтай/ский край"))
    End Sub

    <Fact>
    Public Sub ConvertDate_AndConvertDateTime_WriteAccessLiteralsMonthFirst()
        Dim value As New Date(2024, 3, 5, 14, 7, 9)
        ' Month comes first and no part is zero-padded: 5 March 2024 14:07:09 becomes #3/5/2024
        ' 14:7:9#.
        Assert.Equal("#3/5/2024#", convertDate(value))
        Assert.Equal("#3/5/2024 14:7:9#", convertDateTime(value))
    End Sub

    <Fact>
    Public Sub WriterTXT_AppendsOrOverwrites_InCodePage1251()
        Dim file = Path.Combine(NewFolder(), "ПротоколЗагрузки.txt")
        ' With True each call appends its text followed by a line break; the comparison is done on
        ' bytes, so the encoding is checked as well as the text.
        WriterTXT(file, "ДАТА: 1", True)
        WriterTXT(file, "ФАЙЛ: 2", True)
        Dim cp1251 = Encoding.GetEncoding(1251)
        Assert.Equal(cp1251.GetBytes("ДАТА: 1" & Environment.NewLine & "ФАЙЛ: 2" & Environment.NewLine), IO.File.ReadAllBytes(file))

        ' With False the file is overwritten and holds only the new line.
        WriterTXT(file, "Успешно", False)
        Assert.Equal({"Успешно"}, IO.File.ReadAllLines(file, cp1251))
    End Sub

    <Fact>
    Public Sub L_РедактированиеФайла_FormatsTheTableFromItsHeaderRowOverItsColumns_NotTheTitle()
        Dim sheet As New SheetStandIn
        ' The expected range runs from row 7, column 1 to row 30, column 3, where row 30 is the
        ' last row of the used range; each given width is set, in order.
        L_РедактированиеФайла(sheet, 3, New List(Of Integer) From {4, 21, 10})
        Assert.Equal({4, 21, 10}, sheet.Widths)
        Assert.Equal({7, 1, 30, 3}, sheet.Formatted.Corners)
        Assert.True(sheet.Formatted.WrapText)
        Assert.Equal(1, sheet.Formatted.LineStyle)
    End Sub

End Class

''' <summary>
''' A stand-in for an Excel sheet whose used range is rows 1 to 30: it keeps the column widths it
''' is given and the range it hands out for formatting.
''' </summary>
Public Class SheetStandIn
    ''' <summary>
    ''' Records each ColumnWidth assignment in order.
    ''' </summary>
    Public ReadOnly Widths As New List(Of Integer)
    ''' <summary>
    ''' The used range starts at row 1 and has 30 rows.
    ''' </summary>
    Public ReadOnly UsedRange As New CellsStandIn With {.Row = 1, .Rows = Enumerable.Range(1, 30).ToList}
    Public Formatted As CellsStandIn

    ''' <summary>
    ''' Returning the sheet itself lets Columns(j).ColumnWidth = w land in Widths.
    ''' </summary>
    Public Function Columns(j As Integer) As SheetStandIn
        Return Me
    End Function

    Public WriteOnly Property ColumnWidth As Integer
        Set(value As Integer)
            Widths.Add(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the coordinates, so Range can record them as its corners.
    ''' </summary>
    Public Function Cells(row As Integer, column As Integer) As Integer()
        Return {row, column}
    End Function

    ''' <summary>
    ''' Joins the first and last corners into one array and keeps the range in Formatted, so the
    ''' test can read what was set on it.
    ''' </summary>
    Public Function Range(first As Integer(), last As Integer()) As CellsStandIn
        Formatted = New CellsStandIn With {.Corners = first.Concat(last).ToArray}
        Return Formatted
    End Function
End Class

Public Class CellsStandIn
    Public Property Row As Integer
    Public Property Rows As List(Of Integer)
    Public Property Corners As Integer()
    Public Property WrapText As Boolean
    Public Property VerticalAlignment As Integer
    Public Property LineStyle As Integer

    ''' <summary>
    ''' Borders is the range itself, so a LineStyle set on the borders can be read back from
    ''' Formatted.
    ''' </summary>
    Public ReadOnly Property Borders As CellsStandIn
        Get
            Return Me
        End Get
    End Property
End Class
