Imports DevExpress.XtraEditors

' The program's start (MMain.Main): the first-run wizard, the login and the main window.
Public Class AvvioTests

    ''' <summary>
    ''' Answers for a first start, one action per form type: FStart is filled and confirmed,
    ''' FVendita is closed, and FMain runs the optional check and is then closed.
    ''' </summary>
    Friend Shared Function PrimaInstallazione(Optional ByVal VerificaFMain As Action(Of FMain) = Nothing) As Dictionary(Of Type, Action(Of Form))
        Return New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(FStart), Sub(f)
                                  Dim F1 = CType(f, FStart)
                                  ' The assertions below show what the fields become: TextEdit1
                                  ' becomes NT.AccountAttuale ("negozio"), TextEdit2 becomes
                                  ' NT.Sistema.Etichetta and TextEdit3 becomes
                                  ' NT.Sistema.NomeUtente.
                                  F1.TextEdit1.Text = "negozio"
                                  F1.TextEdit2.Text = "Vendite"
                                  F1.TextEdit3.Text = "mario"
                                  F1.TextEdit4.Text = "segreta"
                                  ' The same password goes in twice, as the two fields hold a
                                  ' password and its repetition.
                                  F1.TextEdit5.Text = "segreta"
                                  F1.SimpleButton1.PerformClick()
                              End Sub},
            {GetType(FVendita), Sub(f) f.Close()},
            {GetType(FMain), Sub(f)
                                 ' The check runs before Close, so it sees the open window and the
                                 ' state the start has set.
                                 If VerificaFMain IsNot Nothing Then VerificaFMain(CType(f, FMain))
                                 f.Close()
                             End Sub}}
    End Function

    <Fact>
    Public Sub FirstRunCreatesAccountAndDatabaseAndOpensIt()
        Azzera()
        ' The value starts at -1, so Menu > 0 also fails when the FMain check never ran.
        Dim Menu As Integer = -1
        Esegui(PrimaInstallazione(Sub(fm)
                                      Assert.Equal("Vendite", NT.Sistema.Etichetta)
                                      Assert.Equal("mario", NT.Sistema.NomeUtente)
                                      Assert.Equal("negozio", NT.AccountAttuale)
                                      Menu = fm.AccordionControl1.Elements.Count
                                  End Sub))
        Assert.True(Menu > 0)
        Assert.True(File.Exists(NT.Sistema.PercorsoDataBase))
        ' The account is in MCP.mdb.
        Assert.True(NT.CaricaSettaggiMCP(NT.CNMCP, Errore).ContainsKey("negozio"))
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAndOpensWithTheRightOne()
        Azzera()
        Esegui(PrimaInstallazione())
        ' The globals are cleared after the first run, so the second start has NT.Sistema unset,
        ' which the failed login then asserts is still Nothing.
        Azzera_Globali()
        Dim Rifiutato As String = Nothing
        Dim Aperto As Boolean = False
        Esegui(New Dictionary(Of Type, Action(Of Form)) From {
            {GetType(FSplash), Sub(f)
                                   Dim S = CType(f, FSplash)
                                   S.TextEdit1.Text = "mario"
                                   S.TextEdit2.Text = "sbagliata"
                                   ' A wrong password must leave NT.Sistema Nothing; the label's
                                   ' text is kept for comparison with the translated
                                   ' WRONGUSERPASSWORD message.
                                   Assert.False(S.Accedi())
                                   Assert.Null(NT.Sistema)
                                   Rifiutato = S.LabelControl6.Text
                                   S.TextEdit2.Text = "segreta"
                                   Assert.True(S.Accedi())
                               End Sub},
            {GetType(FMain), Sub(f)
                                 ' Aperto is True only if FMain opens with a system whose user is
                                 ' mario.
                                 Aperto = NT.Sistema IsNot Nothing AndAlso NT.Sistema.NomeUtente = "mario"
                                 f.Close()
                             End Sub}})
        Assert.Equal(NT.TR("WRONGUSERPASSWORD"), Rifiutato)
        Assert.True(Aperto)
    End Sub

End Class
