''' <summary>
''' 歌庫轉移的結果
''' </summary>
Public Class MigrationResult

    ''' <summary>
    ''' 轉移是否成功
    ''' </summary>
    Public Property Success As Boolean

    ''' <summary>
    ''' 顯示給使用者的結果訊息
    ''' </summary>
    Public Property Message As String

    ''' <summary>
    ''' 匯入的語系分類筆數
    ''' </summary>
    Public Property TypeCount As Integer

    ''' <summary>
    ''' 匯入的歌手人數
    ''' </summary>
    Public Property SingerCount As Integer

    ''' <summary>
    ''' 匯入的歌曲首數
    ''' </summary>
    Public Property SongCount As Integer

    ''' <summary>
    ''' 轉移耗時（秒）
    ''' </summary>
    Public Property ElapsedSeconds As Double

End Class
