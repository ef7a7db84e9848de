''' <summary>
''' The welcome box. Here the kind of action of its buttons, which CSistema keeps per button and
''' stores as a number (ABWE, ABWE2), in the order of the action names of CDati.ElencoAzioniBenvenuto,
''' and what each action does.
''' </summary>
Partial Friend Class CBoxBenvenuto
    Public Enum TipoAzione
        Nessuna = 0
        ApriOpzioni = 1
        NuovaScheda = 2
        ApriLink = 3
        ApriLinkInterno = 4
        AggiungiTemplate = 5
        ApriTuoiDati = 6
        PassaAlCloud = 7
    End Enum

    ''' <summary>
    ''' Does a welcome button's action: the options; a new card of the table named by Parametro; the
    ''' link (Parametro, else Link) in the browser, or in the program's own web window; a package
    ''' installed from a file; the user's online page; the move to the cloud.
    ''' </summary>
    Public Shared Sub EseguiAzione(Azione As TipoAzione, Parametro As String, Link As String)
        If IsNothing(FM) Then Exit Sub
        Dim Indirizzo As String = If(Parametro <> "", Parametro, Link)
        Select Case Azione
            Case TipoAzione.ApriOpzioni
                FM.ApriOpzioni()
            Case TipoAzione.NuovaScheda
                For Each Modulo As CDati.CModulo In FM.Moduli
                    If Not Modulo.Eliminato AndAlso Modulo.NomeTabella <> "" AndAlso LCase(Modulo.NomeTabella) = LCase(Parametro) Then
                        FM.AggiungiDettaglio(Nothing, "", Modulo, FM.ContenitoreTAB.SelectedTabPage, Nothing, Errore)
                        If Errore.CodiceErrore <> "E000" Then FM.VisualizzaErrore(Errore.MessaggioErrore)
                        Exit For
                    End If
                Next
            Case TipoAzione.ApriLink
                If Indirizzo <> "" Then Process.Start(Indirizzo)
            Case TipoAzione.ApriLinkInterno
                If Indirizzo <> "" Then
                    Dim Finestra As New FWeb
                    Finestra.WebBrowser1.Navigate(Indirizzo)
                    Finestra.Show()
                End If
            Case TipoAzione.AggiungiTemplate
                FM.PremoBottonePOP(Nothing, New DevExpress.XtraBars.ItemClickEventArgs(New DevExpress.XtraBars.BarButtonItem With {.Tag = New Object() {"INSTALLAPACCHETTO"}}, Nothing))
            Case TipoAzione.ApriTuoiDati
                FM.ApriMyIxrirex()
            Case TipoAzione.PassaAlCloud
                FM.UpgradeCloud()
        End Select
    End Sub
End Class
