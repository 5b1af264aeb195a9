''' <summary>
''' 轉移測試共用的暫存資料夾、測試資料庫路徑與 SQLite 查詢
''' </summary>
Public MustInherit Class MigrationTestBase
    Implements IDisposable

    ''' <summary>
    ''' 每個測試自己的暫存資料夾，測試開始時尚未建立
    ''' </summary>
    Protected ReadOnly TempDir As String = Path.Combine(Path.GetTempPath(), "JetKTVDBUpdate.Tests", Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Data 資料夾中測試用 Access 檔案的完整路徑
    ''' </summary>
    Protected Shared Function Fixture(name As String) As String
        ' Fixtures are looked up in a Data folder beside the test assembly, so they must be copied
        ' to the build output.
        Return Path.Combine(AppContext.BaseDirectory, "Data", name)
    End Function

    ''' <summary>
    ''' 查詢 SQLite 檔案，傳回第一列的所有欄位值
    ''' </summary>
    Protected Shared Function FirstRow(sqlitePath As String, sql As String) As Object()
        Using conn As New SqliteConnection($"Data Source={sqlitePath};")
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = sql
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    ' Fails with the SQL text as the message when the query returns no rows, so
                    ' callers can index the result directly.
                    Assert.True(reader.Read(), sql)
                    ' VB array bounds give the upper index, so FieldCount - 1 yields exactly
                    ' FieldCount slots.
                    Dim values(reader.FieldCount - 1) As Object
                    ' Values keep their SQLite types: integers as Long, text as String and NULL as
                    ' DBNull. That is why the tests compare against 4L and DBNull.Value.
                    reader.GetValues(values)
                    Return values
                End Using
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled connections keep the database files open. Clearing the pools first lets
        ' Directory.Delete remove them.
        SqliteConnection.ClearAllPools()
        ' Some tests never create TempDir, so the existence check avoids a
        ' DirectoryNotFoundException.
        If Directory.Exists(TempDir) Then
            Directory.Delete(TempDir, True)
        End If
    End Sub

End Class
