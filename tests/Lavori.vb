' Runs the registration form as the example does, one test per job. Each test writes the settings
' with Impostazioni, builds a form with Nuovo, and hands Esegui a DialogResult, a folder or
' Nothing, and the steps to run on the shown form; Esegui returns the message texts shown. Saved
' data is checked through a new ConfigurazioniSoftware, whose Utente rereads Utente.txt.
Imports Configurazioni

''' <summary>
''' One test for each job of the form, run as the example runs it.
''' </summary>
Public Class Lavori

    <Fact>
    Public Sub ApreIlModuloConITestiInLingua()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Esegui(frm, DialogResult.OK, Nothing)

        ' The version comes from the configuration itself, which reads it from the entry assembly,
        ' so no number is fixed here.
        Assert.Equal("Registrazione (Versione " & frm.ConfigurazioniSoftware.Constants.Application.Versione & ")", frm.Text)
        Assert.Equal("Cognome", Campo(frm, "lblCognome").Text)
        Assert.Equal("Invia i dati del richiedente", Campo(frm, "btnInvia").Text)
        Assert.Equal("Guida (F1)", Campo(frm, "tlbBtnHelp").ToolTipText)
        Assert.Equal("Italia", Campo(frm, "txtNazione").Text)
    End Sub

    <Fact>
    Public Sub InvioPassaAlCampoSuccessivo()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        ' The focus is read in a step of its own, after the Return key has been handled.
        Dim Attivo As Control = Nothing
        Esegui(frm, DialogResult.OK, Nothing,
               Sub() Premi(Campo(frm, "txtCognome"), "Return"),
               Sub() Attivo = frm.ActiveControl)

        Assert.Same(Campo(frm, "txtNome"), Attivo)
    End Sub

    <Fact>
    Public Sub InviaSalvaIDatiEInterrogaIlSito()
        Dim WebUrl As String = Nothing
        ' Sito fills WebUrl with the host and port it answers on, without a scheme, and its Result
        ' is the request it received.
        Dim Richiesta = Sito(WebUrl)
        Impostazioni("ITALIANO", WebUrl)
        Dim frm = Nuovo()
        Esegui(frm, DialogResult.No, Nothing,
               Sub() Compila(frm),
               Sub() Campo(frm, "btnInvia").PerformClick())

        Assert.StartsWith("HEAD / ", Richiesta.Result)
        ' A fresh configuration rereads the file, so these values prove that Write reached disk;
        ' Richieste, never filled, is saved empty after '=' and read back as an empty string.
        With New ConfigurazioniSoftware().CurrentUser
            Assert.True(.HasData)
            Assert.Equal("Rossi", .cognome)
            Assert.Equal("Via Roma 1", .indirizzo)
            Assert.Equal("", .Richieste)
        End With
    End Sub

    <Fact>
    Public Sub SenzaSitoSalvaLaRichiestaInUnFile()
        Dim Cartella As String = Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Messaggi = Esegui(frm, DialogResult.Yes, Cartella,
                              Sub() Compila(frm),
                              Sub() Campo(frm, "btnInvia").PerformClick())

        Dim Testi = frm.ConfigurazioniSoftware
        Assert.Equal({Testi.DescrizioniInLingua(154) & Environment.NewLine & Testi.DescrizioniInLingua(155)}, Messaggi)
        Dim Pagina As String = File.ReadAllText(Directory.GetFiles(Cartella, "*.html").Single)
        Assert.Contains("location.href='http://" & Testi.Constants.Site.WebUrl & "/it/Other/", Pagina)
        ' Surname and name are joined by ' - ' into RagioneSociale; spaces become %20, @ becomes
        ' %40, and PartitaIVA is empty for a private person.
        Assert.Contains("?RagioneSociale=Rossi%20-%20Mario&Indirizzo=Via%20Roma%201&CAP=00100&Comune=Roma&Provincia=RM&CodiceFiscale=RSSMRA80A01H501U&PartitaIVA=&Email=mario%40rossi.example&", Pagina)
    End Sub

    <Fact>
    Public Sub RegistraRifiutaLaChiave()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Chiave = Campo(frm, "txtRegistrazione"), Attivo As Control = Nothing
        Dim Messaggi = Esegui(frm, DialogResult.No, Nothing,
                              Sub() Compila(frm),
                              Sub() Campo(frm, "btnInvia").PerformClick(),
                              Sub() Chiave.Text = "ABCDE12345",
                              Sub() Campo(frm, "btnRegistra").PerformClick(),
                              Sub() Attivo = frm.ActiveControl)

        ' Licenza.TestaLicenza refuses every key, so the last message is text 113 and the key box
        ' is cleared and focused again.
        Assert.Equal(frm.ConfigurazioniSoftware.DescrizioniInLingua(113), Messaggi.Last)
        Assert.Equal("", Chiave.Text)
        Assert.Same(Chiave, Attivo)
        Assert.False(frm.ConfigurazioniSoftware.CurrentUser.IsLicensed)
        Assert.Equal("", frm.ConfigurazioniSoftware.CurrentUser.License.RegistrationKey)
    End Sub

    <Fact>
    Public Sub GuidaDalPulsanteEDalTastoF1()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing,
                              Sub() Clicca(Campo(frm, "tlbStandard"), New Point(10, 10)),
                              Sub() Premi(Campo(frm, "txtCognome"), "F1"))

        Dim Pagina As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Help", "Registrazione.html")
        ' Help_Avvia's message ends with the page path on its own line; splitting on line feed
        ' works with Environment.NewLine on any platform.
        Assert.Equal({Pagina, Pagina}, Messaggi.Select(Function(m) m.Split(CChar(vbLf)).Last))
    End Sub

    <Fact>
    Public Sub CollegamentiAlSitoEAlSupporto()
        Impostazioni("ITALIANO", "127.0.0.1:1")
        Dim frm = Nuovo()
        Dim Messaggi = Esegui(frm, DialogResult.OK, Nothing,
                              Sub() Clicca(Campo(frm, "txtSito"), New Point(10, 10)),
                              Sub() Clicca(Campo(frm, "txtSupport"), New Point(10, 10)))

        Dim Connessione As String = frm.ConfigurazioniSoftware.DescrizioniInLingua(frm.ConfigurazioniSoftware.Constants.Messages.Connessione) & Environment.NewLine
        ' MyLinkLabel shows its message only when opening fails; the site address, kept without a
        ' scheme, gains /it/ in Italian.
        Assert.Equal({Connessione & "127.0.0.1:1/it/", Connessione & "support@localhost"}, Messaggi)
    End Sub

    <Fact>
    Public Sub AnnullaChiudeSenzaSalvare()
        Impostazioni("ITALIANO")
        Dim frm = Nuovo()
        Dim Chiuso As Boolean
        Esegui(frm, DialogResult.OK, Nothing,
               Sub() Compila(frm),
               Sub()
                   Campo(frm, "btnAnnulla").PerformClick()
                   Chiuso = frm.IsDisposed
               End Sub)

        Assert.True(Chiuso)
        ' The first start saved HasData as False, so a fresh read that still finds False means
        ' cancelling never called Write.
        Assert.False(New ConfigurazioniSoftware().CurrentUser.HasData)
    End Sub

End Class
