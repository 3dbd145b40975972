Imports System.IO
Imports System.Text
Imports Xunit
Imports _РеестрНедобросовестных

''' <summary>
''' Jobs 12 and 13: the names and date literals of the transport file, the import protocol, the
''' log and the temporary files.
''' </summary>
Public Class ExportImportTests

    Private Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub GetValidFileName_DropsWhatAFileNameCannotHold()
        Assert.Equal("BD_РЕЕСТР_v1.1_Алтайский край", GetValidFileName("BD_РЕЕСТР_v1.1_Алтай/ский край"))
    End Sub

    <Fact>
    Public Sub ConvertDate_AndConvertDateTime_WriteAccessLiteralsMonthFirst()
        Dim value As New Date(2024, 3, 5, 14, 7, 9)
        Assert.Equal("#3/5/2024#", convertDate(value))
        Assert.Equal("#3/5/2024 14:7:9#", convertDateTime(value))
    End Sub

    <Fact>
    Public Sub WriterTXT_AppendsOrOverwrites_InCodePage1251()
        Dim file = Path.Combine(NewFolder(), "ПротоколЗагрузки.txt")
        WriterTXT(file, "ДАТА: 1", True)
        WriterTXT(file, "ФАЙЛ: 2", True)
        Dim cp1251 = Encoding.GetEncoding(1251)
        Assert.Equal(cp1251.GetBytes("ДАТА: 1" & Environment.NewLine & "ФАЙЛ: 2" & Environment.NewLine), IO.File.ReadAllBytes(file))

        WriterTXT(file, "Успешно", False)
        Assert.Equal({"Успешно"}, IO.File.ReadAllLines(file, cp1251))
    End Sub

    <Fact>
    Public Sub SaveDebugInfo_AppendsItsLine_AndCopiesTheLogToBakAtMSize()
        Dim folder = NewFolder()
        _РеестрНедобросовестных.My.MySettings.Default.LogPath = folder
        Dim log = Path.Combine(folder, NameLOG)
        SaveDebugInfo("первая запись")
        Assert.EndsWith(" : первая запись", IO.File.ReadAllLines(log).Single)
        Assert.False(IO.File.Exists(log & ".bak"))

        IO.File.AppendAllText(log, New String("x"c, mSize * 1024))
        SaveDebugInfo("вторая запись")
        Assert.True(IO.File.Exists(log & ".bak"))
        Assert.EndsWith(" : вторая запись", IO.File.ReadAllLines(log).Last)
    End Sub

    <Fact>
    Public Sub KillAllTempFile_DeletesOnlyKdfFiles()
        Dim folder = NewFolder()
        For Each name In {"a.kdf", "b.txt", "c.kdf.txt"}
            IO.File.WriteAllText(Path.Combine(folder, name), "")
        Next
        KillAllTempFile(folder)
        Assert.Equal({"b.txt", "c.kdf.txt"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
    End Sub

End Class
