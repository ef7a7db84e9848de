Imports Newtonsoft.Json.Linq

''' <summary>
''' The record card in a tab of the main window (FMain.AggiungiDettaglioSchema), laid out by a schema
''' of so_schemes (GGUIDSchema): the schema's items {NC, LAB, ...} name the fields shown, in order,
''' with their labels; a schema that names no field shows them all. Lookups, trees, checks and
''' document states get controls of their own here.
''' </summary>
Friend Class CDettaglio

    Private _GGUIDSchema As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Setting the schema of a card already built lays it out again.</summary>
    Public Property GGUIDSchema As String
        Get
            Return _GGUIDSchema
        End Get
        Set(value As String)
            _GGUIDSchema = If(value, "")
            If Not IsNothing(TabellaDB) Then TabellaDB = TabellaDB
        End Set
    End Property

    Protected Overrides Function ControlloSeparato(Tipo As CDati.TipoCampo) As Boolean
        Return MyBase.ControlloSeparato(Tipo) OrElse Tipo = CDati.TipoCampo.SottoTabella OrElse Tipo = CDati.TipoCampo.Albero OrElse Tipo = CDati.TipoCampo.Check OrElse Tipo = CDati.TipoCampo.StatoDocumento
    End Function

    Protected Overrides Function CampiVisibili() As List(Of KeyValuePair(Of String, String))
        Dim Tutti = MyBase.CampiVisibili()
        If _GGUIDSchema = "" Then Return Tutti
        Dim Righe As DataTable = MMain.NT.Sistema.Tabella("SELECT schemetable FROM so_schemes WHERE gguid='" & MMain.NT.CONVAP(_GGUIDSchema) & "'")
        If Righe.Rows.Count = 0 OrElse IsDBNull(Righe.Rows(0)("schemetable")) OrElse CStr(Righe.Rows(0)("schemetable")) = "" Then Return Tutti
        Dim Schema As JArray = Newtonsoft.Json.JsonConvert.DeserializeObject(Of JArray)(CStr(Righe.Rows(0)("schemetable")))
        Dim Lista As New List(Of KeyValuePair(Of String, String))
        For Each Voce As JObject In Schema.OfType(Of JObject)
            Dim Nome As String = MMain.NT.NPAR(If(Voce("NC"), "").ToString)
            If Tutti.Any(Function(C) C.Key = Nome) AndAlso Not Lista.Any(Function(C) C.Key = Nome) Then Lista.Add(New KeyValuePair(Of String, String)(Nome, If(Voce("LAB"), "").ToString))
        Next
        Return If(Lista.Count = 0, Tutti, Lista)
    End Function

End Class
