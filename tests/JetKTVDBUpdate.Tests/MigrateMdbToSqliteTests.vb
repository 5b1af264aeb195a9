''' <summary>
''' MigrateMdbToSqliteAsync 轉移歌庫的測試
''' </summary>
Public Class MigrateMdbToSqliteTests
    Inherits MigrationTestBase

    <Fact>
    Public Async Function CopiesSongLibraryIntoNewFolder() As Task
        ' The "new" subfolder does not exist yet, so the migration itself has to create the
        ' target's folder.
        Dim target As String = Path.Combine(TempDir, "new", "ktv.db")
        Dim percents As New List(Of Integer)
        ' The log callback is Nothing, so this also checks that a missing logger is accepted.
        Dim result As MigrationResult = Await MigrateMdbToSqliteAsync(Fixture("ktv.mdb"), target, Sub(percent, text) percents.Add(percent), Nothing)

        Assert.True(result.Success, result.Message)
        Assert.Equal({4, 4, 2500}, {result.TypeCount, result.SingerCount, result.SongCount})
        ' Progress is reported at exactly these eight points, in rising order and ending at 100.
        ' Adding or dropping a report step changes this list.
        Assert.Equal({5, 10, 15, 25, 56, 82, 95, 100}, percents.ToArray())

        ' Row rules: null text becomes "", null numbers take their fallbacks, dates keep one format.
        Assert.Equal(New Object() {4L, ""}, FirstRow(target, "SELECT Type_ID, Type_Title FROM Tbl_Type WHERE Type_ID = 4"))
        Assert.Equal(New Object() {"", 0L, 0L}, FirstRow(target, "SELECT Singer_Name, Singer_Sex, Singer_Stroke FROM Tbl_Singer WHERE Singer_ID = 4"))
        ' SELECT * compares all fifteen columns in table order, so reordering Tbl_Song's columns
        ' breaks this check. Dates arrive as "yyyy-MM-dd HH:mm:ss" text.
        Assert.Equal(New Object() {"A0001", 6L, "月亮代表我的心", 1L, 90L, 2L, 1L, "鄧麗君", "D:\KTV\國語", "A0001.mpg", 152L, "2019-03-08 20:15:30", "2024-12-31 23:05:00", 4L, "ㄩㄝˋ"},
                     FirstRow(target, "SELECT * FROM Tbl_Song WHERE Song_ID = 'A0001'"))
        ' C0001 shows the empty-value rules: missing text columns hold "" and missing numbers hold
        ' 0. The dates keep the same text format.
        Assert.Equal(New Object() {"C0001", 0L, "Yesterday", 1L, 100L, 1L, 0L, "", "", "", 0L, "2018-07-01 00:00:00", "2023-05-06 07:08:09", 9L, ""},
                     FirstRow(target, "SELECT * FROM Tbl_Song WHERE Song_ID = 'C0001'"))
        ' Song_LastPlay stays NULL (DBNull) instead of becoming an empty string like the text
        ' columns.
        Assert.Equal(New Object() {100L, 1L, DBNull.Value}, FirstRow(target, "SELECT Song_Volume, Song_Channel, Song_LastPlay FROM Tbl_Song WHERE Song_ID = 'A0002'"))
        ' Only the shape is checked here: any date passes if it matches the 19-character pattern.
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d$", FirstRow(target, "SELECT Song_CreateDate FROM Tbl_Song WHERE Song_ID = 'B0001'")(0))

        ' The view joins singers, so C0001 with singer 0 drops out of it.
        Assert.Equal(New Object() {"周杰倫", 1L}, FirstRow(target, "SELECT Singer, Sex FROM qty_SongNew WHERE ID = 'A0002'"))
        ' 2500 songs minus C0001, whose singer 0 has no matching singer row, leaves 2499 rows in
        ' the view.
        Assert.Equal(2499L, FirstRow(target, "SELECT COUNT(*) FROM qty_SongNew")(0))
    End Function

    <Fact>
    Public Async Function SourceWithoutLastPlayColumnLeavesLastPlayNull() As Task
        Dim target As String = Path.Combine(TempDir, "ktv.db")
        Dim result As MigrationResult = Await MigrateMdbToSqliteAsync(Fixture("ktv_no_lastplay.mdb"), target, Nothing, Nothing)

        Assert.True(result.Success, result.Message)
        ' COUNT(Song_LastPlay) skips NULLs. The result 0 against 4 rows shows that every song
        ' lacks a last-play value when the source has no such column.
        Assert.Equal(New Object() {4L, 0L}, FirstRow(target, "SELECT COUNT(*), COUNT(Song_LastPlay) FROM Tbl_Song"))
    End Function

    <Fact>
    Public Async Function SourceOrTargetThatCannotBeOpenedFails() As Task
        Dim calls As Integer = 0
        ' Both callbacks bump calls. A missing source must fail before either one runs, which
        ' leaves calls at 0.
        Dim missing As MigrationResult = Await MigrateMdbToSqliteAsync(Path.Combine(TempDir, "none.mdb"), Path.Combine(TempDir, "a.db"), Sub(percent, text) calls += 1, Sub(line) calls += 1)
        Assert.False(missing.Success)
        Assert.StartsWith("找不到來源 Access 檔案：", missing.Message)
        Assert.Equal(0, calls)

        Directory.CreateDirectory(TempDir)
        Dim notAccess As String = Path.Combine(TempDir, "text.mdb")
        ' The file exists and ends in .mdb but cannot be opened as Access. That gives the
        ' connection error rather than the not-found one.
        File.WriteAllText(notAccess, "not an Access database")
        Dim result As MigrationResult = Await MigrateMdbToSqliteAsync(notAccess, Path.Combine(TempDir, "b.db"), Nothing, Nothing)
        Assert.False(result.Success)
        Assert.StartsWith("無法連線至 Access 資料庫：", result.Message)

        ' A target folder that cannot be created is reported, not thrown.
        Dim underFile As MigrationResult = Await MigrateMdbToSqliteAsync(Fixture("ktv.mdb"), Path.Combine(notAccess, "sub", "c.db"), Nothing, Nothing)
        Assert.False(underFile.Success)
        Assert.StartsWith("轉移過程發生錯誤：", underFile.Message)
    End Function

    <Fact>
    Public Async Function MissingSongColumnRollsBackEveryTable() As Task
        Dim target As String = Path.Combine(TempDir, "ktv.db")
        Dim result As MigrationResult = Await MigrateMdbToSqliteAsync(Fixture("ktv_broken.mdb"), target, Nothing, Nothing)

        Assert.False(result.Success)
        Assert.StartsWith("轉移過程發生錯誤：", result.Message)
        ' Counting succeeds, so the three tables exist. All of them are empty, so the type and
        ' singer rows were undone along with the failed songs.
        Assert.Equal(New Object() {0L, 0L, 0L}, FirstRow(target, "SELECT (SELECT COUNT(*) FROM Tbl_Type), (SELECT COUNT(*) FROM Tbl_Singer), (SELECT COUNT(*) FROM Tbl_Song)"))
    End Function

End Class
