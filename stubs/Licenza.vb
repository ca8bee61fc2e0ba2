Imports System.Globalization

''' <summary>
''' STAND-IN for the maker's licence module, whose key scheme can't be had; it is compiled into
''' Configurazioni. It converts the recorded install date and makes a random test key, and it
''' refuses every key it checks: no key, setting, date or start makes it accept one.
''' </summary>
Public Class Licenza

    Public Enum TipoCampoControl
        RegKeyData
    End Enum

    Private Shared ReadOnly Casuale As New Random

    ''' <summary>
    ''' A new random key of 10 capitals and digits, refused like any other.
    ''' </summary>
    Public Function GeneraChiaveLicenzaTest() As String
        Const Simboli As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
        Dim Chiave As String = String.Empty
        For i As Integer = 1 To 10
            Chiave &= Simboli(Casuale.Next(Simboli.Length))
        Next
        Return Chiave
    End Function

    ''' <summary>
    ''' Converts a value stored as Configurazioni records it to a Date.
    ''' </summary>
    Public Function ControlStringToData(ByVal Valore As String, ByVal Tipo As TipoCampoControl) As Date
        Return Date.ParseExact(Valore, Utente.FormatoData, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Refuses every key.
    ''' </summary>
    Public Function TestaLicenza(ByVal Chiave As String) As Boolean
        Return False
    End Function

End Class
