''' <summary>
''' A database error (connection or SQL), caught by Main to log it and end the run.
''' </summary>
Public Class DbException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class

''' <summary>
''' export0.csv missing or unreadable, caught by Main and logged as information.
''' </summary>
Public Class ExportFileException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
