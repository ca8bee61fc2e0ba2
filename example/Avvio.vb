''' <summary>
''' Does the host program's part and no more: it creates the configuration (from this program's
''' .config) and the licence check, hands them and the start form to a new Registrazione and runs
''' it.
''' </summary>
Module Avvio

    Sub Main()
        Dim Configurazione As New ConfigurazioniSoftware
        Dim frmRegistrazione As New Registrazione.Registrazione

        frmRegistrazione.ConfigurazioniSoftware = Configurazione
        frmRegistrazione.GestioneLicenza = New Licenza
        Configurazione.frmAvvio = frmRegistrazione

        Application.Run(frmRegistrazione)
    End Sub

End Module
