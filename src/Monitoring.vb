''' <summary>
''' Sends the program's messages to the monitoring server: a form-encoded HTTP POST to the
''' UrlMonitoring setting, under the server name stored in f_config (k_eco_monitoring_serveur).
''' </summary>
Public Class Monitoring

    Private ReadOnly Serveur As String
    Private ReadOnly Url As String = My.Settings.UrlMonitoring

    Public Sub New()
        Dim dt = SQL_SelectParams("SELECT x_val FROM f_config WHERE x_poste = @p0 AND x_cle = @p1 AND x_prop = @p2", "TOUS", "cfg", "k_eco_monitoring_serveur")

        If dt.Rows.Count > 0 Then
            Serveur = dt.Rows(0)("x_val").ToString()
        End If
        If String.IsNullOrEmpty(Serveur) Or String.IsNullOrEmpty(Url) Then
            Throw New InvalidOperationException("Monitoring non configuré")
        End If
    End Sub

    Public Sub SendDbVersion()
        Send("I", SQL_Select("SELECT VERSION()").Rows(0)(0))
    End Sub

    Public Sub Send(MonitType As String, Text As String)
        Dim Values As New NameValueCollection From {
            {"serveur", Serveur},
            {"programme", My.Application.Info.AssemblyName},
            {"type", MonitType},
            {"texte", Text}
        }

        Using Client As New WebClient
            Client.Proxy = If(My.Settings.ProxyHTTP, WebRequest.GetSystemWebProxy(), Nothing)
            Client.UploadValues(Url, "POST", Values)
        End Using
    End Sub

End Class
