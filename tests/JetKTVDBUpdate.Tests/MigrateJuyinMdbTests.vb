''' <summary>
''' MigrateJuyinMdbAsync 轉移注音筆劃庫的測試
''' </summary>
Public Class MigrateJuyinMdbTests
    Inherits MigrationTestBase

    <Fact>
    Public Async Function CopiesSpellAndStrokeTables() As Task
        Directory.CreateDirectory(TempDir)
        Dim target As String = Path.Combine(TempDir, "juyin.db")
        Dim logs As New List(Of String)

        ' Success shows both in the True result and in the last log line, which carries the two
        ' row counts.
        Assert.True(Await MigrateJuyinMdbAsync(Fixture("juyin.mdb"), target, Sub(line) logs.Add(line)))
        Assert.Equal("[注音完成] 成功轉移 4 筆拼音與 4 筆筆劃資料。", logs.Last())
        Assert.Equal(New Object() {4L, 4L}, FirstRow(target, "SELECT (SELECT COUNT(*) FROM Tbl_Spell), (SELECT COUNT(*) FROM Tbl_Stroke)"))
        Assert.Equal(New Object() {"月", "ㄩㄝˋ"}, FirstRow(target, "SELECT Spe_CWord, Spe_Juyin FROM Tbl_Spell WHERE Spe_CWord = '月'"))
        ' A character with no phonetic value is stored as an empty string, not NULL.
        Assert.Equal(New Object() {""}, FirstRow(target, "SELECT Spe_Juyin FROM Tbl_Spell WHERE Spe_CWord = '家'"))
        Assert.Equal(12L, FirstRow(target, "SELECT Str_Stroke FROM Tbl_Stroke WHERE Str_CWord = '晴'")(0))
        ' The row whose character comes through as an empty string has a stroke count of 0 in the
        ' target.
        Assert.Equal(0L, FirstRow(target, "SELECT Str_Stroke FROM Tbl_Stroke WHERE Str_CWord = ''")(0))
    End Function

    <Fact>
    Public Async Function MissingSourceOrTargetFolderReturnsFalse() As Task
        Dim logs As New List(Of String)

        ' A missing source fails before any log line is written, so logs stays empty.
        Assert.False(Await MigrateJuyinMdbAsync(Path.Combine(TempDir, "none.mdb"), Path.Combine(TempDir, "juyin.db"), Sub(line) logs.Add(line)))
        Assert.Empty(logs)

        ' A target folder that does not exist is not created here, unlike in the song migration.
        ' The failure is logged with the [注音錯誤] prefix and False is returned.
        Assert.False(Await MigrateJuyinMdbAsync(Fixture("juyin.mdb"), Path.Combine(TempDir, "missing", "juyin.db"), Sub(line) logs.Add(line)))
        Assert.StartsWith("[注音錯誤]", logs.Last())
    End Function

End Class
