Imports System.Globalization

''' <summary>
''' The user's saved data with its licence and trial, kept in one plain file of name=value lines
''' that is read when the configuration is created.
''' </summary>
Public Class Utente

    ''' <summary>
    ''' How DataInstallazione is recorded, and read back by Licenza.ControlStringToData.
    ''' </summary>
    Friend Const FormatoData As String = "yyyyMMddHHmmss"

    Public cognome, nome, codiceFiscale As String
    Public ragioneSociale, partitaIva, codiceFiscaleAzienda As String
    Public indirizzo, cap, citta, provincia, nazione As String
    Public telefono, fax, mail, Richieste As String

    ''' <summary>
    ''' True once the user data has been saved with Write.
    ''' </summary>
    Public HasData As Boolean
    Public IsLicensed As Boolean
    Public ReadOnly License As DatiLicenza
    Public ReadOnly Trial As New DatiTrial

    Private ReadOnly Percorso As String

    ''' <summary>
    ''' Loads the file at Percorso; on the first start there is none, so the install date is
    ''' recorded and saved.
    ''' </summary>
    Friend Sub New(ByVal Percorso As String)
        Me.Percorso = Percorso
        License = New DatiLicenza(Me)
        If File.Exists(Percorso) Then
            Dim Valori As New Dictionary(Of String, String)
            For Each Riga As String In File.ReadAllLines(Percorso)
                Valori(Riga.Substring(0, Riga.IndexOf("="c))) = Riga.Substring(Riga.IndexOf("="c) + 1)
            Next
            For Each Campo In Campi()
                Campo.SetValue(Me, Valori(Campo.Name))
            Next
            HasData = CBool(Valori("HasData"))
            License.RegistrationKey = Valori("RegistrationKey")
            Trial.DataInstallazione = Valori("DataInstallazione")
        Else
            Trial.DataInstallazione = Now.ToString(FormatoData, CultureInfo.InvariantCulture)
            Salva()
        End If
    End Sub

    ''' <summary>
    ''' Saves the user data; from then on HasData is True.
    ''' </summary>
    Public Sub Write()
        HasData = True
        Salva()
    End Sub

    Friend Sub Salva()
        Dim Righe As New List(Of String)
        For Each Campo In Campi()
            Righe.Add(Campo.Name & "=" & CStr(Campo.GetValue(Me)))
        Next
        Righe.Add("HasData=" & HasData)
        Righe.Add("RegistrationKey=" & License.RegistrationKey)
        Righe.Add("DataInstallazione=" & Trial.DataInstallazione)
        File.WriteAllLines(Percorso, Righe)
    End Sub

    ''' <summary>
    ''' The text fields of the user data, cognome to Richieste.
    ''' </summary>
    Private Function Campi() As IEnumerable(Of Reflection.FieldInfo)
        Return GetType(Utente).GetFields().Where(Function(Campo) Campo.FieldType Is GetType(String))
    End Function

End Class

Public Class DatiLicenza
    Public RegistrationKey As String

    Private ReadOnly Utente As Utente

    Friend Sub New(ByVal Utente As Utente)
        Me.Utente = Utente
    End Sub

    ''' <summary>
    ''' Saves the key with the rest of the user's file.
    ''' </summary>
    Public Sub Write()
        Utente.Salva()
    End Sub
End Class

Public Class DatiTrial
    ''' <summary>
    ''' The install date, as Utente.FormatoData.
    ''' </summary>
    Public DataInstallazione As String
End Class
