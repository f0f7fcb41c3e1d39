''' <summary>
''' Daily log files: {0} in a pattern is the day (yyyyMMdd). Lines are appended in UTF-8 when
''' their level is within the logger's TraceLevel. SQL traces go to the SQL pattern's file, or to
''' the main file when that pattern is "".
''' </summary>
Public Class Logger

    Private ReadOnly FilePattern As String
    Private ReadOnly SqlFilePattern As String
    Private ReadOnly Level As TraceLevel

    Public Sub New(FilePattern As String, SqlFilePattern As String, Level As TraceLevel)
        Me.FilePattern = FilePattern
        Me.SqlFilePattern = If(SqlFilePattern = "", FilePattern, SqlFilePattern)
        Me.Level = Level
    End Sub

    Public Sub FileError(Message As String, Category As String)
        Write(TraceLevel.Error, Message, Category)
    End Sub

    Public Sub FileWarning(Message As String, Category As String)
        Write(TraceLevel.Warning, Message, Category)
    End Sub

    Public Sub FileInfo(Message As String, Category As String)
        Write(TraceLevel.Info, Message, Category)
    End Sub

    ''' <summary>
    ''' Count -1 is written (-)(-), -2 (-##-), any other count on four digits.
    ''' </summary>
    Public Sub InfoSQL(Query As String, Count As Int32)
        Dim Mark As String

        If Count = -1 Then
            Mark = "-)(-"
        ElseIf Count = -2 Then
            Mark = "-##-"
        Else
            Mark = Count.ToString("0000")
        End If
        Append(SqlFilePattern, TraceLevel.Info, String.Format("({0}) {1}", Mark, Query))
    End Sub

    Private Sub Write(MessageLevel As TraceLevel, Message As String, Category As String)
        Append(FilePattern, MessageLevel, String.Format("[{0}] [{1}] {2}", MessageLevel, Category, Message))
    End Sub

    Private Sub Append(Pattern As String, MessageLevel As TraceLevel, Text As String)
        If MessageLevel > Level Then Return

        Dim Moment = Date.Now
        File.AppendAllText(String.Format(Pattern, Moment.ToString("yyyyMMdd")), Moment.ToString("yyyy-MM-dd HH:mm:ss") & " " & Text & vbCrLf, Encoding.UTF8)
    End Sub

End Class
