''' <summary>
''' 範例：將 Access 歌庫（與注音筆劃庫）轉移至 SQLite
''' </summary>
Module Program

    ''' <summary>
    ''' 用法：Migrate 歌庫.mdb 歌庫.db [注音.mdb 注音.db]
    ''' </summary>
    Sub Main(args As String())
        ' With fewer than two arguments the program only prints usage. The two juyin paths are an
        ' optional second pair.
        If args.Length < 2 Then
            Console.WriteLine("用法：Migrate <song.mdb> <song.db> [<juyin.mdb> <juyin.db>]")
            Return
        End If

        ' Sub Main is synchronous, so it blocks on the async migration with
        ' GetAwaiter().GetResult(). The {percent,3} format pads the number to three characters, so
        ' "  5%" and "100%" line up. The second callback echoes each log line as it is.
        Dim result As MigrationResult = MigrateMdbToSqliteAsync(args(0), args(1),
                                                                Sub(percent, text) Console.WriteLine($"{percent,3}% {text}"),
                                                                Sub(line) Console.WriteLine(line)).GetAwaiter().GetResult()
        Console.WriteLine(result.Message)
        Console.WriteLine($"分類 {result.TypeCount} 筆、歌手 {result.SingerCount} 位、歌曲 {result.SongCount} 首")

        ' The juyin migration runs only when both its source and target are given. A lone third
        ' argument is ignored.
        If args.Length >= 4 Then
            Dim juyinOk As Boolean = MigrateJuyinMdbAsync(args(2), args(3), Sub(line) Console.WriteLine(line)).GetAwaiter().GetResult()
            Console.WriteLine(If(juyinOk, "注音筆劃庫轉移成功。", "注音筆劃庫轉移失敗。"))
        End If
    End Sub

End Module
