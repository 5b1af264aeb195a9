' Stand-in for the Windows-only Access engine (Microsoft.ACE.OLEDB) behind System.Data.OleDb.
' It holds only the members that DbMigration calls, and mdbtools (mdb-ver, mdb-export,
' mdb-count) does the reading of the .mdb file.
Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Access 資料庫連線，以 mdbtools 開啟 .mdb 檔
    ''' </summary>
    Public Class OleDbConnection
        Implements IDisposable

        ''' <summary>
        ''' 連線字串，只使用其中的 Data Source
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' 已開啟的 Access 檔案路徑，關閉時為 Nothing
        ''' </summary>
        Friend Property FilePath As String

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' 開啟連線，mdbtools 無法將檔案當作 Access 資料庫開啟時擲回例外
        ''' </summary>
        Public Sub Open()
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dim dataSource As String = builder("Data Source").ToString()
            RunTool("mdb-ver", dataSource)
            FilePath = dataSource
        End Sub

        ''' <summary>
        ''' 關閉連線
        ''' </summary>
        Public Sub Close()
            FilePath = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' 執行 mdbtools 的指令並傳回其 UTF-8 輸出，結束代碼非零時擲回例外
        ''' </summary>
        Friend Shared Function RunTool(tool As String, ParamArray args As String()) As String
            Dim info As New ProcessStartInfo(tool) With {
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = Encoding.UTF8,
                .StandardErrorEncoding = Encoding.UTF8
            }
            For Each arg As String In args
                info.ArgumentList.Add(arg)
            Next
            Using proc As Process = Process.Start(info)
                ' stderr is read alongside stdout so that neither pipe fills and blocks the tool.
                Dim errorText As Task(Of String) = proc.StandardError.ReadToEndAsync()
                Dim output As String = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit()
                If proc.ExitCode <> 0 Then
                    Throw New InvalidOperationException($"{tool}: {errorText.Result.Trim()}")
                End If
                Return output
            End Using
        End Function
    End Class

    ''' <summary>
    ''' 對 Access 資料表執行 SELECT 欄位 FROM 資料表 或 SELECT COUNT(*) FROM 資料表
    ''' </summary>
    Public Class OleDbCommand
        Implements IDisposable

        Private Const DateFormat As String = "%Y-%m-%d %H:%M:%S"
        Private ReadOnly _columns As String
        Private ReadOnly _table As String
        Private ReadOnly _connection As OleDbConnection

        Public Sub New(cmdText As String, connection As OleDbConnection)
            Dim match As Match = Regex.Match(cmdText, "^\s*SELECT\s+(.+?)\s+FROM\s+(\w+)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not match.Success Then
                Throw New NotSupportedException("不支援的 SQL：" & cmdText)
            End If
            _columns = match.Groups(1).Value
            _table = match.Groups(2).Value
            _connection = connection
        End Sub

        ''' <summary>
        ''' 以 mdb-export 讀出資料表的所有列
        ''' </summary>
        Public Function ExecuteReader() As OleDbDataReader
            Dim csv As String = OleDbConnection.RunTool("mdb-export", "-D", DateFormat, "-T", DateFormat, _connection.FilePath, _table)
            Return New OleDbDataReader(csv, _columns)
        End Function

        ''' <summary>
        ''' 以 mdb-count 傳回資料表的列數，只支援 COUNT(*)
        ''' </summary>
        Public Function ExecuteScalar() As Object
            If Not _columns.Replace(" ", "").Equals("COUNT(*)", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("ExecuteScalar 只支援 COUNT(*)")
            End If
            Return Integer.Parse(OleDbConnection.RunTool("mdb-count", _connection.FilePath, _table).Trim())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' 逐列讀取 mdb-export 輸出的 CSV，空白欄位視為 DBNull
    ''' </summary>
    Public Class OleDbDataReader
        Implements IDisposable

        Private ReadOnly _parser As TextFieldParser
        Private ReadOnly _names As String()
        Private ReadOnly _positions As Integer()
        Private _row As String()

        Friend Sub New(csv As String, columns As String)
            _parser = New TextFieldParser(New StringReader(csv)) With {.HasFieldsEnclosedInQuotes = True, .TrimWhiteSpace = False}
            _parser.SetDelimiters(",")
            Dim header As String() = _parser.ReadFields()
            _names = If(columns.Trim() = "*", header, columns.Split(","c).Select(Function(c) c.Trim()).ToArray())
            _positions = _names.Select(Function(n) Array.FindIndex(header, Function(h) h.Equals(n, StringComparison.OrdinalIgnoreCase))).ToArray()
            If _positions.Contains(-1) Then
                Throw New InvalidOperationException("資料表沒有查詢所列的欄位：" & columns)
            End If
        End Sub

        ''' <summary>
        ''' 查詢結果的欄位數
        ''' </summary>
        Public ReadOnly Property FieldCount As Integer
            Get
                Return _names.Length
            End Get
        End Property

        ''' <summary>
        ''' 第 i 個欄位的名稱
        ''' </summary>
        Public Function GetName(i As Integer) As String
            Return _names(i)
        End Function

        ''' <summary>
        ''' 目前這一列中指定欄位的值，查詢沒有此欄位時擲回 IndexOutOfRangeException
        ''' </summary>
        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim i As Integer = Array.FindIndex(_names, Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then
                    Throw New IndexOutOfRangeException(name)
                End If
                Dim value As String = _row(_positions(i))
                Return If(value = "", DBNull.Value, CObj(value))
            End Get
        End Property

        ''' <summary>
        ''' 移到下一列，沒有資料時傳回 False
        ''' </summary>
        Public Function Read() As Boolean
            If _parser.EndOfData Then
                Return False
            End If
            _row = _parser.ReadFields()
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _parser.Close()
        End Sub
    End Class

End Namespace
