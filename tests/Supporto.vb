Imports System.Configuration
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Configurazioni

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the form as the example does, on a program .config of the test's own, and answers the
''' message boxes and the folder dialog that it opens.
''' </summary>
Module Supporto

    Private Const Privato As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Writes the settings into the running program's .config, with a new PercorsoFilesDB and
    ''' by default a WebUrl where nothing answers, and returns that folder.
    ''' </summary>
    Function Impostazioni(ByVal Lingua As String, Optional ByVal WebUrl As String = Nothing) As String
        Dim Cartella As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Dim Config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        With Config.AppSettings.Settings
            .Clear()
            .Add("LinguaUtente", Lingua)
            .Add("PercorsoFilesDB", Cartella)
            .Add("WebUrl", If(WebUrl, "127.0.0.1:" & PortaChiusa()))
            .Add("WebSupport", "support@localhost")
            .Add("NomeSoftware", "Prova & Co")
        End With
        Config.Save()
        ' Mono keeps the settings it has read: drop them so that the next read takes the file.
        Dim Sistema As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Sistema.GetType.GetField("cfg", Privato).SetValue(Sistema, Nothing)
        Return Cartella
    End Function

    ''' <summary>
    ''' A new form with what the example hands it.
    ''' </summary>
    Function Nuovo() As Registrazione.Registrazione
        Dim frm As New Registrazione.Registrazione
        frm.ConfigurazioniSoftware = New ConfigurazioniSoftware
        frm.GestioneLicenza = New Licenza
        frm.ConfigurazioniSoftware.frmAvvio = frm
        Return frm
    End Function

    ''' <summary>
    ''' A private control of the form (a WithEvents one is kept in _Nome).
    ''' </summary>
    Function Campo(ByVal frm As Registrazione.Registrazione, ByVal Nome As String) As Object
        Dim Tipo As Type = GetType(Registrazione.Registrazione)
        Return If(Tipo.GetField(Nome, Privato), Tipo.GetField("_" & Nome, Privato)).GetValue(frm)
    End Function

    ''' <summary>
    ''' Types into every field that Invia asks for, then into each "campo=valore" of Modifiche.
    ''' </summary>
    Sub Compila(ByVal frm As Registrazione.Registrazione, ByVal ParamArray Modifiche() As String)
        For Each Valore In {"txtCognome=Rossi", "txtNome=Mario", "txtCodiceFiscale=RSSMRA80A01H501U", "txtIndirizzo=Via Roma 1", "txtCap=00100", "txtCitta=Roma", "txtProvincia=RM", "txtNazione=Italia", "txtMail=mario@rossi.example"}.Concat(Modifiche)
            Campo(frm, Valore.Split("="c)(0)).Text = Valore.Split("="c)(1)
        Next
    End Sub

    ''' <summary>
    ''' Runs frm with Application.Run and does Passi one by one inside its message loop, then
    ''' closes it. Each message box is answered with Risposta, and the folder dialog with Cartella
    ''' and OK; the texts of the message boxes are returned. A timer does not tick inside its own
    ''' handler, so the answers come from a second one. The first step, and the one after a dialog,
    ''' waits a second, as a user would: on a busy machine Mono loses a click or key sent sooner. Mono
    ''' can also lose the end of the loop when the form's window goes first, so once the form is
    ''' disposed the loop is ended without it.
    ''' </summary>
    Function Esegui(ByVal frm As Form, ByVal Risposta As DialogResult, ByVal Cartella As String, ByVal ParamArray Passi() As Action) As List(Of String)
        Dim Messaggi As New List(Of String)
        Dim Prossimo As Integer = 0
        Dim Attesa As Integer = 5
        Dim Contesto As New ApplicationContext(frm)
        Dim Risponditore As New Timer With {.Interval = 100}, Esecutore As New Timer With {.Interval = 200}
        AddHandler Risponditore.Tick,
            Sub()
                Dim Dialogo As Form = Dialogo_Aperto()
                If Dialogo Is Nothing Then Return
                If Dialogo.GetType.Name = "MessageBoxForm" Then
                    Messaggi.Add(CStr(Dialogo.GetType.GetField("msgbox_text", Privato).GetValue(Dialogo)))
                    Dialogo.DialogResult = Risposta
                Else
                    GetType(Form).Assembly.GetType("System.Windows.Forms.CommonDialog+DialogForm").GetField("owner", Privato).GetValue(Dialogo).SelectedPath = Cartella
                    Dialogo.DialogResult = DialogResult.OK
                End If
            End Sub
        AddHandler Esecutore.Tick,
            Sub()
                If Dialogo_Aperto() IsNot Nothing Then
                    Attesa = 5
                    Return
                ElseIf Attesa > 0 Then
                    Attesa -= 1
                    Return
                End If
                Prossimo += 1
                If Prossimo <= Passi.Length Then
                    Passi(Prossimo - 1)()
                ElseIf Not frm.IsDisposed Then
                    frm.Close()
                Else
                    Contesto.MainForm = Nothing
                    Contesto.ExitThread()
                End If
            End Sub
        Risponditore.Start()
        Esecutore.Start()
        Application.Run(Contesto)
        Risponditore.Dispose()
        Esecutore.Dispose()
        Return Messaggi
    End Function

    Private Function Dialogo_Aperto() As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal)
    End Function

    ''' <summary>
    ''' Gives ctl the keyboard and presses Tasto, as a user does.
    ''' </summary>
    Sub Premi(ByVal ctl As Control, ByVal Tasto As String)
        Process.Start("xdotool", "windowfocus --sync " & ctl.FindForm.Handle.ToString).WaitForExit()
        ctl.Focus()
        Process.Start("xdotool", "key " & Tasto).WaitForExit()
    End Sub

    ''' <summary>
    ''' Clicks the screen at Punto of ctl, as a user does.
    ''' </summary>
    Sub Clicca(ByVal ctl As Control, ByVal Punto As Point)
        Punto = ctl.PointToScreen(Punto)
        Process.Start("xdotool", "mousemove --sync " & Punto.X & " " & Punto.Y & " click 1").WaitForExit()
    End Sub

    ''' <summary>
    ''' A site on this machine that answers one request with Stato; WebUrl is set to its address
    ''' and the request line it got is returned.
    ''' </summary>
    Function Sito(ByRef WebUrl As String, Optional ByVal Stato As String = "200 OK") As Task(Of String)
        Dim Server As New TcpListener(IPAddress.Loopback, 0)
        Server.Start()
        WebUrl = "127.0.0.1:" & CType(Server.LocalEndpoint, IPEndPoint).Port
        Return Task.Run(
            Function()
                Using Client As TcpClient = Server.AcceptTcpClient, Flusso As NetworkStream = Client.GetStream
                    Dim Riga As String = New StreamReader(Flusso).ReadLine
                    Dim Risposta As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & Stato & vbCrLf & vbCrLf)
                    Flusso.Write(Risposta, 0, Risposta.Length)
                    Server.Stop()
                    Return Riga
                End Using
            End Function)
    End Function

    ''' <summary>
    ''' A port of this machine where nothing listens.
    ''' </summary>
    Function PortaChiusa() As Integer
        Dim Server As New TcpListener(IPAddress.Loopback, 0)
        Server.Start()
        PortaChiusa = CType(Server.LocalEndpoint, IPEndPoint).Port
        Server.Stop()
    End Function

End Module
