Imports System.Configuration
Imports System.Reflection
Imports FunzioniComuni

''' <summary>
''' What the program's forms read: the settings of its .config, the texts in the user's language,
''' the images, the saved user data, the standard form settings and layout, and the help.
''' </summary>
Public Class ConfigurazioniSoftware

    Public ReadOnly CurrentOptions As New Opzioni
    Public ReadOnly Constants As New Costanti
    ''' <summary>
    ''' The folder of the user data file; a relative setting is taken from the program's folder.
    ''' </summary>
    Public ReadOnly PercorsoFilesDB As String
    Public ReadOnly CurrentUser As Utente
    Public ReadOnly imlStandard As New ImageList
    Public ReadOnly imlMenu As New ImageList
    ''' <summary>
    ''' The form the program started with, set by the program.
    ''' </summary>
    Public frmAvvio As Form

    Private ReadOnly Descrizioni As New Dictionary(Of Integer, String)

    Public Sub New()
        Dim Impostazioni = ConfigurationManager.AppSettings
        Dim Cartella As String = AppDomain.CurrentDomain.BaseDirectory

        CurrentOptions.LinguaUtente = Impostazioni("LinguaUtente")
        PercorsoFilesDB = Path.Combine(Cartella, Impostazioni("PercorsoFilesDB"))
        With Constants
            .Application.NomeSoftware = Impostazioni("NomeSoftware")
            .Application.Versione = If(Assembly.GetEntryAssembly(), Assembly.GetExecutingAssembly()).GetName.Version.ToString
            .Site.WebUrl = Impostazioni("WebUrl")
            .Site.WebSupport = Impostazioni("WebSupport")
            .Screen.Width_FattoreMoltiplicativo = Screen.PrimaryScreen.Bounds.Width / 1024
            .Screen.Height_FattoreMoltiplicativo = Screen.PrimaryScreen.Bounds.Height / 768
        End With

        ' One line a text: its index, a tab, the text.
        For Each Riga As String In File.ReadAllLines(Path.Combine(Cartella, "Lingue", CurrentOptions.LinguaUtente & ".txt"))
            Descrizioni(CInt(Riga.Substring(0, Riga.IndexOf(vbTab)))) = Riga.Substring(Riga.IndexOf(vbTab) + 1)
        Next

        ' The art is missing: each image is a blank placeholder.
        imlStandard.Images.Add("HELP", New Bitmap(16, 16))
        imlMenu.ImageSize = New Size(32, 32)
        For Each Chiave As String In {"ESCI", "MAIL", "REGISTRA"}
            imlMenu.Images.Add(Chiave, New Bitmap(32, 32))
        Next

        Directory.CreateDirectory(PercorsoFilesDB)
        CurrentUser = New Utente(Path.Combine(PercorsoFilesDB, "Utente.txt"))
    End Sub

    ''' <summary>
    ''' Text Indice in the user's language.
    ''' </summary>
    Public Function DescrizioniInLingua(ByVal Indice As Integer) As String
        Return Descrizioni(Indice)
    End Function

    ''' <summary>
    ''' The program's standard form settings: a fixed dialog that sees keys before its controls
    ''' (for Enter and the help key), titled Titolo when one is given.
    ''' </summary>
    Public Sub DefinizioneObjStd(ByVal frm As Form, ByVal Titolo As String)
        With frm
            .KeyPreview = True
            .FormBorderStyle = FormBorderStyle.FixedDialog
            .MaximizeBox = False
            .MinimizeBox = False
            If Titolo <> String.Empty Then .Text = Titolo
        End With
    End Sub

    ''' <summary>
    ''' Walks Contenitore (Nothing for the whole form) and its panels. Each MyLabel and MyButton
    ''' gets its text, and each toolbar button its tooltip, from DescrizioniInLingua; each MyTextBox
    ''' gets the standard width, 200 scaled by the width factor. Then the grid: a control with a
    ''' PosizioneColonna takes the Left of that column, the same in a panel as on the form once the
    ''' panel stands on column 1; the controls with a PosizioneRiga go in rows below the toolbar.
    ''' The others are left where they are.
    ''' </summary>
    Public Sub ConfigurazioneStandardOggetti(ByVal frm As Form, ByVal Contenitore As Control)
        If Contenitore Is Nothing Then Contenitore = frm
        Dim Oggetti As List(Of Control) = Discendenti(Contenitore)

        For Each ctl As Control In Oggetti
            If TypeOf ctl Is MyLabel OrElse TypeOf ctl Is MyButton Then
                ctl.Text = DescrizioniInLingua(CType(ctl, Object).IndiceDescrizione)
            ElseIf TypeOf ctl Is MyTextBox Then
                ctl.Width = CInt(200 * Constants.Screen.Width_FattoreMoltiplicativo)
            ElseIf TypeOf ctl Is MyToolBar Then
                For Each Pulsante As MyToolBarButton In CType(ctl, MyToolBar).Buttons
                    Pulsante.ToolTipText = DescrizioniInLingua(Pulsante.IndiceDescrizione)
                Next
            End If
        Next

        ' Each column is as wide as its widest control, with a gap before the next one.
        Dim Spazio As Integer = CInt(15 * Constants.Screen.Width_FattoreMoltiplicativo)
        Dim Larghezze As New Dictionary(Of Integer, Integer)
        For Each ctl As Control In Oggetti
            Dim Colonna As Integer = ColonnaDi(ctl)
            If Colonna > 0 Then Larghezze(Colonna) = Math.Max(ctl.Width, If(Larghezze.ContainsKey(Colonna), Larghezze(Colonna), 0))
        Next
        For Each ctl As Control In Oggetti
            Dim Colonna As Integer = ColonnaDi(ctl)
            If Colonna > 0 Then ctl.Left = If(TypeOf ctl.Parent Is MyPanel, 0, Spazio) + Larghezze.Where(Function(c) c.Key < Colonna).Sum(Function(c) c.Value + Spazio)
        Next

        DisponiRighe(Contenitore, Contenitore.Controls.OfType(Of ToolBar).Sum(Function(t) t.Height) + Spazio)
    End Sub

    ''' <summary>
    ''' Puts the rows of Contenitore one under the other from Alto, each as tall as its tallest
    ''' control with the others centred in it. A panel is one row and lays out its own rows first.
    ''' </summary>
    Private Sub DisponiRighe(ByVal Contenitore As Control, ByVal Alto As Integer)
        Dim Righe = From ctl In Contenitore.Controls.Cast(Of Control)() Where RigaDi(ctl) > 0 Group By Riga = RigaDi(ctl) Into Gruppo = Group Order By Riga
        For Each Riga In Righe
            For Each Pannello As MyPanel In Riga.Gruppo.OfType(Of MyPanel)()
                DisponiRighe(Pannello, 0)
            Next
            Dim Altezza As Integer = Riga.Gruppo.Max(Function(ctl) ctl.Height)
            For Each ctl As Control In Riga.Gruppo
                ctl.Top = Alto + (Altezza - ctl.Height) \ 2
            Next
            Alto += Altezza + CInt(5 * Constants.Screen.Height_FattoreMoltiplicativo)
        Next
    End Sub

    ''' <summary>
    ''' Every control of Contenitore, those of its panels included.
    ''' </summary>
    Private Shared Function Discendenti(ByVal Contenitore As Control) As List(Of Control)
        Dim Elenco As New List(Of Control)
        For Each ctl As Control In Contenitore.Controls
            Elenco.Add(ctl)
            If TypeOf ctl Is MyPanel Then Elenco.AddRange(Discendenti(ctl))
        Next
        Return Elenco
    End Function

    Private Shared Function RigaDi(ByVal ctl As Control) As Integer
        If TypeOf ctl Is MyPanel OrElse TypeOf ctl Is MyLabel OrElse TypeOf ctl Is MyTextBox Then Return CType(ctl, Object).PosizioneRiga
        Return 0
    End Function

    Private Shared Function ColonnaDi(ByVal ctl As Control) As Integer
        If TypeOf ctl Is MyLabel OrElse TypeOf ctl Is MyTextBox Then Return CType(ctl, Object).PosizioneColonna
        Return 0
    End Function

    ''' <summary>
    ''' Opens the help page of Argomento, shipped in the Help folder beside the program. When the
    ''' system can't open it, the user is told so, with the page.
    ''' </summary>
    Public Sub Help_Avvia(ByVal Argomento As String)
        Dim Pagina As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Help", Argomento & ".html")
        Try
            Process.Start(Pagina)
        Catch ex As Exception
            MessageBox.Show(DescrizioniInLingua(Constants.Messages.Connessione) & Environment.NewLine & Pagina, DescrizioniInLingua(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Class
