Imports Newtonsoft.Json.Linq

''' <summary>
''' The drop-down of a sub-table row in a report's filter table (CLUA.FilterTable.addsubtablerow): it
''' lists the rows of the table Campo.Parametri("ntab") that meet the SQL condition
''' Campo.Parametri("cond"). A double click picks one: it becomes RigaSelezionata, the filter row
''' shows it through Abbinamento (the table's title layout), and Valore becomes the condition
''' Espressione followed by its gguid and a closing quote.
''' </summary>
Friend Class CBoxSTReport

    Public Riga As DevExpress.XtraVerticalGrid.Rows.EditorRow = Nothing
    Public Contenitore As ToolStripDropDown = Nothing
    Public RigaSelezionata As DataRow = Nothing
    Public Abbinamento As String = ""
    Public Valore As String = ""
    Public Espressione As String = "gguid='"
    Private _Campo As CDati.CCampo

    Public Sub New()
        InitializeComponent()
        Griglia.LookAndFeel.SkinName = MMain.SkinTabella
    End Sub

    ''' <summary>Setting the field reads the rows of its table.</summary>
    Public Property Campo As CDati.CCampo
        Get
            Return _Campo
        End Get
        Set(value As CDati.CCampo)
            _Campo = value
            Dim NomeTabella As String = If(value.Parametri.ContainsKey("ntab"), CStr(value.Parametri("ntab")), "")
            Dim Condizione As String = If(value.Parametri.ContainsKey("cond"), CStr(If(value.Parametri("cond"), "")), "")
            Dim TDB As CDati.CTabellaDB = If(NomeTabella = "", Nothing, DB.CreaCTabellaDB(NT.Sistema, NomeTabella))
            If IsNothing(TDB) Then
                Griglia.DataSource = New DataTable
                Exit Property
            End If
            If Not DB.GeneraGrigliaDati(NT.Sistema, NomeTabella, VistaGriglia, False, Errore) Then FM.VisualizzaErrore(Errore.MessaggioErrore)
            Griglia.DataSource = NT.Sistema.Tabella("SELECT * FROM " & NomeTabella & " WHERE eli=0 AND arc=0" & If(Trim(Condizione) = "", "", " AND (" & Condizione & ")") & " ORDER BY ind")
            If TDB.Parametri.ContainsKey("list_layout") Then Abbinamento = If(CType(TDB.Parametri("list_layout"), JObject)("title"), "").ToString
            If Abbinamento = "" AndAlso TDB.ListaCampi.Count > 0 Then Abbinamento = "[" & TDB.ListaCampi(0) & "]"
        End Set
    End Property

    Private Sub VistaGriglia_DoubleClick(sender As Object, e As EventArgs) Handles VistaGriglia.DoubleClick
        Dim R As DataRow = VistaGriglia.GetDataRow(VistaGriglia.FocusedRowHandle)
        If IsNothing(R) Then Exit Sub
        RigaSelezionata = R
        Riga.Properties.Value = DB.CreaAbbinamenti(NT.Sistema, R, Abbinamento)
        Valore = Espressione & R("gguid") & "'"
        Contenitore?.Close()
    End Sub

End Class
