Public Class Opzioni
    ''' <summary>
    ''' "ITALIANO" or "INGLESE": the language of the texts and the Italian-only rules.
    ''' </summary>
    Public LinguaUtente As String
End Class

Public Class Costanti
    Public ReadOnly Application As New CostantiApplicazione
    Public ReadOnly Site As New CostantiSito
    Public ReadOnly Screen As New CostantiSchermo
    Public ReadOnly Messages As New CostantiMessaggi
    Public ReadOnly Key As New CostantiTasti
End Class

Public Class CostantiApplicazione
    Public NomeSoftware As String
    Public Versione As String
End Class

Public Class CostantiSito
    ''' <summary>
    ''' Host[:port] of the site, without a scheme.
    ''' </summary>
    Public WebUrl As String
    Public WebSupport As String
End Class

''' <summary>
''' The screen's size over the 1024 × 768 the layouts were made for.
''' </summary>
Public Class CostantiSchermo
    Public Width_FattoreMoltiplicativo As Double
    Public Height_FattoreMoltiplicativo As Double
End Class

''' <summary>
''' Indexes of DescrizioniInLingua.
''' </summary>
Public Class CostantiMessaggi
    Public ReadOnly Attenzione As Integer = 10
    Public ReadOnly Connessione As Integer = 11
End Class

Public Class CostantiTasti
    Public ReadOnly Help As Keys = Keys.F1
End Class
