Public Class FormattaStringhe

    ''' <summary>
    ''' The right Lunghezza characters of Testo, or all of it when it is shorter.
    ''' </summary>
    Public Function Stringa_Destra(ByVal Testo As String, ByVal Lunghezza As Integer) As String
        Return Right(Testo, Lunghezza)
    End Function

End Class
