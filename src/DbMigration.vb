' Converts an Access song library and a separate Access phonetic and stroke lookup database into
' SQLite files. InitializeDatabase builds the target schema: three tables, a join view and four
' indexes. MigrateMdbToSqliteAsync calls it right after opening the SQLite file and before copying
' any rows. MigrateMdbToSqliteAsync then copies Tbl_Type, Tbl_Singer and Tbl_Song in that order
' inside one SQLite transaction, and reports through optional progress and log callbacks and a
' MigrationResult. MigrateJuyinMdbAsync handles the lookup database on its own, creating its two
' tables itself and returning only a success flag. Both migrations run on a thread-pool task, so
' their callbacks fire away from the caller's thread.
Imports System.IO
Imports System.Data.OleDb
Imports Microsoft.Data.Sqlite

''' <summary>
''' The module holds no state between calls. Each method opens, uses and closes its own connections,
''' so the three members can be called independently.
''' </summary>
Public Module DbMigration

    ''' <summary>
    ''' 初始化 SQLite 資料庫，建立與 Access 相同結構的資料表、視圖與索引
    ''' </summary>
    Public Sub InitializeDatabase(conn As SqliteConnection)
        ' Does nothing, and raises no error, when conn is Nothing or not open, so the caller must
        ' open the connection first; MigrateMdbToSqliteAsync does so before calling. Every
        ' statement uses IF NOT EXISTS, so running it again on an existing file is harmless, but
        ' an existing table with a different column set is left as it is.
        If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
            ' One command object is reused by swapping CommandText before each ExecuteNonQuery. No
            ' transaction is used here, so if a later statement throws, the objects created before
            ' it stay in the file.
            Using cmd As SqliteCommand = conn.CreateCommand()
                ' 建立 Tbl_Type 資料表
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS Tbl_Type (Type_ID INTEGER PRIMARY KEY, Type_Title TEXT NOT NULL);"
                cmd.ExecuteNonQuery()

                ' 建立 Tbl_Singer 資料表
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS Tbl_Singer (Singer_ID INTEGER PRIMARY KEY, Singer_Name TEXT NOT NULL, Singer_Sex INTEGER DEFAULT 0, Singer_Stroke INTEGER DEFAULT 0);"
                cmd.ExecuteNonQuery()

                ' 建立 Tbl_Song 資料表
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS Tbl_Song (Song_ID TEXT PRIMARY KEY, Song_Word INTEGER, Song_Title TEXT NOT NULL, Song_Type INTEGER, Song_Volume INTEGER DEFAULT 100, Song_Channel INTEGER DEFAULT 0, Song_Singer INTEGER, Song_SingerList TEXT, Song_Path TEXT, Song_FileName TEXT, Song_Count INTEGER DEFAULT 0, Song_CreateDate TEXT, Song_LastPlay TEXT, Song_Stroke INTEGER DEFAULT 0, Song_Juyin TEXT);"
                cmd.ExecuteNonQuery()

                ' 建立便捷查詢視圖 qty_SongNew
                cmd.CommandText = "CREATE VIEW IF NOT EXISTS qty_SongNew AS SELECT Tbl_Song.Song_ID AS ID, Tbl_Song.Song_Word AS Word, Tbl_Song.Song_Title AS Title, Tbl_Song.Song_Type AS TypeID, Tbl_Song.Song_Volume AS Volume, Tbl_Song.Song_Channel AS Channel, Tbl_Singer.Singer_ID AS SingerID, Tbl_Singer.Singer_Name AS Singer, Tbl_Song.Song_SingerList AS SingerList, Tbl_Song.Song_Path AS Path, Tbl_Song.Song_FileName AS FileName, Tbl_Singer.Singer_Sex AS Sex, Tbl_Song.Song_Count AS [Count], Tbl_Song.Song_CreateDate AS CreateDate, Tbl_Song.Song_LastPlay AS LastPlay, Tbl_Song.Song_Stroke AS Stroke, Tbl_Song.Song_Juyin AS Juyin FROM (Tbl_Singer INNER JOIN Tbl_Song ON Tbl_Singer.Singer_ID = Tbl_Song.Song_Singer);"
                cmd.ExecuteNonQuery()

                ' 建立索引以優化大規模歌庫搜尋與排序速度
                cmd.CommandText = "CREATE INDEX IF NOT EXISTS idx_song_type ON Tbl_Song(Song_Type);"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE INDEX IF NOT EXISTS idx_song_singer ON Tbl_Song(Song_Singer);"
                cmd.ExecuteNonQuery()

                cmd.CommandText = "CREATE INDEX IF NOT EXISTS idx_song_word ON Tbl_Song(Song_Word);"
                cmd.ExecuteNonQuery()

                ' The composite index is keyed first on Singer_Sex and then on Singer_Stroke. It
                ' can serve lookups that filter on sex alone or on sex plus stroke, but not
                ' lookups on stroke alone.
                cmd.CommandText = "CREATE INDEX IF NOT EXISTS idx_singer_sex_stroke ON Tbl_Singer(Singer_Sex, Singer_Stroke);"
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' 從 Access 歌庫轉移至 SQLite
    ''' </summary>
    Public Async Function MigrateMdbToSqliteAsync(mdbPath As String, sqlitePath As String, progressCallback As Action(Of Integer, String), logCallback As Action(Of String)) As Task(Of MigrationResult)
        ' The whole body runs inside Task.Run, so the Access and SQLite work stays off the calling
        ' thread and both callbacks are invoked from a pool thread; a UI caller has to marshal
        ' them back itself. Every path ends in Return result, so the task never yields Nothing.
        Return Await Task.Run(Function()
                                  Dim result As New MigrationResult()
                                  ' The timer starts before the file check, but only the success
                                  ' path writes ElapsedSeconds. On any failure it keeps its
                                  ' default value.
                                  Dim timer As Stopwatch = Stopwatch.StartNew()

                                  ' A missing source returns at once with Success False. No
                                  ' callback fires and no SQLite file or directory is created.
                                  If Not File.Exists(mdbPath) Then
                                      result.Success = False
                                      result.Message = "找不到來源 Access 檔案：" & mdbPath
                                      Return result
                                  End If

                                  logCallback?.Invoke($"[開始連線] 來源資料庫：{mdbPath}")
                                  progressCallback?.Invoke(5, "正在開啟 Access 資料庫...")

                                  ' 連接 Access 資料庫，先嘗試帶密碼連線
                                  Dim accessConnStr As String = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={mdbPath};Jet OLEDB:Database Password=YOUR_DB_PASSWORD;"
                                  Dim accessConn As New OleDbConnection(accessConnStr)

                                  Try
                                      accessConn.Open()
                                  Catch ex As Exception
                                      ' 若帶密碼失敗，退回無密碼連線嘗試
                                      Try
                                          ' ConnectionString can be replaced here because the
                                          ' failed Open left the connection closed.
                                          accessConn.ConnectionString = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={mdbPath};"
                                          accessConn.Open()
                                      Catch ex2 As Exception
                                          ' Only the second exception's message reaches the
                                          ' result; the first attempt's exception is discarded.
                                          result.Success = False
                                          result.Message = "無法連線至 Access 資料庫：" & ex2.Message
                                          Return result
                                      End Try
                                  End Try

                                  logCallback?.Invoke("[連線成功] 成功連接至 Access 歌庫。")
                                  progressCallback?.Invoke(10, "正在初始化 SQLite 目標檔案...")

                                  ' From here on, a single Catch turns any exception into Success
                                  ' False with a message and a log line. Finally closes the Access
                                  ' connection on both outcomes.
                                  Try
                                      ' 確保目標目錄存在
                                      Dim sqliteDir As String = Path.GetDirectoryName(sqlitePath)
                                      ' GetDirectoryName returns an empty string for a bare file
                                      ' name, which means the current directory, so no directory
                                      ' is created in that case.
                                      If Not String.IsNullOrEmpty(sqliteDir) AndAlso Not Directory.Exists(sqliteDir) Then
                                          Directory.CreateDirectory(sqliteDir)
                                      End If

                                      ' Opening a SqliteConnection with a plain Data Source
                                      ' creates the file if it does not exist, so the target needs
                                      ' no preparation beyond its directory.
                                      Using sqliteConn As New SqliteConnection($"Data Source={sqlitePath};")
                                          sqliteConn.Open()

                                          ' 初始化表單結構
                                          InitializeDatabase(sqliteConn)
                                          logCallback?.Invoke($"[結構建立] 已成功於 {sqlitePath} 建立資料表、View 與索引。")

                                          ' 開啟交易加速寫入
                                          Using tx As SqliteTransaction = sqliteConn.BeginTransaction()
                                              ' 1. 轉移語系分類 Tbl_Type
                                              progressCallback?.Invoke(15, "正在轉移語系分類 (Tbl_Type)...")
                                              ' One transaction wraps all three table copies. If
                                              ' any stage throws, leaving the Using block without
                                              ' Commit rolls back every copied row. The schema
                                              ' from InitializeDatabase was created outside the
                                              ' transaction and stays. TypeCount and SingerCount,
                                              ' already stored in result, also keep their values
                                              ' even though those rows were rolled back.
                                              logCallback?.Invoke("[轉移分類] 讀取 Tbl_Type...")
                                              Dim typeCount As Integer = 0
                                              ' Each Access row is read and written immediately,
                                              ' with the reader and the insert on different
                                              ' connections. Memory use therefore does not grow
                                              ' with table size.
                                              Using cmd As New OleDbCommand("SELECT Type_ID, Type_Title FROM Tbl_Type", accessConn)
                                                  Using reader As OleDbDataReader = cmd.ExecuteReader()
                                                      ' With INSERT OR REPLACE, a row whose Type_ID
                                                      ' already exists overwrites the stored one.
                                                      ' Migrating into the same file twice updates rows
                                                      ' instead of failing on the key, and typeCount
                                                      ' counts rows read, not distinct keys.
                                                      Using insertCmd As New SqliteCommand("INSERT OR REPLACE INTO Tbl_Type (Type_ID, Type_Title) VALUES (@id, @title)", sqliteConn, tx)
                                                          ' Parameters are declared once with their types and
                                                          ' only their Value changes per row, so one command
                                                          ' serves every insert in the loop.
                                                          insertCmd.Parameters.Add("@id", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@title", SqliteType.Text)
                                                          While reader.Read()
                                                              insertCmd.Parameters("@id").Value = reader("Type_ID")
                                                              ' A NULL title becomes an empty string so the NOT
                                                              ' NULL constraint on Type_Title holds.
                                                              insertCmd.Parameters("@title").Value = If(IsDBNull(reader("Type_Title")), "", reader("Type_Title").ToString())
                                                              insertCmd.ExecuteNonQuery()
                                                              typeCount += 1
                                                          End While
                                                      End Using
                                                  End Using
                                              End Using
                                              result.TypeCount = typeCount
                                              logCallback?.Invoke($"[完成分類] 成功匯入 {typeCount} 筆語系分類。")

                                              ' 2. 轉移歌手資料 Tbl_Singer
                                              progressCallback?.Invoke(25, "正在轉移歌手資料 (Tbl_Singer)...")
                                              logCallback?.Invoke("[轉移歌手] 讀取 Tbl_Singer...")
                                              Dim singerCount As Integer = 0
                                              ' Columns are looked up by name from SELECT *. If
                                              ' any of the four named columns is missing, the
                                              ' reader indexer throws and the outer Catch aborts
                                              ' the whole migration.
                                              Using cmd As New OleDbCommand("SELECT * FROM Tbl_Singer", accessConn)
                                                  Using reader As OleDbDataReader = cmd.ExecuteReader()
                                                      Using insertCmd As New SqliteCommand("INSERT OR REPLACE INTO Tbl_Singer (Singer_ID, Singer_Name, Singer_Sex, Singer_Stroke) VALUES (@id, @name, @sex, @stroke)", sqliteConn, tx)
                                                          insertCmd.Parameters.Add("@id", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@name", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@sex", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@stroke", SqliteType.Integer)
                                                          While reader.Read()
                                                              insertCmd.Parameters("@id").Value = reader("Singer_ID")
                                                              insertCmd.Parameters("@name").Value = If(IsDBNull(reader("Singer_Name")), "", reader("Singer_Name").ToString())
                                                              ' Convert.ToInt32 rounds a fractional value to the
                                                              ' nearest even integer at halves, so 2.5 becomes 2
                                                              ' and 3.5 becomes 4. It throws on text that is not a
                                                              ' number, which fails the entire run.
                                                              insertCmd.Parameters("@sex").Value = If(IsDBNull(reader("Singer_Sex")), 0, Convert.ToInt32(reader("Singer_Sex")))
                                                              insertCmd.Parameters("@stroke").Value = If(IsDBNull(reader("Singer_Stroke")), 0, Convert.ToInt32(reader("Singer_Stroke")))
                                                              insertCmd.ExecuteNonQuery()
                                                              singerCount += 1
                                                          End While
                                                      End Using
                                                  End Using
                                              End Using
                                              result.SingerCount = singerCount
                                              logCallback?.Invoke($"[完成歌手] 成功匯入 {singerCount} 位歌手。")

                                              ' 3. 轉移歌曲資料 Tbl_Song
                                              ' 先獲取總數用於計算進度
                                              Dim totalSongs As Integer = 0
                                              ' The count is taken first so the song loop can
                                              ' compute percentages. Rows added to Access between
                                              ' this query and the data query would make songCount
                                              ' end above totalSongs.
                                              Using cmd As New OleDbCommand("SELECT COUNT(*) FROM Tbl_Song", accessConn)
                                                  totalSongs = Convert.ToInt32(cmd.ExecuteScalar())
                                              End Using
                                              logCallback?.Invoke($"[轉移歌曲] 準備轉移 {totalSongs} 首歌曲...")

                                              Dim songCount As Integer = 0
                                              Using cmd As New OleDbCommand("SELECT * FROM Tbl_Song", accessConn)
                                                  Using reader As OleDbDataReader = cmd.ExecuteReader()
                                                      ' 偵測 Access 中是否有 Song_LastPlay 欄位
                                                      Dim hasLastPlayCol As Boolean = False
                                                      ' The column check runs once, before the loop,
                                                      ' because indexing reader("Song_LastPlay") on a
                                                      ' source without that column would throw. Every
                                                      ' other Tbl_Song column is read unconditionally, so
                                                      ' a source missing any of them aborts.
                                                      For i As Integer = 0 To reader.FieldCount - 1
                                                          If reader.GetName(i).Equals("Song_LastPlay", StringComparison.OrdinalIgnoreCase) Then
                                                              hasLastPlayCol = True
                                                              Exit For
                                                          End If
                                                      Next

                                                      ' Fifteen named parameters match the fifteen columns
                                                      ' of Tbl_Song. Any column added to the schema also
                                                      ' needs a parameter declared here and a value bound
                                                      ' in the loop.
                                                      Using insertCmd As New SqliteCommand("INSERT OR REPLACE INTO Tbl_Song (Song_ID, Song_Word, Song_Title, Song_Type, Song_Volume, Song_Channel, Song_Singer, Song_SingerList, Song_Path, Song_FileName, Song_Count, Song_CreateDate, Song_LastPlay, Song_Stroke, Song_Juyin) VALUES (@id, @word, @title, @type, @volume, @channel, @singer, @singerList, @path, @filename, @count, @createDate, @lastPlay, @stroke, @juyin)", sqliteConn, tx)
                                                          insertCmd.Parameters.Add("@id", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@word", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@title", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@type", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@volume", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@channel", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@singer", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@singerList", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@path", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@filename", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@count", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@createDate", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@lastPlay", SqliteType.Text)
                                                          insertCmd.Parameters.Add("@stroke", SqliteType.Integer)
                                                          insertCmd.Parameters.Add("@juyin", SqliteType.Text)

                                                          While reader.Read()
                                                              ' A NULL Song_ID becomes an empty string. Under
                                                              ' INSERT OR REPLACE, each such row overwrites the
                                                              ' previous one, leaving at most one empty-key song,
                                                              ' while songCount still counts every row.
                                                              insertCmd.Parameters("@id").Value = If(IsDBNull(reader("Song_ID")), "", reader("Song_ID").ToString())
                                                              insertCmd.Parameters("@word").Value = If(IsDBNull(reader("Song_Word")), 0, Convert.ToInt32(reader("Song_Word")))
                                                              insertCmd.Parameters("@title").Value = If(IsDBNull(reader("Song_Title")), "", reader("Song_Title").ToString())
                                                              ' NULL substitutes are type 1, volume 100, channel 1
                                                              ' and singer 0. They are written explicitly, so the
                                                              ' schema DEFAULTs never decide these values.
                                                              insertCmd.Parameters("@type").Value = If(IsDBNull(reader("Song_Type")), 1, Convert.ToInt32(reader("Song_Type")))
                                                              insertCmd.Parameters("@volume").Value = If(IsDBNull(reader("Song_Volume")), 100, Convert.ToInt32(reader("Song_Volume")))
                                                              insertCmd.Parameters("@channel").Value = If(IsDBNull(reader("Song_Channel")), 1, Convert.ToInt32(reader("Song_Channel")))
                                                              ' Singer 0 links to a singer in qty_SongNew only if
                                                              ' Tbl_Singer contains a row with Singer_ID 0.
                                                              insertCmd.Parameters("@singer").Value = If(IsDBNull(reader("Song_Singer")), 0, Convert.ToInt32(reader("Song_Singer")))
                                                              insertCmd.Parameters("@singerList").Value = If(IsDBNull(reader("Song_SingerList")), "", reader("Song_SingerList").ToString())
                                                              insertCmd.Parameters("@path").Value = If(IsDBNull(reader("Song_Path")), "", reader("Song_Path").ToString())
                                                              insertCmd.Parameters("@filename").Value = If(IsDBNull(reader("Song_FileName")), "", reader("Song_FileName").ToString())
                                                              insertCmd.Parameters("@count").Value = If(IsDBNull(reader("Song_Count")), 0, Convert.ToInt32(reader("Song_Count")))

                                                              ' 處理日期轉換，它們會以字串形式儲存在 SQLite
                                                              If IsDBNull(reader("Song_CreateDate")) Then
                                                                  ' A missing creation date is replaced by the moment
                                                                  ' of migration, so all such songs share nearly the
                                                                  ' same date.
                                                                  insertCmd.Parameters("@createDate").Value = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                                                              Else
                                                                  ' The pattern is year-first, zero-padded and
                                                                  ' 24-hour, so comparing these strings as text orders
                                                                  ' them by time. Convert.ToDateTime throws on a value
                                                                  ' it cannot read as a date, which aborts the
                                                                  ' migration.
                                                                  insertCmd.Parameters("@createDate").Value = Convert.ToDateTime(reader("Song_CreateDate")).ToString("yyyy-MM-dd HH:mm:ss")
                                                              End If

                                                              ' Unlike the creation date, a missing or absent
                                                              ' last-play value stays NULL in SQLite rather than
                                                              ' being invented.
                                                              If hasLastPlayCol AndAlso Not IsDBNull(reader("Song_LastPlay")) Then
                                                                  insertCmd.Parameters("@lastPlay").Value = Convert.ToDateTime(reader("Song_LastPlay")).ToString("yyyy-MM-dd HH:mm:ss")
                                                              Else
                                                                  insertCmd.Parameters("@lastPlay").Value = DBNull.Value
                                                              End If

                                                              insertCmd.Parameters("@stroke").Value = If(IsDBNull(reader("Song_Stroke")), 0, Convert.ToInt32(reader("Song_Stroke")))
                                                              insertCmd.Parameters("@juyin").Value = If(IsDBNull(reader("Song_Juyin")), "", reader("Song_Juyin").ToString())

                                                              insertCmd.ExecuteNonQuery()
                                                              songCount += 1

                                                              ' 每 1,000 首傳送一次進度回報
                                                              If songCount Mod 1000 = 0 OrElse songCount = totalSongs Then
                                                                  Dim percent As Integer = 30 + CInt((songCount / Math.Max(1, totalSongs)) * 65)
                                                                  progressCallback?.Invoke(percent, $"已轉移 {songCount} / {totalSongs} 首歌曲...")
                                                              End If
                                                          End While
                                                      End Using
                                                  End Using
                                              End Using
                                              ' Commit runs only after all three stages finish.
                                              ' Until then, none of the copied rows are visible to
                                              ' other connections to the file.
                                              tx.Commit()
                                              result.SongCount = songCount
                                              logCallback?.Invoke($"[完成歌曲] 成功匯入 {songCount} 首歌曲！")
                                          End Using
                                      End Using

                                      ' The timer stops after the SQLite connection has been
                                      ' disposed, so the elapsed time includes closing the file.
                                      timer.Stop()
                                      result.ElapsedSeconds = timer.Elapsed.TotalSeconds
                                      result.Success = True
                                      ' The F2 format rounds to two decimals, so 12.3456 seconds
                                      ' is shown as 12.35.
                                      result.Message = $"歌庫轉移完成！耗時 {result.ElapsedSeconds:F2} 秒。"

                                      progressCallback?.Invoke(100, "轉移完成！")
                                      logCallback?.Invoke($"[全部完成] 耗時 {result.ElapsedSeconds:F2} 秒，共轉移 {result.SongCount} 首歌曲、{result.SingerCount} 位歌手、{result.TypeCount} 筆分類。")
                                  Catch ex As Exception
                                      result.Success = False
                                      result.Message = "轉移過程發生錯誤：" & ex.Message
                                      ' The same message goes to the result and to the log, so a
                                      ' caller that passes no logCallback still gets the reason
                                      ' through result.Message.
                                      logCallback?.Invoke($"[錯誤] {ex.Message}")
                                  Finally
                                      ' Closing here runs after both the success path and the
                                      ' Catch. The SQLite side has already been closed by its
                                      ' Using block.
                                      accessConn.Close()
                                  End Try

                                  Return result
                              End Function)
    End Function

    ''' <summary>
    ''' 轉移 Access 注音筆劃庫到 SQLite
    ''' </summary>
    Public Async Function MigrateJuyinMdbAsync(mdbPath As String, sqlitePath As String, logCallback As Action(Of String)) As Task(Of Boolean)
        ' Handles the lookup database separately and reports only True or False. A missing source
        ' returns False without logging anything, so the caller cannot tell it apart from a
        ' failure by the log alone.
        Return Await Task.Run(Function()
                                  Try
                                      If Not File.Exists(mdbPath) Then
                                          Return False
                                      End If
                                      logCallback?.Invoke($"[注音轉換] 正在轉移注音筆劃庫：{mdbPath} ➜ {sqlitePath}...")

                                      ' No password attempt is made here; the source opens
                                      ' directly. If opening fails, the exception goes to the
                                      ' Catch below, which logs it and returns False.
                                      Dim accessConnStr As String = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={mdbPath};"
                                      Using accessConn As New OleDbConnection(accessConnStr)
                                          accessConn.Open()

                                          Using sqliteConn As New SqliteConnection($"Data Source={sqlitePath};")
                                              sqliteConn.Open()

                                              ' 建立注音庫表單
                                              Using cmd = sqliteConn.CreateCommand()
                                                  ' Four statements share one CommandText, and
                                                  ' Microsoft.Data.Sqlite runs them in order within a
                                                  ' single ExecuteNonQuery. Neither table has a key,
                                                  ' so plain INSERT appends every source row as read,
                                                  ' and the indexes only speed up lookups by
                                                  ' character.
                                                  cmd.CommandText = "CREATE TABLE IF NOT EXISTS Tbl_Spell (Spe_CWord TEXT, Spe_Juyin TEXT); " &
                                                                    "CREATE TABLE IF NOT EXISTS Tbl_Stroke (Str_CWord TEXT, Str_Stroke INTEGER); " &
                                                                    "CREATE INDEX IF NOT EXISTS idx_spell_word ON Tbl_Spell(Spe_CWord); " &
                                                                    "CREATE INDEX IF NOT EXISTS idx_stroke_word ON Tbl_Stroke(Str_CWord);"
                                                  cmd.ExecuteNonQuery()
                                              End Using

                                              ' Both tables are copied in one transaction. An
                                              ' exception before Commit rolls back both, so a
                                              ' failed run adds no rows, though the empty tables
                                              ' and indexes remain.
                                              Using tx As SqliteTransaction = sqliteConn.BeginTransaction()
                                                  ' 1. 轉移 Tbl_Spell
                                                  Dim spellCount As Integer = 0
                                                  Using cmd As New OleDbCommand("SELECT Spe_CWord, Spe_Juyin FROM Tbl_Spell", accessConn)
                                                      Using reader As OleDbDataReader = cmd.ExecuteReader()
                                                          Using insertCmd As New Microsoft.Data.Sqlite.SqliteCommand("INSERT INTO Tbl_Spell (Spe_CWord, Spe_Juyin) VALUES (@w, @j)", sqliteConn, tx)
                                                              insertCmd.Parameters.Add("@w", Microsoft.Data.Sqlite.SqliteType.Text)
                                                              insertCmd.Parameters.Add("@j", Microsoft.Data.Sqlite.SqliteType.Text)
                                                              While reader.Read()
                                                                  ' NULL characters and readings become empty strings
                                                                  ' rather than SQL NULL, so the copied rows never
                                                                  ' hold NULL in either column.
                                                                  insertCmd.Parameters("@w").Value = If(IsDBNull(reader("Spe_CWord")), "", reader("Spe_CWord").ToString())
                                                                  insertCmd.Parameters("@j").Value = If(IsDBNull(reader("Spe_Juyin")), "", reader("Spe_Juyin").ToString())
                                                                  insertCmd.ExecuteNonQuery()
                                                                  spellCount += 1
                                                              End While
                                                          End Using
                                                      End Using
                                                  End Using

                                                  ' 2. 轉移 Tbl_Stroke
                                                  Dim strokeCount As Integer = 0
                                                  Using cmd As New OleDbCommand("SELECT Str_CWord, Str_Stroke FROM Tbl_Stroke", accessConn)
                                                      Using reader As OleDbDataReader = cmd.ExecuteReader()
                                                          Using insertCmd As New Microsoft.Data.Sqlite.SqliteCommand("INSERT INTO Tbl_Stroke (Str_CWord, Str_Stroke) VALUES (@w, @s)", sqliteConn, tx)
                                                              insertCmd.Parameters.Add("@w", Microsoft.Data.Sqlite.SqliteType.Text)
                                                              insertCmd.Parameters.Add("@s", Microsoft.Data.Sqlite.SqliteType.Integer)
                                                              While reader.Read()
                                                                  insertCmd.Parameters("@w").Value = If(IsDBNull(reader("Str_CWord")), "", reader("Str_CWord").ToString())
                                                                  ' A NULL stroke becomes 0. Convert.ToInt32 throws on
                                                                  ' a non-numeric value, which rolls back both tables
                                                                  ' and makes the method return False.
                                                                  insertCmd.Parameters("@s").Value = If(IsDBNull(reader("Str_Stroke")), 0, Convert.ToInt32(reader("Str_Stroke")))
                                                                  insertCmd.ExecuteNonQuery()
                                                                  strokeCount += 1
                                                              End While
                                                          End Using
                                                      End Using
                                                  End Using
                                                  tx.Commit()
                                                  ' The counts are rows read from Access. They are
                                                  ' logged only after Commit succeeds.
                                                  logCallback?.Invoke($"[注音完成] 成功轉移 {spellCount} 筆拼音與 {strokeCount} 筆筆劃資料。")
                                              End Using
                                          End Using
                                      End Using
                                      ' True is reached only when both tables were copied and
                                      ' committed.
                                      Return True
                                  Catch ex As Exception
                                      ' Any failure, including a connection or schema error, is
                                      ' reported only through the log message and the False
                                      ' result. Nothing is rethrown to the caller.
                                      logCallback?.Invoke($"[注音錯誤] 轉移注音庫失敗：{ex.Message}")
                                      Return False
                                  End Try
                              End Function)
    End Function

End Module
