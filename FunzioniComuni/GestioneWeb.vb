Imports System.Net

Public Class GestioneWeb

    ''' <summary>
    ''' True when an HTTP request to Url is answered within five seconds, whatever the status;
    ''' False when nothing answers (refused, timed out, unknown host).
    ''' </summary>
    Public Function WebSiteIsAvailable(ByVal Url As String) As Boolean
        Dim Richiesta As WebRequest = WebRequest.Create(Url)
        Richiesta.Method = "HEAD"
        Richiesta.Timeout = 5000
        Try
            Richiesta.GetResponse().Close()
            Return True
        Catch ex As WebException When ex.Response IsNot Nothing
            Return True
        Catch ex As WebException
            Return False
        End Try
    End Function

End Class
