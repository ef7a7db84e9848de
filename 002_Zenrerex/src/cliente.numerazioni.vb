Partial Friend Class CDati
    ''' <summary>
    ''' Restituisce una stringa contenente il valore attuale del contatore specificato
    ''' </summary>
    ''' <param name="Sistema">Classe Sistema Valida</param>
    ''' <param name="GGUIDContatore">Stringa contenente il GGUID del record della tabella so_counters da utilizzare</param>
    ''' <param name="ValoreNumerico">Parametro che conterrà il valore numerico del contatore</param>
    ''' <returns>stringa contenente il valore attuale del contatore</returns>
    Public Function ValoreAttualeContatore(Sistema As Zenrerex.CSistema, GGUIDContatore As String, ByRef ValoreNumerico As Single) As String
        Dim DataRowContatore As DataTable
        ' Single quotes are doubled so the GGUID stays inside the SQL string literal.
        DataRowContatore = Sistema.Tabella("SELECT [countervalue],countermask FROM so_counters WHERE gguid='" & Replace(GGUIDContatore, "'", "''") & "'")
        ' A missing counter gives "0" and a numeric value of 0.
        If DataRowContatore.Rows.Count = 0 Then
            ValoreNumerico = 0
            Return "0"
        Else
            ValoreNumerico = DataRowContatore.Rows(0)("countervalue")
            If DataRowContatore.Rows(0)("countermask") = "" And DataRowContatore.Rows(0)("countermask") <> "*" Then
                Return ValoreNumerico.ToString()
            Else
                Return Me.FormattaMascheraContatore(ValoreNumerico, DataRowContatore.Rows(0)("countermask"))
            End If
        End If
    End Function


    ''' <summary>
    ''' Compone il testo secondo la maschera specificata
    ''' </summary>
    ''' <param name="ValoreContatore">Valore numerico</param>
    ''' <param name="Maschera">Maschera dei contatori</param>
    ''' <returns>Stringa risultato</returns>
    Public Function FormattaMascheraContatore(ValoreContatore As Single, Maschera As String) As String
        If Maschera.Contains("*") = False Then
            ' With no asterisk, the rounded value goes before the mask text: 7 with "/A" gives
            ' "7/A".
            Return Format(ValoreContatore, "0") & Maschera
        End If
        Dim FormatCodice As String = ""
        Dim MaskCodice As String = ""
        Dim TrovatoLineare As Boolean = False

        Dim i, k As Integer
        k = Maschera.Length
        For i = 1 To k
            ' Asterisks after the first run stay as literal text, because the flag stops
            ' collecting them.
            If Mid(Maschera, i, 1) = "*" And TrovatoLineare = False Then
                FormatCodice = FormatCodice & "0"
                MaskCodice = MaskCodice & "*"
            ElseIf MaskCodice <> "" And TrovatoLineare = False Then
                TrovatoLineare = True
            End If
        Next

        Return Replace(Maschera, MaskCodice, Format(ValoreContatore, FormatCodice), 1, 1)

    End Function

    ''' <summary>
    ''' Restituisce una stringa contenente il valore successivo del contatore specificato
    ''' </summary>
    ''' <param name="Sistema">Classe Sistema Valida</param>
    ''' <param name="GGUIDContatore">Stringa contenente il GGUID del record della tabella so_counters da utilizzare</param>
    ''' <param name="ValoreNumerico">Parametro che conterrà il valore numerico del contatore</param>
    ''' <returns>stringa contenente il valore successivo del contatore</returns>
    Public Function ValoreNuovoContatore(Sistema As Zenrerex.CSistema, GGUIDContatore As String, ByRef ValoreNumerico As Single) As String
        Dim DataRowContatore As DataTable
        DataRowContatore = Sistema.Tabella("SELECT [countervalue],countermask FROM so_counters WHERE gguid='" & Replace(GGUIDContatore, "'", "''") & "'")
        If DataRowContatore.Rows.Count = 0 Then
            ValoreNumerico = 0
            Return "0"
        Else
            ' This only reads the next value; the stored counter is not changed here.
            ValoreNumerico = DataRowContatore.Rows(0)("countervalue") + 1
            If DataRowContatore.Rows(0)("countermask") = "" And DataRowContatore.Rows(0)("countermask") <> "*" Then
                Return ValoreNumerico.ToString()
            Else
                Return Me.FormattaMascheraContatore(ValoreNumerico, DataRowContatore.Rows(0)("countermask"))
            End If
        End If
    End Function

End Class
