Imports Configurazioni
Imports FunzioniComuni
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO

Partial Public Class Registrazione

#Region " Declare "

    ''' <summary>
    ''' Must be assigned before the form is shown, because Load reads it at once and every handler
    ''' below goes through it with no null check.
    ''' </summary>
    Public ConfigurazioniSoftware As ConfigurazioniSoftware
    ''' <summary>
    ''' Generates the test key, converts the stored install date and validates the typed key; it
    ''' must be set before Invia or Registra is clicked.
    ''' </summary>
    Public GestioneLicenza As Licenza

    ''' <summary>
    ''' Used only to left-pad the date and time parts in ActivationRequestsPage by keeping the right
    ''' two characters.
    ''' </summary>
    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe

    ''' <summary>
    ''' The person fields and the company fields sit in separate panels. Me.Controls lists only
    ''' direct children, so btnInvia has to scan each panel on its own.
    ''' </summary>
    Private ReadOnly panelPersonaFisica As New MyPanel
    Private ReadOnly panelPersonaGiuridica As New MyPanel

    ''' <summary>
    ''' IndiceDescrizione chooses the label text from DescrizioniInLingua. PosizioneRiga and
    ''' PosizioneColonna give grid placement, and controls left without a column are placed by hand
    ''' in ConfiguraOggetti.
    ''' </summary>
    Private ReadOnly lblCognome As New MyLabel, lblNome As New MyLabel, lblCodiceFiscale As New MyLabel
    Private ReadOnly lblRagioneSociale As New MyLabel, lblPartitaIva As New MyLabel, lblCodiceFiscaleAzienda As New MyLabel
    Private ReadOnly lblIndirizzo As New MyLabel, lblCap As New MyLabel, lblCitta As New MyLabel
    Private ReadOnly lblProvincia As New MyLabel, lblNazione As New MyLabel, lblTerritorio As New MyLabel
    Private ReadOnly txtCodice As New MyNumericBox
    Private ReadOnly txtCognome As New MyTextBox, txtNome As New MyTextBox, txtCodiceFiscale As New MyTextBox
    Private ReadOnly txtRagioneSociale As New MyTextBox, txtPartitaIva As New MyTextBox, txtCodiceFiscaleAzienda As New MyTextBox
    Private ReadOnly txtIndirizzo As New MyTextBox, txtCap As New MyTextBox, txtCitta As New MyTextBox
    Private ReadOnly txtProvincia As New MyTextBox, txtNazione As New MyTextBox

    Private ReadOnly lblTelefono As New MyLabel, lblFax As New MyLabel, lblMail As New MyLabel, lblRegistrazione As New MyLabel
    Private ReadOnly txtTelefono As New MyTextBox, txtFax As New MyTextBox, txtMail As New MyTextBox, txtRegistrazione As New MyTextBox

    Private ReadOnly lblSito As New MyLabel, lblSupport As New MyLabel
    Private ReadOnly txtSito As New MyLinkLabel, txtSupport As New MyLinkLabel

    ''' <summary>
    ''' WithEvents is what lets the Handles clauses of the click handlers bind to these buttons.
    ''' </summary>
    Private WithEvents btnInvia As New MyButton
    Private WithEvents btnRegistra As New MyButton, btnAnnulla As New MyButton
    Private WithEvents tlbStandard As New MyToolBar
    ''' <summary>
    ''' Not WithEvents, because its clicks arrive through tlbStandard.ButtonClick and are sorted
    ''' there by Tag.
    ''' </summary>
    Private ReadOnly tlbBtnHelp As New MyToolBarButton

#End Region

