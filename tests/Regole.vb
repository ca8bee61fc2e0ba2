' Checks the rules the jobs rest on, using the same helpers as the job tests. These are the order
' in which Invia refuses data in each language, the mandatory fields in form order, the English
' company request, a request file that can't be written, reloading saved data, Registra with
' nothing saved, the English texts, the layout grid and GestioneWeb's answer rule. Each test
' starts from its own settings and reads saved data through a fresh ConfigurazioniSoftware.
Imports Configurazioni

''' <summary>
''' The rules, branches and error paths that the jobs rest on.
''' </summary>
Public Class Regole

    ''' <summary>
    ''' Compila fills every field, then sets those of Modifiche ("campo=valore;...").
    ''' </summary>
    <Theory>
    <InlineData("ITALIANO", "txtCognome=", 104, Nothing)>
    <InlineData("ITALIANO", "txtCodiceFiscale=", 159, "txtCodiceFiscale")>
    <InlineData("ITALIANO", "txtCognome=;txtRagioneSociale=Rossi Srl", 160, "txtPartitaIva")>
    <InlineData("INGLESE", "txtCodiceFiscale=;txtIndirizzo=", 156, "txtIndirizzo")>
    <InlineData("INGLESE", "txtCognome=;txtRagioneSociale=Rossi Srl;txtIndirizzo=", 156, "txtIndirizzo")>
    <InlineData("ITALIANO", "txtMail=mario.rossi.example", 110, "txtMail")>
    Public Sub InviaSiFermaAlPrimoControlloNonSuperato(ByVal Lingua As String, ByVal Modifiche As String, ByVal Indice As Integer, ByVal Focalizzato As String)
        Impostazioni(Lingua)
        Dim frm = Nuovo()
        Dim Attivo As Control = Nothing
        ' The same blank surname and company name stop at 160 on PartitaIva in Italian but at 156
        ' on Indirizzo in English, so the fiscal code and VAT checks are expected only in Italian.
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing,
                              Sub() Compila(frm, Modifiche.Split(";"c)),
                              Sub() Campo(frm, "btnInvia").PerformClick(),
                              Sub() Attivo = frm.ActiveControl)

        Dim Testi = frm.ConfigurazioniSoftware
        ' Only the first case expects two lines, texts 104 and 105, and it checks no focus.
        Dim Atteso As String = Testi.DescrizioniInLingua(Indice) & If(Indice = 104, Environment.NewLine & Testi.DescrizioniInLingua(105), "")
        Assert.Equal({Atteso}, Messaggi)
        If Focalizzato IsNot Nothing Then Assert.Same(Campo(frm, Focalizzato), Attivo)
        ' A refused Invia must save nothing: a fresh configuration still reads HasData as False.
        Assert.False(New ConfigurazioniSoftware().CurrentUser.HasData)
    End Sub

    <Fact>
    Public Sub CampiObbligatoriNellOrdineDelModulo()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Obbligatori = {"txtIndirizzo", "txtCap", "txtCitta", "txtNazione", "txtMail"}
        Dim Attivi As New List(Of Object)
        Dim Passi As New List(Of Action) From {
            Sub()
                Compila(frm)
                For Each Nome In Obbligatori
                    ' A single space blanks each mandatory field, so text made only of blanks
                    ' counts as empty.
                    Campo(frm, Nome).Text = " "
                Next
            End Sub}
        For Each Nome In Obbligatori
            Passi.Add(Sub() Campo(frm, "btnInvia").PerformClick())
            Passi.Add(Sub()
                          Attivi.Add(frm.ActiveControl)
                          ' Filling the focused field with x lets the next click pass it and stop
                          ' at the following one.
                          frm.ActiveControl.Text = "x"
                      End Sub)
        Next
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing, Passi.ToArray)

        ' Texts 156, 157, 158, 106 and 110 come one per field in form order; a blank mail gives
        ' 110, the same text as a malformed one.
        Assert.Equal({156, 157, 158, 106, 110}.Select(Function(i) frm.ConfigurazioniSoftware.DescrizioniInLingua(i)), Messaggi)
        Assert.Equal(Obbligatori.Select(Function(Nome) Campo(frm, Nome)), Attivi)
    End Sub

    <Fact>
    Public Sub RichiestaInIngleseDiUnAzienda()
        Dim Cartella As String = Impostazioni("INGLESE")
        Dim frm = Nuovo()
        ' A fixed install date in FormatoData is set in memory before Invia, and the page is
        ' expected to carry it with a dash between its six parts.
        frm.ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione = "20260305070809"
        Esegui(frm, DialogResult.Yes, Cartella,
               Sub() Compila(frm, "txtRagioneSociale=Rossi & Figli", "txtPartitaIva=01234567890", "txtCodiceFiscaleAzienda=01234567890"),
               Sub() Campo(frm, "btnInvia").PerformClick())

        Dim Pagina As String = File.ReadAllText(Directory.GetFiles(Cartella, "*.html").Single)
        Assert.Contains("location.href='http://" & frm.ConfigurazioniSoftware.Constants.Site.WebUrl & "/Other/", Pagina)
        Assert.Contains("?RagioneSociale=Rossi%20%26%20Figli&", Pagina)
        ' With a company, CodiceFiscale is taken from the company field, not from the person's.
        Assert.Contains("&CodiceFiscale=01234567890&PartitaIVA=01234567890&", Pagina)
        Assert.Contains("=Prova%20%26%20Co&DataInstallazione=2026-03-05-07-08-09'", Pagina)
    End Sub

    <Fact>
    Public Sub UnFileCheNonSiPuoScrivereEDetto()
        Dim Cartella As String = Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Cursore As Cursor = Nothing
        ' The folder handed to Esegui is a subfolder the test never creates, so writing the page
        ' fails. After that failure two messages are expected, the last naming the path, and the
        ' cursor must be back to Default.
        Dim Messaggi = Esegui(frm, DialogResult.Yes, Path.Combine(Cartella, "manca"),
                              Sub() Compila(frm),
                              Sub() Campo(frm, "btnInvia").PerformClick(),
                              Sub() Cursore = frm.Cursor)

        Assert.Equal(2, Messaggi.Count)
        Assert.Contains("manca", Messaggi.Last)
        Assert.Same(Cursors.Default, Cursore)
    End Sub

    <Fact>
    Public Sub UnNuovoAvvioMostraIDatiSalvati()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Esegui(frm, DialogResult.No, Nothing,
               Sub() Compila(frm, "txtNazione=Svizzera"),
               Sub() Campo(frm, "btnInvia").PerformClick())
        Dim Riaperto = Nuovo()
        Esegui(Riaperto, DialogResult.OK, Nothing)

        Assert.Equal("Rossi", Campo(Riaperto, "txtCognome").Text)
        Assert.Equal("mario@rossi.example", Campo(Riaperto, "txtMail").Text)
        Assert.Equal("Svizzera", Campo(Riaperto, "txtNazione").Text)
        ' The install date from the first start survives, since an existing Utente.txt is read
        ' rather than replaced.
        Assert.Equal(frm.ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, Riaperto.ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione)
    End Sub

    <Fact>
    Public Sub RegistraSenzaDatiSalvatiNonFaNulla()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing,
                              Sub() Campo(frm, "txtRegistrazione").Text = "ABCDE12345",
                              Sub() Campo(frm, "btnRegistra").PerformClick())

        Assert.Empty(Messaggi)
        Assert.Equal("ABCDE12345", Campo(frm, "txtRegistrazione").Text)
    End Sub

    <Fact>
    Public Sub InIngleseTestiSenzaNazioneEGuidaInglese()
        Impostazioni("INGLESE")
        Dim frm = Nuovo()
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing, Sub() Premi(Campo(frm, "txtCognome"), "F1"))

        Assert.StartsWith("Registration (Version ", frm.Text)
        Assert.Equal("Surname", Campo(frm, "lblCognome").Text)
        ' In English the country starts empty and help uses Registration.html instead of
        ' Registrazione.html.
        Assert.Equal("", Campo(frm, "txtNazione").Text)
        Assert.EndsWith(Path.Combine("Help", "Registration.html"), Messaggi.Single)
    End Sub

    <Fact>
    Public Sub LaGrigliaNonSovrapponeIControlli()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Aree As New Dictionary(Of Control, Rectangle)
        Dim Misura As Action(Of Control) =
            Sub(Contenitore)
                For Each ctl As Control In Contenitore.Controls
                    ' Misura descends into panels and keeps every other control's bounds in screen
                    ' coordinates, so controls in different panels compare directly.
                    If TypeOf ctl Is FunzioniComuni.MyPanel Then Misura(ctl) Else Aree(ctl) = Contenitore.RectangleToScreen(ctl.Bounds)
                Next
            End Sub
        Esegui(frm, DialogResult.OK, Nothing, Sub() Misura(frm))

        For Each Uno In Aree
            ' Rectangle.IntersectsWith ignores shared edges, so controls that only touch pass and
            ' only overlaps fail.
            Assert.DoesNotContain(Aree, Function(Altro) Altro.Key IsNot Uno.Key AndAlso Altro.Value.IntersectsWith(Uno.Value))
        Next
        Dim Area As Func(Of String, Rectangle) = Function(Nome) Aree(CType(Campo(frm, Nome), Control))
        ' Columns must line up across panels. A control in a MyPanel is placed without the leading
        ' gap, which the panel's own Left must then match.
        Assert.Equal(Area("lblIndirizzo").Left, Area("lblCognome").Left)
        Assert.Equal(Area("txtIndirizzo").Left, Area("txtRagioneSociale").Left)
        ' The strict less-than relies on the gap DisponiRighe leaves after each row.
        Assert.True(Area("txtCognome").Bottom < Area("txtNome").Top)
        Assert.True(Area("txtCodiceFiscaleAzienda").Bottom < Area("txtIndirizzo").Top)
        Assert.Equal(Area("txtProvincia").Right, Area("btnAnnulla").Right)
        Assert.Equal({Area("btnAnnulla").Top, Area("btnAnnulla").Top}, {Area("btnInvia").Top, Area("btnRegistra").Top})
        Assert.True(Area("btnRegistra").Right < Area("btnInvia").Left AndAlso Area("btnInvia").Right < Area("btnAnnulla").Left)
    End Sub

    <Fact>
    Public Sub IlSitoEDisponibileSeRisponde()
        Dim Web As New FunzioniComuni.GestioneWeb
        Dim WebUrl As String = Nothing
        Sito(WebUrl)
        Assert.True(Web.WebSiteIsAvailable("http://" & WebUrl))
        ' A 404 still counts as available, since a WebException that carries a response returns
        ' True; the closed port from PortaChiusa raises one without a response.
        Sito(WebUrl, "404 Not Found")
        Assert.True(Web.WebSiteIsAvailable("http://" & WebUrl))
        Assert.False(Web.WebSiteIsAvailable("http://127.0.0.1:" & PortaChiusa()))
    End Sub

End Class
