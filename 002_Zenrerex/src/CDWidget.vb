Imports System.Data.OleDb
Imports Newtonsoft.Json.Linq

''' <summary>
''' What the dashboard widgets share (CDPulsanti keeps its own copy): a white frame with a title
''' bar (LabelControl1) whose gear opens the dashboard's widget menu, Panel1 for the content, the
''' IWidget members, and the settings and records a widget shows. Parametri keys: TITLE; TABLE;
''' GROUP, the field the records are grouped by; FIELD, the numeric field summed (empty: the
''' records are counted); DATEFIELD and PERIOD (a CDati.TipoPeriodo, -1 or missing for all
''' records), the period the date must fall in; GOAL.
''' </summary>
Friend Class CDWidget
    Inherits UserControl
    Implements IWidget

    Friend ReadOnly PanelControl1 As New DevExpress.XtraEditors.PanelControl With {.Dock = DockStyle.Fill, .Margin = New Padding(0), .BackColor = Color.White}
    Friend ReadOnly Panel1 As New Panel With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
    Friend ReadOnly LabelControl1 As New DevExpress.XtraEditors.LabelControl With {.Dock = DockStyle.Fill, .Font = New Font("Calibri", 12), .TextAlign = ContentAlignment.MiddleLeft}
    Friend WithEvents PictureBox1 As New PictureBox With {.Dock = DockStyle.Right, .Width = 20, .SizeMode = PictureBoxSizeMode.Zoom, .Image = My.Resources.Resources.equipment32, .Cursor = Cursors.Hand}

    Public Sub New()
        Dim Testata As New Panel With {.Dock = DockStyle.Top, .Height = 22}
        Testata.Controls.Add(LabelControl1)
        Testata.Controls.Add(PictureBox1)
        ' Panel1 first: a Fill control is laid out after the bars added after it.
        PanelControl1.Controls.Add(Panel1)
        PanelControl1.Controls.Add(Testata)
        Controls.Add(PanelControl1)
        Size = New Size(501, 384)
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles PictureBox1.Click
        MMain.FM.ResettaPopMenu()
        Padre.CreaMenuWidget(Me, DirectCast(Me.Tag, Panel))
    End Sub

#Region "IWidget"
    Public Property TagC As Object Implements IWidget.TagC
        Get
            Return MyBase.Tag
        End Get
        Set(value As Object)
            MyBase.Tag = value
        End Set
    End Property
    Public Property DockC As DockStyle Implements IWidget.DockC
        Get
            Return MyBase.Dock
        End Get
        Set(value As DockStyle)
            MyBase.Dock = value
        End Set
    End Property
    Public Property Padre As CDashBoard Implements IWidget.Padre
    Public Property NomeWidget As String = MMain.NT.TR("NOTHINGA") Implements IWidget.NomeWidget
    Public Property Parametri As JObject = New JObject Implements IWidget.Parametri
    Public Overridable ReadOnly Property TipoWidget As CDashBoard.TipoWidget Implements IWidget.TipoWidget
        Get
            Return CDashBoard.TipoWidget.Nessuno
        End Get
    End Property
    Public Overridable Sub ImpostaParametri() Implements IWidget.ImpostaParametri
    End Sub
    Public Overridable Sub AggiornaDati(NomeTabella As String) Implements IWidget.AggiornaDati
    End Sub
#End Region

#Region "Parametri"
    Protected Function Testo(Chiave As String) As String
        Dim V As JToken = Parametri(Chiave)
        Return If(IsNothing(V), "", V.ToString)
    End Function
    Protected Function Numero(Chiave As String, Predefinito As Double) As Double
        Dim V As JToken = Parametri(Chiave)
        If IsNothing(V) OrElse V.Type = JTokenType.Null Then Return Predefinito
        Return CDbl(V)
    End Function

    ''' <summary>A refresh for NomeTabella concerns the widget: "" stands for every table.</summary>
    Protected Function DaAggiornare(NomeTabella As String) As Boolean
        Return NomeTabella = "" OrElse LCase(NomeTabella) = LCase(Testo("TABLE"))
    End Function

    ''' <summary>
    ''' The settings (FSceltaSuVGriglia): the title and, with ConTabella, the table, with the rows of
    ''' Chiavi that need no table (PERIOD, GOAL); then the rows of Chiavi among the table's fields
    ''' (GROUP, FIELD, DATEFIELD). Closing either with X changes nothing. True when saved.
    ''' </summary>
    Protected Function ImpostaOrigine(ConTabella As Boolean, ParamArray Chiavi() As String) As Boolean
        Dim F As New FSceltaSuVGriglia With {.Text = NT.TR("PARAMWIDGET")}
        F.AggiungiRiga(NT.TR("DESCRIPTION"), "TITLE", FSceltaSuVGriglia.TipoRiga.Testo, Testo("TITLE"))
        If ConTabella Then
            Dim Tabelle As New List(Of String)
            For Each K As String In NT.Sistema.ElencoTabelle.Keys
                If NT.SuperU OrElse (LCase(Mid(K, 1, 3)) <> "so_" AndAlso LCase(Mid(K, 1, 3)) <> "lo_") Then Tabelle.Add(K)
            Next
            Tabelle.Sort()
            F.AggiungiRigaElenco(NT.TR("TABLE"), "TABLE", Tabelle)
            F.Valore("TABLE") = Testo("TABLE")
        End If
        Dim Periodi As Dictionary(Of String, Object()) = DB.ElencoPeriodi()
        If Chiavi.Contains("PERIOD") Then
            Dim Elenco As New List(Of String) From {NT.TR("TOTALFORCE")}
            Elenco.AddRange(Periodi.Keys)
            F.AggiungiRigaElenco(NT.TR("DATE"), "PERIOD", Elenco)
            F.Valore("PERIOD") = NT.TR("TOTALFORCE")
            For Each K As String In Periodi.Keys
                If CInt(Periodi(K)(0)) = Numero("PERIOD", -1) Then F.Valore("PERIOD") = K
            Next
        End If
        If Chiavi.Contains("GOAL") Then F.AggiungiRiga(NT.TR("VALUEGOAL"), "GOAL", FSceltaSuVGriglia.TipoRiga.NumeroInteroSegno, CInt(Numero("GOAL", 100)))
        F.Height = 110 + 25 * (2 + Chiavi.Length)
        F.ShowDialog()
        If F.ChiusoConX Then Return False

        Dim Nuovi As New JObject
        Nuovi("TITLE") = If(F.Valore("TITLE"), "").ToString
        If Chiavi.Contains("PERIOD") Then
            Dim P As String = If(F.Valore("PERIOD"), "").ToString
            Nuovi("PERIOD") = If(Periodi.ContainsKey(P), CInt(Periodi(P)(0)), -1)
        End If
        If Chiavi.Contains("GOAL") Then Nuovi("GOAL") = CDbl(If(F.Valore("GOAL"), 0))
        If ConTabella Then
            Dim T As CDati.CTabellaDB = DB.CreaCTabellaDB(NT.Sistema, If(F.Valore("TABLE"), "").ToString)
            If IsNothing(T) Then Return False
            Nuovi("TABLE") = T.NomeTabella
            ' Each field by its label, made unique with the name where two labels are alike.
            Dim Nomi As New Dictionary(Of String, String)
            For Each N As String In T.ListaCampi
                Dim E As String = If(T.Campi(N).EtichettaCampo <> "", T.Campi(N).EtichettaCampo, N)
                If Nomi.ContainsKey(E) Then E &= " [" & N & "]"
                Nomi(E) = N
            Next
            Dim F2 As New FSceltaSuVGriglia With {.Text = NT.TR("PARAMWIDGET") & " - " & T.EtichettaTabella}
            Dim Righe As New List(Of String)
            For Each K As String In {"GROUP", "FIELD", "DATEFIELD"}
                If Not Chiavi.Contains(K) Then Continue For
                Dim Elenco As New List(Of String)
                If K = "FIELD" Then Elenco.Add(NT.TR("NUMBERREC"))
                If K = "DATEFIELD" Then Elenco.Add(NT.TR("NOTHINGA"))
                For Each E As String In Nomi.Keys
                    Select Case T.Campi(Nomi(E)).TipoCampo
                        Case CDati.TipoCampo.NumeroIntero, CDati.TipoCampo.NumeroVirgola, CDati.TipoCampo.Valuta, CDati.TipoCampo.Percentuale, CDati.TipoCampo.NumeroInteroBIG
                            If K <> "DATEFIELD" Then Elenco.Add(E)
                        Case CDati.TipoCampo.Data
                            If K <> "FIELD" Then Elenco.Add(E)
                        Case CDati.TipoCampo.Separatore, CDati.TipoCampo.Pulsante, CDati.TipoCampo.Immagine, CDati.TipoCampo.Firma, CDati.TipoCampo.File, CDati.TipoCampo.Nota, CDati.TipoCampo.RipartitoreValore
                        Case Else
                            If K = "GROUP" Then Elenco.Add(E)
                    End Select
                Next
                F2.AggiungiRigaElenco(NT.TR(If(K = "GROUP", "GROUP", If(K = "FIELD", "FIELDSVALUE", "DATE"))), K, Elenco)
                F2.Valore(K) = Elenco(0)
                For Each E As String In Elenco
                    If Nomi.ContainsKey(E) AndAlso Nomi(E) = Testo(K) AndAlso T.NomeTabella = Testo("TABLE") Then F2.Valore(K) = E
                Next
                Righe.Add(K)
            Next
            If Righe.Count > 0 Then
                F2.Height = 110 + 25 * Righe.Count
                F2.ShowDialog()
                If F2.ChiusoConX Then Return False
                For Each K As String In Righe
                    Dim E As String = If(F2.Valore(K), "").ToString
                    Nuovi(K) = If(Nomi.ContainsKey(E), Nomi(E), "")
                Next
            End If
        End If
        For Each P As JProperty In Nuovi.Properties
            Parametri(P.Name) = P.Value
        Next
        Return True
    End Function
#End Region

#Region "Record"
    ''' <summary>
    ''' The records of NomeTabella neither deleted nor archived; with PERIOD set and CampoData a field
    ''' of the table, only those whose date falls in the period (DB.RangeData), given as parameters.
    ''' Nothing, with errore filled on a failure, when the table is not one of the system's.
    ''' </summary>
    Protected Function LeggiRecord(NomeTabella As String, CampoData As String, ByRef errore As CPocketSell.CErrore) As DataTable
        errore.Reset()
        Dim T As CDati.CTabellaDB = If(NomeTabella = "", Nothing, DB.CreaCTabellaDB(NT.Sistema, NomeTabella))
        If IsNothing(T) Then Return Nothing
        Try
            Dim SQL As String = "SELECT * FROM [" & T.NomeTabella & "] WHERE eli=0 AND arc=0"
            Dim Valori As New List(Of Object)
            If Numero("PERIOD", -1) >= 0 AndAlso T.Campi.ContainsKey(CampoData) Then
                SQL &= " AND [" & CampoData & "] BETWEEN @p0 AND @p1"
                Valori.AddRange(DB.RangeData(Now, CInt(Numero("PERIOD", -1))).Cast(Of Object))
            End If
            Dim DT As New DataTable
            Dim DA As New OleDbDataAdapter(NT.Sistema.ComandoSQL(SQL, Valori.ToArray))
            DA.Fill(DT)
            Return DT
        Catch ex As Exception
            errore.CodiceErrore = "E999W"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>The records of TABLE in the period of DATEFIELD, as LeggiRecord reads them.</summary>
    Protected Function LeggiRecord(ByRef errore As CPocketSell.CErrore) As DataTable
        Return LeggiRecord(Testo("TABLE"), Testo("DATEFIELD"), errore)
    End Function

    ''' <summary>What a record adds up: 1 when FIELD is not set (a count), else the FIELD value.</summary>
    Protected Function ValoreRecord(R As DataRow) As Double
        Dim Campo As String = Testo("FIELD")
        If Not R.Table.Columns.Contains(Campo) Then Return 1
        Return If(IsDBNull(R(Campo)), 0, CDbl(R(Campo)))
    End Function

    Protected Function Totale(DT As DataTable) As Double
        Totale = 0
        For Each R As DataRow In DT.Rows
            Totale += ValoreRecord(R)
        Next
    End Function

    ''' <summary>
    ''' The records by the value of GROUP (dates by day, in order), each with {number of records,
    ''' total}. Without GROUP all the records make one group "".
    ''' </summary>
    Protected Function Raggruppa(DT As DataTable) As SortedDictionary(Of Object, Double())
        Dim Gruppi As New SortedDictionary(Of Object, Double())
        Dim Campo As String = Testo("GROUP")
        For Each R As DataRow In DT.Rows
            Dim K As Object = ""
            If DT.Columns.Contains(Campo) Then
                K = R(Campo)
                If IsDBNull(K) Then
                    If DT.Columns(Campo).DataType IsNot GetType(String) Then Continue For
                    K = ""
                End If
                If TypeOf K Is Date Then K = CDate(K).Date
            End If
            If Not Gruppi.ContainsKey(K) Then Gruppi.Add(K, {0, 0})
            Gruppi(K)(0) += 1
            Gruppi(K)(1) += ValoreRecord(R)
        Next
        Return Gruppi
    End Function

    Protected Function EtichettaGruppo(K As Object) As String
        Return If(TypeOf K Is Date, CDate(K).ToShortDateString, K.ToString)
    End Function

    ''' <summary>The label of a field of TABLE, its name when it has none.</summary>
    Protected Function EtichettaCampo(NomeCampo As String) As String
        Dim C As CDati.CCampo = DB.CreaCCampo(NT.Sistema, Testo("TABLE"), NomeCampo)
        Return If(IsNothing(C) OrElse C.EtichettaCampo = "", NomeCampo, C.EtichettaCampo)
    End Function

    Protected Sub MostraErrore(errore As CPocketSell.CErrore)
        If errore.MessaggioErrore <> "" Then MMain.FM.VisualizzaErrore(errore.MessaggioErrore)
    End Sub
#End Region

End Class