#Region " Procedure Form "

    ''' <summary>
    ''' Builds the whole form in code while it is hidden. Every control must be added before
    ''' ConfiguraOggetti runs, because that method reads their sizes and positions. The form is
    ''' shown only after layout, so the user never sees controls jump into place.
    ''' </summary>
    Private Sub Registrazione_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Visible = False

        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        ' The title is two localized strings followed by the application version in parentheses.
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(19) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(1) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        With tlbStandard
            .Buttons.Add(tlbBtnHelp)
            .ImageList = ConfigurazioniSoftware.imlStandard
        End With

        ' The Tag "HELP" must match the Case in tlbStandard_ButtonClick, or the button does
        ' nothing.
        With tlbBtnHelp
            .ImageKey = "HELP"
            .IndiceDescrizione = 3
            .Tag = "HELP"
        End With

        Me.Controls.Add(tlbStandard)

        ' The person panel is row 1 and the company panel row 2. Rows inside each panel start
        ' again at 1 because they are relative to the panel.
        With panelPersonaFisica
            .PosizioneRiga = 1
        End With

        Me.Controls.Add(panelPersonaFisica)

        With lblCognome
            .IndiceDescrizione = 20
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelPersonaFisica.Controls.Add(lblCognome)

        ' Each field is pre-filled from CurrentUser, so reopening the form shows the data saved by
        ' the last btnInvia. btnInvia writes these same fields back.
        With txtCognome
            .PosizioneRiga = lblCognome.PosizioneRiga
            .PosizioneColonna = lblCognome.PosizioneColonna + 1
            .Text = ConfigurazioniSoftware.CurrentUser.cognome
            ' Definisci_MaxLenght limits typed input. These limits bound the values btnInvia
            ' stores and sends.
            .Definisci_MaxLenght(100)
        End With
        panelPersonaFisica.Controls.Add(txtCognome)

        With lblNome
            .IndiceDescrizione = 21
            .PosizioneRiga = lblCognome.PosizioneRiga + 1
            .PosizioneColonna = lblCognome.PosizioneColonna
        End With
        panelPersonaFisica.Controls.Add(lblNome)

        With txtNome
            .PosizioneRiga = lblNome.PosizioneRiga
            .PosizioneColonna = txtCognome.PosizioneColonna
            .Text = ConfigurazioniSoftware.CurrentUser.nome
            .Definisci_MaxLenght(100)
        End With
        panelPersonaFisica.Controls.Add(txtNome)

        With lblCodiceFiscale
            .IndiceDescrizione = 22
            .PosizioneRiga = lblNome.PosizioneRiga + 1
            .PosizioneColonna = lblCognome.PosizioneColonna
        End With
        panelPersonaFisica.Controls.Add(lblCodiceFiscale)

        With txtCodiceFiscale
            .PosizioneRiga = lblCodiceFiscale.PosizioneRiga
            .PosizioneColonna = txtCognome.PosizioneColonna
            .Text = ConfigurazioniSoftware.CurrentUser.codiceFiscale
            .Definisci_MaxLenght(50)
        End With
        panelPersonaFisica.Controls.Add(txtCodiceFiscale)

        With panelPersonaGiuridica
            .PosizioneRiga = panelPersonaFisica.PosizioneRiga + 1
        End With
        Me.Controls.Add(panelPersonaGiuridica)

        With lblRagioneSociale
            .IndiceDescrizione = 23
            .PosizioneRiga = 1
            .PosizioneColonna = 1
        End With
        panelPersonaGiuridica.Controls.Add(lblRagioneSociale)

        With txtRagioneSociale
            .PosizioneRiga = lblRagioneSociale.PosizioneRiga
            .PosizioneColonna = lblRagioneSociale.PosizioneColonna + 1
            .Text = ConfigurazioniSoftware.CurrentUser.ragioneSociale
            .Definisci_MaxLenght(100)
        End With
        panelPersonaGiuridica.Controls.Add(txtRagioneSociale)

        With lblPartitaIva
            .IndiceDescrizione = 24
            .PosizioneRiga = lblRagioneSociale.PosizioneRiga + 1
            .PosizioneColonna = lblRagioneSociale.PosizioneColonna
        End With
        panelPersonaGiuridica.Controls.Add(lblPartitaIva)

        With txtPartitaIva
            .PosizioneRiga = lblPartitaIva.PosizioneRiga
            .PosizioneColonna = txtRagioneSociale.PosizioneColonna
            .Text = ConfigurazioniSoftware.CurrentUser.partitaIva
            .Definisci_MaxLenght(30)
        End With
        panelPersonaGiuridica.Controls.Add(txtPartitaIva)

        ' Reuses label text 22, the one the person's fiscal-code label uses. It has no column, so
        ' ConfiguraOggetti places it to the right of txtPartitaIva.
        With lblCodiceFiscaleAzienda
            .IndiceDescrizione = 22
            .PosizioneRiga = lblPartitaIva.PosizioneRiga
        End With
        panelPersonaGiuridica.Controls.Add(lblCodiceFiscaleAzienda)

        With txtCodiceFiscaleAzienda
            .PosizioneRiga = lblPartitaIva.PosizioneRiga
            .Text = ConfigurazioniSoftware.CurrentUser.codiceFiscaleAzienda
            .Definisci_MaxLenght(30)
        End With
        panelPersonaGiuridica.Controls.Add(txtCodiceFiscaleAzienda)

        ' The address is added to the form, not a panel. lblPartitaIva is on panel row 2, so this
        ' gives form row 3, just after the two panels on rows 1 and 2.
        With lblIndirizzo
            .IndiceDescrizione = 25
            .PosizioneRiga = lblPartitaIva.PosizioneRiga + 1
            .PosizioneColonna = 1
        End With
        Me.Controls.Add(lblIndirizzo)

        With txtIndirizzo
            .PosizioneRiga = lblIndirizzo.PosizioneRiga
            .PosizioneColonna = 2
            .Text = ConfigurazioniSoftware.CurrentUser.indirizzo
            .Definisci_MaxLenght(100)
            ' A non-zero IndiceMsg marks the field as mandatory. When it is blank, btnInvia shows
            ' DescrizioniInLingua(IndiceMsg) and focuses it. Fields without IndiceMsg, such as
            ' province, phone and fax, may stay empty.
            .IndiceMsg = 156 'L'inserimento dell'indirizzo è obbligatorio, controllare.
        End With
        Me.Controls.Add(txtIndirizzo)

        With lblCap
            .IndiceDescrizione = 26
            .PosizioneRiga = lblIndirizzo.PosizioneRiga + 1
            .PosizioneColonna = lblIndirizzo.PosizioneColonna
        End With
        Me.Controls.Add(lblCap)

        With txtCap
            .PosizioneRiga = lblCap.PosizioneRiga
            .PosizioneColonna = txtIndirizzo.PosizioneColonna
            .Text = ConfigurazioniSoftware.CurrentUser.cap
            .Definisci_MaxLenght(8)
            .IndiceMsg = 157 'L'inserimento del CAP è obbligatorio, controllare.
        End With
        Me.Controls.Add(txtCap)

        ' Shares the CAP row with no column. ConfiguraOggetti chains city and then province to the
        ' right of txtCap.
        With lblCitta
            .IndiceDescrizione = 27
            .PosizioneRiga = lblCap.PosizioneRiga
        End With
        Me.Controls.Add(lblCitta)

        With txtCitta
            .PosizioneRiga = lblCitta.PosizioneRiga
            .Text = ConfigurazioniSoftware.CurrentUser.citta
            .Definisci_MaxLenght(65)
            .IndiceMsg = 158 'L'inserimento della città è obbligatorio, controllare.
        End With
        Me.Controls.Add(txtCitta)

        With lblProvincia
            .IndiceDescrizione = 28
            .PosizioneRiga = lblCap.PosizioneRiga
        End With
        Me.Controls.Add(lblProvincia)

        With txtProvincia
            .PosizioneRiga = lblProvincia.PosizioneRiga
            .Text = ConfigurazioniSoftware.CurrentUser.provincia
            .Definisci_MaxLenght(5)
        End With
        Me.Controls.Add(txtProvincia)

        With lblNazione
            .IndiceDescrizione = 29
            .PosizioneRiga = lblCap.PosizioneRiga + 1
            .PosizioneColonna = lblIndirizzo.PosizioneColonna
        End With
        Me.Controls.Add(lblNazione)

        With txtNazione
            .PosizioneRiga = lblNazione.PosizioneRiga
            .PosizioneColonna = txtIndirizzo.PosizioneColonna
            ' Mandatory. When no user data is saved yet, ConfiguraOggetti fills it with "Italia"
            ' for Italian users.
            .IndiceMsg = 106 'L'inserimento della nazione è obbligatorio, controllare.
            .Text = ConfigurazioniSoftware.CurrentUser.nazione
            .Definisci_MaxLenght(50)
        End With
        Me.Controls.Add(txtNazione)

        With lblTelefono
            .IndiceDescrizione = 719 'Telefono
            .PosizioneRiga = lblNazione.PosizioneRiga + 1
            .PosizioneColonna = lblIndirizzo.PosizioneColonna
        End With
        Me.Controls.Add(lblTelefono)

        With txtTelefono
            .PosizioneRiga = lblTelefono.PosizioneRiga
            .PosizioneColonna = txtIndirizzo.PosizioneColonna
            .Text = ConfigurazioniSoftware.CurrentUser.telefono
            .Definisci_MaxLenght(40)
        End With
        Me.Controls.Add(txtTelefono)

        With lblFax
            .IndiceDescrizione = 720  'Fax
            .PosizioneRiga = lblTelefono.PosizioneRiga
        End With
        Me.Controls.Add(lblFax)

        With txtFax
            .PosizioneRiga = lblFax.PosizioneRiga
            .Text = ConfigurazioniSoftware.CurrentUser.fax
            .Definisci_MaxLenght(40)
        End With
        Me.Controls.Add(txtFax)

        With lblMail
            .IndiceDescrizione = 30
            .PosizioneRiga = lblFax.PosizioneRiga + 1
            .PosizioneColonna = lblIndirizzo.PosizioneColonna
        End With
        Me.Controls.Add(lblMail)

        With txtMail
            .PosizioneRiga = lblMail.PosizioneRiga
            .PosizioneColonna = txtIndirizzo.PosizioneColonna
            .IndiceMsg = 110 'L'inserimento di un'e-mail valida è obbligatorio, controllare.
            .Text = ConfigurazioniSoftware.CurrentUser.mail
            .Definisci_MaxLenght(50)
        End With
        Me.Controls.Add(txtMail)

        With lblRegistrazione
            .IndiceDescrizione = 32
            .PosizioneRiga = lblMail.PosizioneRiga + 1
            .PosizioneColonna = lblMail.PosizioneColonna
        End With
        Me.Controls.Add(lblRegistrazione)

        With txtRegistrazione
            .PosizioneRiga = lblRegistrazione.PosizioneRiga
            .PosizioneColonna = txtMail.PosizioneColonna
            ' Upper casing turns typed letters to capitals before the text reaches TestaLicenza.
            ' The ten-character cap follows below.
            .CharacterCasing = CharacterCasing.Upper
            ' Shows any key stored earlier, so an already registered user sees the key in use.
            .Text = ConfigurazioniSoftware.CurrentUser.License.RegistrationKey
            .Definisci_MaxLenght(10)
        End With
        Me.Controls.Add(txtRegistrazione)

        ' AutoSize is off so the width stays fixed at 200 scaled by the width factor. The 14 pt
        ' font is scaled by the height factor, for example 14 × 1.25 = 17.5 pt.
        With lblSito
            .AutoSize = False
            .Font = New Font("Trebuchet MS", 14 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
            .Width = CInt(200 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
            .Height = CInt(.Height * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
            .IndiceDescrizione = 33
        End With
        Me.Controls.Add(lblSito)

        With txtSito
            .Font = New Font("Trebuchet MS", 14 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
            .ForeColor = Color.Blue
            ' This is only the visible text. The address that is opened is the LinkData set below.
            .Text = "www.quasavan.example"
            .Cursor = Cursors.Hand
            ' Receives the localized connection message. How MyLinkLabel uses it is decided inside
            ' that control.
            .MsgConnessione = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione)
            ' Italian users get WebUrl with "/it/" appended and everyone else gets the bare
            ' WebUrl. ActivationRequestsPage and the help topic choice make the same language
            ' split.
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl & "/it/"
            Else
                .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl
            End If
        End With
        Me.Controls.Add(txtSito)

        With lblSupport
            .AutoSize = False
            .Font = New Font("Trebuchet MS", 14 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
            .Width = CInt(200 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo)
            .Height = CInt(.Height * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)
            .IndiceDescrizione = 34
        End With
        Me.Controls.Add(lblSupport)

        With txtSupport
            .Font = New Font("Trebuchet MS", 14 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
            .ForeColor = Color.Blue
            .Text = "support@quasavan.example"
            .Cursor = Cursors.Hand
            .MsgConnessione = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione)
            .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebSupport
        End With
        Me.Controls.Add(txtSupport)

        ' All three buttons put the image above the text. ConfiguraOggetti later gives them one
        ' common height.
        With btnAnnulla
            .IndiceDescrizione = 9
            .Image = ConfigurazioniSoftware.imlMenu.Images("ESCI")
            .ImageAlign = ContentAlignment.TopCenter
            .TextAlign = ContentAlignment.BottomCenter
        End With
        Me.Controls.Add(btnAnnulla)

        With btnInvia
            .IndiceDescrizione = 35 'Invia i dati del richiedente
            .Image = ConfigurazioniSoftware.imlMenu.Images("MAIL")
            .ImageAlign = ContentAlignment.TopCenter
            .TextAlign = ContentAlignment.BottomCenter
        End With
        Me.Controls.Add(btnInvia)

        With btnRegistra
            .IndiceDescrizione = 36 'Registra
            .Image = ConfigurazioniSoftware.imlMenu.Images("REGISTRA")
            .ImageAlign = ContentAlignment.TopCenter
            .TextAlign = ContentAlignment.BottomCenter
        End With
        Me.Controls.Add(btnRegistra)

        ' Must run last, because it positions controls by the Left, Width and Height of controls
        ' added above.
        ConfiguraOggetti()
        Me.Visible = True
    End Sub

#End Region

#Region " Eventi Form "

    ''' <summary>
    ''' Turns Enter into Tab, so Enter moves to the next field instead of pressing a button.
    ''' </summary>
    Private Sub Registrazione_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            SendKeys.Send(vbTab)
        End If
    End Sub

    Private Sub Registrazione_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Opens the help topic for the configured help key. The topic name follows the same
        ' language test as the toolbar Help button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Registrazione")
            Else
                ConfigurazioniSoftware.Help_Avvia("Registration")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The form is disposed as soon as it starts closing, so a closed instance cannot be shown
    ''' again and callers need a new one.
    ''' </summary>
    Private Sub Registrazione_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        Me.Dispose()
    End Sub

