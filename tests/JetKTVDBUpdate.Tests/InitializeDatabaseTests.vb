''' <summary>
''' InitializeDatabase 建立資料表、視圖與索引的測試
''' </summary>
Public Class InitializeDatabaseTests

    ''' <summary>
    ''' Lists every schema object as "type:name" and skips SQLite's internal sqlite_ entries, so the
    ''' assertions can compare against a fixed list.
    ''' </summary>
    Private Shared Function SchemaNames(conn As SqliteConnection) As List(Of String)
        Dim names As New List(Of String)
        Using cmd As SqliteCommand = conn.CreateCommand()
            ' ORDER BY 1 sorts on the joined string, so indexes come first, then tables, then the
            ' view ("index" < "table" < "view").
            cmd.CommandText = "SELECT type || ':' || name FROM sqlite_master WHERE name NOT LIKE 'sqlite_%' ORDER BY 1"
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    names.Add(reader.GetString(0))
                End While
            End Using
        End Using
        Return names
    End Function

    <Fact>
    Public Sub CreatesTablesViewAndIndexesOnOpenConnection()
        Using conn As New SqliteConnection("Data Source=:memory:")
            conn.Open()
            InitializeDatabase(conn)

            ' Expects exactly four indexes, three tables and one view. Any extra, missing or
            ' renamed object fails the comparison.
            Assert.Equal({"index:idx_singer_sex_stroke", "index:idx_song_singer", "index:idx_song_type", "index:idx_song_word",
                          "table:Tbl_Singer", "table:Tbl_Song", "table:Tbl_Type", "view:qty_SongNew"}, SchemaNames(conn))
        End Using
    End Sub

    <Fact>
    Public Sub ClosedOrMissingConnectionCreatesNothing()
        ' Neither Nothing nor an unopened connection may throw. The connection is opened only
        ' afterwards, to confirm that nothing was created.
        InitializeDatabase(Nothing)
        Using conn As New SqliteConnection("Data Source=:memory:")
            InitializeDatabase(conn)
            conn.Open()
            Assert.Empty(SchemaNames(conn))
        End Using
    End Sub

End Class
