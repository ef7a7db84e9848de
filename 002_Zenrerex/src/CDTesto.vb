''' <summary>
''' A text file (PATH, Percorso) shown and edited in MemoEdit1; the dashboard writes the text back to
''' the file when it saves the layout.
''' </summary>
Partial Friend Class CDTesto

    Private Caricato As Boolean

    Public Overrides ReadOnly Property TipoWidget As CDashBoard.TipoWidget
        Get
            Return CDashBoard.TipoWidget.Testo
        End Get
    End Property

    Public Property Percorso As String
        Get
            Return Testo("PATH")
        End Get
        Set(value As String)
            Parametri("PATH") = value
            Caricato = False
        End Set
    End Property

    ''' <summary>The file is read once; later refreshes keep what is being typed.</summary>
    Public Overrides Sub AggiornaDati(NomeTabella As String)
        If Caricato Then Exit Sub
        LabelControl1.Text = If(Percorso = "", "", System.IO.Path.GetFileName(Percorso))
        MemoEdit1.Text = If(System.IO.File.Exists(Percorso), System.IO.File.ReadAllText(Percorso), "")
        Caricato = True
    End Sub

    ''' <summary>Another file is chosen; the text goes back to the old one first.</summary>
    Public Overrides Sub ImpostaParametri()
        Dim OD As New OpenFileDialog With {.Filter = NT.TR("FILETYPETXT"), .CheckFileExists = False, .Title = NT.TR("SELECTFILENAME")}
        If OD.ShowDialog <> DialogResult.OK OrElse OD.FileName = "" Then Exit Sub
        If Percorso <> "" Then System.IO.File.WriteAllText(Percorso, MemoEdit1.Text)
        Percorso = OD.FileName
        AggiornaDati("")
    End Sub
End Class