#End Region

#Region " Procedure Specifiche "

    ''' <summary>
    ''' Closes without saving. Edits made since the last Invia are not written to CurrentUser.
    ''' </summary>
    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnnulla.Click
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Both branches apply the same standard configuration. The only extra step with no saved data
    ''' is the default nation for Italian users. After that the method lays out by hand every
    ''' control that has no grid column.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        If ConfigurazioniSoftware.CurrentUser.HasData Then
            ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        Else
            ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

            ' Only Italian gets a default. For other languages txtNazione keeps whatever Load put
            ' in it.
            Select Case ConfigurazioniSoftware.CurrentOptions.LinguaUtente.ToUpper
                Case "ITALIANO"
                    txtNazione.Text = "Italia"

                Case Else

            End Select
        End If

        'Abbini tasti funzione ai ToolTipText dei toolbarbutton
        tlbBtnHelp.ToolTipText += " (" + ConfigurazioniSoftware.Constants.Key.Help.ToString + ")"

        ' Lines the panels up with the form-level address label, so the panel columns match the
        ' form's columns.
        panelPersonaFisica.Left = lblIndirizzo.Left
        panelPersonaGiuridica.Left = panelPersonaFisica.Left

        ' Each label sits 15 units (scaled) past the right edge of the previous text box, and its
        ' text box 15 units past the label. For example, txtPartitaIva.Left 120 and Width 150 with
        ' factor 1 give a label Left of 285. The Double sum is converted to Integer when assigned.
        lblCodiceFiscaleAzienda.Left = txtPartitaIva.Left + txtPartitaIva.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        txtCodiceFiscaleAzienda.Left = lblCodiceFiscaleAzienda.Left + lblCodiceFiscaleAzienda.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblCitta.Left = txtCap.Left + txtCap.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        txtCitta.Left = lblCitta.Left + lblCitta.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' Province follows city on the CAP row. txtProvincia's right edge becomes the right edge
        ' of the button row.
        lblProvincia.Left = txtCitta.Left + txtCitta.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        txtProvincia.Left = lblProvincia.Left + lblProvincia.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblFax.Left = txtTelefono.Left + txtTelefono.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        txtFax.Left = lblFax.Left + lblFax.Width + 15 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' The button row starts 20 scaled units below the registration key box, and all three
        ' buttons share that Top.
        btnAnnulla.Top = txtRegistrazione.Top + txtRegistrazione.Height + 20 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo
        btnInvia.Top = btnAnnulla.Top
        btnRegistra.Top = btnAnnulla.Top

        ' Annulla is right-aligned to txtProvincia. Invia and Registra are stacked leftward with
        ' 10-unit gaps, so the order from right to left is Annulla, Invia, Registra.
        btnAnnulla.Left = txtProvincia.Left + txtProvincia.Width - btnAnnulla.Width
        btnInvia.Left = btnAnnulla.Left - btnInvia.Width - 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        btnRegistra.Left = btnInvia.Left - btnRegistra.Width - 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' Only Height of txtRegistrazione was used above, so setting its width here does not move
        ' the buttons.
        txtRegistrazione.Width = 100 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' Gives all three buttons the tallest height plus 40 scaled units. For example, heights
        ' 30, 36 and 32 with factor 1 give 76.
        Dim Altezza As Integer = btnInvia.Height
        If btnRegistra.Height > Altezza Then
            Altezza = btnRegistra.Height
        End If
        If btnAnnulla.Height > Altezza Then
            Altezza = btnAnnulla.Height
        End If
        Altezza += CInt(40 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo)

        btnRegistra.Height = Altezza
        btnInvia.Height = Altezza
        btnAnnulla.Height = Altezza

        ' Bottom-aligns the site row with the buttons, so this must follow the height changes just
        ' above.
        lblSito.Left = lblMail.Left
        lblSito.Top = btnRegistra.Top + btnRegistra.Height - txtSito.Height

        txtSito.Top = lblSito.Top
        txtSito.Left = lblSito.Left + lblSito.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        lblSupport.Left = lblSito.Left
        ' Places the support row above the site row, separated by its own height plus 10 scaled
        ' units.
        lblSupport.Top = lblSito.Top - lblSupport.Height - 10 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        txtSupport.Top = lblSupport.Top
        txtSupport.Left = lblSupport.Left + lblSupport.Width + 10 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo

        ' Sizes the window to the bottom-right corner of Annulla plus margins, then centers it.
        ' This is why Annulla must be the right-most and lowest control.
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * ConfigurazioniSoftware.Constants.Screen.Width_FattoreMoltiplicativo
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + 40 * ConfigurazioniSoftware.Constants.Screen.Height_FattoreMoltiplicativo

        Me.CenterToScreen()
    End Sub

#End Region

#Region " Toolbar "

    ''' <summary>
    ''' Tag.ToString needs a non-null Tag on every toolbar button. Only the Help button is added.
    ''' </summary>
    Private Sub tlbStandard_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tlbStandard.ButtonClick
        Select Case e.Button.Tag.ToString
            Case "HELP"
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    ConfigurazioniSoftware.Help_Avvia("Registrazione")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Registration")
                End If
        End Select

    End Sub

#End Region

#Region "Invio del messaggio"

    ''' <summary>
    ''' Requires a surname or a company name. If a surname is present, only the fiscal code is
    ''' checked, and only for Italian users. The company's partita IVA is checked only when the
    ''' surname is empty.
    ''' </summary>
    Private Sub btnInvia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInvia.Click
        If txtCognome.Text.Trim.Length = 0 AndAlso txtRagioneSociale.Text.Trim.Length = 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(104) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(105), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf txtCognome.Text.Trim.Length > 0 Then
            If txtCodiceFiscale.Text.Trim.Length = 0 Then
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    txtCodiceFiscale.Focus()
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(159), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            End If
        ElseIf txtRagioneSociale.Text.Trim.Length > 0 Then
            If txtPartitaIva.Text.Trim.Length = 0 Then
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    txtPartitaIva.Focus()
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(160), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            End If
        End If

        If txtMail.Text.Trim.Length > 0 AndAlso Not Regex.IsMatch(txtMail.Text.Trim, "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,}|[0-9]{1,3})(\]?)$") Then
            txtMail.Focus()
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(110), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Every early exit after this point restores the default cursor before showing its
        ' message.
        Me.Cursor = Cursors.WaitCursor


        ' Stops at the first blank mandatory field, in the order the controls were added. The
        ' loops that follow apply the same rule to the children of each panel, which Me.Controls
        ' does not include.
        For Each ctl As Control In Me.Controls
            If TypeOf (ctl) Is MyTextBox Then
                Dim TxtCtl As MyTextBox = CType(ctl, MyTextBox)
                With TxtCtl
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            TxtCtl.Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next

        For Each ctl As Control In panelPersonaFisica.Controls
            If TypeOf (ctl) Is MyTextBox Then
                Dim TxtCtl As MyTextBox = CType(ctl, MyTextBox)
                With TxtCtl
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            TxtCtl.Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next

        For Each ctl As Control In panelPersonaGiuridica.Controls
            If TypeOf (ctl) Is MyTextBox Then
                Dim TxtCtl As MyTextBox = CType(ctl, MyTextBox)
                With TxtCtl
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            TxtCtl.Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next

        ' Both the person and the company fields are stored with spaces trimmed, so either group
        ' may be empty. Richieste is cleared.
        With ConfigurazioniSoftware.CurrentUser
            .cognome = txtCognome.Text.Trim
            .nome = txtNome.Text.Trim
            .codiceFiscale = txtCodiceFiscale.Text.Trim

            .ragioneSociale = txtRagioneSociale.Text.Trim
            .partitaIva = txtPartitaIva.Text.Trim
            .codiceFiscaleAzienda = txtCodiceFiscaleAzienda.Text.Trim

            .indirizzo = txtIndirizzo.Text.Trim
            .cap = txtCap.Text.Trim
            .citta = txtCitta.Text.Trim
            .provincia = txtProvincia.Text.Trim
            .nazione = txtNazione.Text.Trim

            .telefono = txtTelefono.Text.Trim
            .fax = txtFax.Text.Trim
            .mail = txtMail.Text.Trim

            .Richieste = String.Empty
        End With

        ' Saving comes before the URL is built, because ActivationRequestsPage reads CurrentUser,
        ' not the text boxes.
        ConfigurazioniSoftware.CurrentUser.Write()

        Dim ChiaveLicenzaTest As String = GestioneLicenza.GeneraChiaveLicenzaTest

        '-----------------------------------
        ' STANDARD REGISTRATION REQUEST
        ' ACTIVATION OF SOFTWARE
        '-----------------------------------
        Dim Web As New FunzioniComuni.GestioneWeb

        ' Falls back to the offline HTML file when the site does not answer or when the check or
        ' the browser launch throws. Process.Start with a URL opens the default browser.
        Try
            If Web.WebSiteIsAvailable("http://" & ConfigurazioniSoftware.Constants.Site.WebUrl) = False Then
                GenerateFileRequest()
            Else
                Process.Start(ActivationRequestsPage())
            End If
        Catch ex As Exception
            GenerateFileRequest()
        Finally

        End Try

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Returns empty for Nothing or "". Otherwise it percent-encodes the value, so "&amp;", "=" and
    ''' spaces cannot break the query string; for example "Via Roma 1" becomes "Via%20Roma%201".
    ''' </summary>
    Private Function CodificaParametro(ByVal Valore As String) As String
        If String.IsNullOrEmpty(Valore) Then Return String.Empty
        Return Uri.EscapeDataString(Valore)
    End Function

    ''' <summary>
    ''' Builds the GET address of the request page from the saved CurrentUser data. The online path
    ''' and the offline file both use it, so they send the same request.
    ''' </summary>
    Private Function ActivationRequestsPage() As String
        Dim strActivationRequestsPage As New StringBuilder

        Dim RagioneSociale As String, CodiceFiscaleAzienda As String
        Dim DataInstallazione As Date

        strActivationRequestsPage.Append("http://" & ConfigurazioniSoftware.Constants.Site.WebUrl)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            strActivationRequestsPage.Append("/it/Other/quasavanRichieste.aspx?")
        Else
            strActivationRequestsPage.Append("/Other/quasavanRichieste.aspx?")
        End If

        ' When there is no company name, "cognome - nome" is sent instead; for example "A" and "B"
        ' become "A - B". The company fiscal code likewise falls back to the person's.
        With ConfigurazioniSoftware.CurrentUser
            If .ragioneSociale <> String.Empty Then
                RagioneSociale = .ragioneSociale
            Else
                RagioneSociale = .cognome & " - " & .nome
            End If
            If .codiceFiscaleAzienda <> String.Empty Then
                CodiceFiscaleAzienda = .codiceFiscaleAzienda
            Else
                CodiceFiscaleAzienda = .codiceFiscale
            End If

            ' The install date comes from the stored trial data and is converted by the licence
            ' helper.
            DataInstallazione = GestioneLicenza.ControlStringToData(ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, Licenza.TipoCampoControl.RegKeyData)

            strActivationRequestsPage.Append("RagioneSociale=" & CodificaParametro(RagioneSociale))
            strActivationRequestsPage.Append("&Indirizzo=" & CodificaParametro(.indirizzo))
            strActivationRequestsPage.Append("&CAP=" & CodificaParametro(.cap))
            strActivationRequestsPage.Append("&Comune=" & CodificaParametro(.citta))
            strActivationRequestsPage.Append("&Provincia=" & CodificaParametro(.provincia))
            strActivationRequestsPage.Append("&CodiceFiscale=" & CodificaParametro(CodiceFiscaleAzienda))
            strActivationRequestsPage.Append("&PartitaIVA=" & CodificaParametro(.partitaIva))
            strActivationRequestsPage.Append("&Email=" & CodificaParametro(.mail))
            strActivationRequestsPage.Append("&ProdottoQuasavan=" & CodificaParametro(ConfigurazioniSoftware.Constants.Application.NomeSoftware))
            ' Sends year-month-day-hour-minute-second. Each part after the year is padded by
            ' prefixing "0" and keeping the right two characters, so month 3 gives "03" and minute
            ' 45 gives "045", then "45".
            strActivationRequestsPage.Append("&DataInstallazione=" & DataInstallazione.Year & "-" & FunzioniStringhe.Stringa_Destra("0" & DataInstallazione.Month, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataInstallazione.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataInstallazione.Hour, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataInstallazione.Minute, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & DataInstallazione.Second, 2))
        End With

        Return strActivationRequestsPage.ToString
    End Function

    ''' <summary>
    ''' Asks before saving, with No as the default. The folder dialog starts at the root of the
    ''' drive that holds PercorsoFilesDB. The written page only redirects to the request URL, so
    ''' opening it in a browser sends the request. An existing file of the same name is overwritten;
    ''' a file that cannot be written is reported with the error's message.
    ''' </summary>
    Private Sub GenerateFileRequest()
        Dim ansRichiediFile As DialogResult = MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(154) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(155), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)

        If ansRichiediFile = DialogResult.Yes Then
            Dim BrowserCartella As New FolderBrowserDialog

            With BrowserCartella
                .SelectedPath = IO.Directory.GetDirectoryRoot(ConfigurazioniSoftware.PercorsoFilesDB)
                .ShowNewFolderButton = True
                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    Try
                        File.WriteAllText(Path.Combine(.SelectedPath, "quasavanRequest.html"), "<html><head><script>location.href='" & ActivationRequestsPage() & "';</script></head><body></body></html>")
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End Try
                End If
            End With
        End If

    End Sub

#End Region

#Region " Registrazione Licenza "

    ''' <summary>
    ''' Does nothing unless user data exists, so details must be saved through Invia, or already be
    ''' stored, before a key can be accepted.
    ''' </summary>
    Private Sub btnRegistra_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegistra.Click

        If ConfigurazioniSoftware.CurrentUser.HasData = False Then Exit Sub

        ' A valid key is stored and persisted with License.Write. An invalid one sets IsLicensed
        ' to False and clears the key in memory only, then empties and focuses the box so the user
        ' can retype it.
        If GestioneLicenza.TestaLicenza(txtRegistrazione.Text) = True Then
            ConfigurazioniSoftware.CurrentUser.License.RegistrationKey = txtRegistrazione.Text
            ConfigurazioniSoftware.CurrentUser.License.Write()

            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(111) & Environment.NewLine & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(112), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
            ConfigurazioniSoftware.frmAvvio.Dispose()
        Else
            ConfigurazioniSoftware.CurrentUser.IsLicensed = False

            ConfigurazioniSoftware.CurrentUser.License.RegistrationKey = String.Empty

            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(113), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            txtRegistrazione.Text = String.Empty
            txtRegistrazione.Focus()
        End If
    End Sub

#End Region

End Class
