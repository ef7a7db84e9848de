' Holds the plain data types used to describe tables, modules, fields, pending file operations,
' notifications and program warnings, together with four database helpers built on them.
' ParametriTabella reads a table's JSON parameters from so_tables. ControllaLimiti counts the live
' rows (eli=0) of a table, or of every table in its limit group, and compares that total with the
' group limit. CreaLista and CreaArchivio build INSERT statements for so_lists and so_archives and
' return the new key or archive index. Each helper that takes errore resets it first and signals
' failure through its return value (Nothing, an empty string or -1), filling errore when it
' catches an exception.
Partial Friend Class CDati

    ''' <summary>
    ''' Describes one limit group: its name and label, the tables that belong to it, and a limit and
    ''' a used amount held as Single values.
    ''' </summary>
    Private Class DatGruppi
        Public NomeGruppo As String = ""
        Public EtichettaGruppo As String = ""
        Public Tabelle As New List(Of String)
        Public Limite As Single = 0
        Public Usato As Single = 0
    End Class


    ''' <summary>
    ''' Describes a file or image attached to a field of a table row, together with the operation
    ''' (insert or delete) still to be applied to it.
    ''' </summary>
    Friend Class CTEMPFile
        ''' <summary>
        ''' Enum members are numbered 0, 1, 2 in declaration order, so reordering them changes the
        ''' meaning of any stored integer value.
        ''' </summary>
        Public Enum TipoOperazione
            Nessuna
            Inserimento
            Eliminazione

        End Enum
        Public Enum TipoFile
            Nessuno
            Immagine
            File
        End Enum
        Public Operazione As TipoOperazione = TipoOperazione.Nessuna
        Public GGUIDRif As String

        ''' <summary>
        ''' GGUID DELLA RIGA PRECEDENTE, RIMPIAZZATA A CAUSA CONFLITTO CON GGUID DEL SERVER
        ''' </summary>
        Public GGUIDRifOLD As String
        Public NomeTabella As String
        Public NomeCampo As String
        Public NomeFile As String
        Public GGUIDCampo As String
        Public NomeFileIniziale As String
        Public Tipo As TipoFile = TipoFile.Nessuno
        ''' <summary>
        ''' Declared as Object, so the caller decides what form the file content takes; Tipo says
        ''' whether it is an image or a generic file.
        ''' </summary>
        Public File As Object
        Public Thumb As Image
        Public GGUIDRiga As String = ""
        Public Linkata As Boolean = False
    End Class


    ''' <summary>
    ''' A notification or reminder record that points back to a detail row and its parent row
    ''' through table names and GGUIDs.
    ''' </summary>
    Friend Class CNotifica
        Public Enum TipiNotifica
            Nessuna
            Avviso
            Mail
            ApriScheda
            MailScheda
            StampaScheda

        End Enum
        ''' <summary>
        ''' Members map to integers 0 to 9 by position, so a stored value stays correct only while
        ''' the declaration order is kept.
        ''' </summary>
        Public Enum TipiPromemoria
            Nessuno
            Minuti5
            Minuti10
            Minuti30
            Ora1
            Ora2
            Ore12
            Giorno1
            Giorni2
            Settimana1
        End Enum
        Public ELI As Integer = 0
        Public GGUID As String = ""
        Public TemplateTitolo As String = ""
        Public TemplateDescrizione As String = ""
        Public Titolo As String = ""
        Public Descrizione As String = ""
        ''' <summary>
        ''' Each instance gets its own empty JObject, so parameters are never shared between
        ''' notifications.
        ''' </summary>
        Public Parametri As New Newtonsoft.Json.Linq.JObject
        ''' <summary>
        ''' Data, DataPromemoria and DataNotifica are all set to the time the object is created, not
        ''' to the time it is saved.
        ''' </summary>
        Public Data As Date = Now
        Public DataPromemoria As Date = Now
        Public DataNotifica As Date = Now
        ''' <summary>
        ''' Assigning Nothing to a Date gives the default date 01/01/0001, which is therefore what
        ''' "no end date" looks like here.
        ''' </summary>
        Public DataFinoA As Date = Nothing
        Public Uta As String = ""
        Public GGUIDDettaglio As String = ""
        Public TabellaDettaglio As String = ""
        Public TabellaPadre As String = ""
        Public GGUIDPadre As String = ""
        Public Tipo As TipiNotifica = TipiNotifica.Nessuna
        Public CampoData As String = ""

        Public Ripetizione As Integer = 0
        Public Letto As Boolean = False
        Public TempoPromemoria As TipiPromemoria = TipiPromemoria.Nessuno
    End Class
    ''' <summary>
    ''' A program-level warning with a type and a severity; Parametri and the user/table GGUIDs give
    ''' the context it was raised in.
    ''' </summary>
    Friend Class CAvvisoProgramma
        Public Enum TipoNodifica
            Nessuna
            ContatoriDoppi
        End Enum

        Public Enum LivelloNotifica
            Nessuna
            Informazione
            Warning
            Errore
        End Enum
        Public Tipo As TipoNodifica = TipoNodifica.Nessuna
        Public Livello As LivelloNotifica = LivelloNotifica.Nessuna
        Public Descrizione As String = ""
        Public Parametri As New Dictionary(Of String, Object)
        Public GGUIDUtente As String = ""
        Public NomeTabella As String = ""
        Public GGUIDTabella As String = ""

    End Class

    ''' <summary>
    ''' In-memory definition of a database table: labels, permissions, expressions, triggers, field
    ''' descriptors and the limit group that ControllaLimiti uses.
    ''' </summary>
    Friend Class CTabellaDB
        Public NomeTabella As String = ""
        Public EtichettaTabella As String = ""
        Public EtichettaNuovo As String = ""
        Public TipoTabella As TipoModulo = TipoModulo.Nessuno

        Public Parametri As New Dictionary(Of String, Object)
        Public Espressioni As New List(Of Newtonsoft.Json.Linq.JObject)
        Public StringaEspressioni As String = ""

        ''' <summary>
        ''' TriggerLettura, TriggerScrittura and ListaCampi have no initializer and stay Nothing
        ''' until assigned, so code that adds to them must create the lists first.
        ''' </summary>
        Public TriggerLettura As List(Of Newtonsoft.Json.Linq.JObject)
        Public TriggerScrittura As List(Of Newtonsoft.Json.Linq.JObject)

        ''' <summary>
        ''' Permissions are stored as Double values rather than Boolean, with 0 as the default.
        ''' </summary>
        Public Editabile As Double = 0
        Public Visualizzabile As Double = 0
        Public Eliminabile As Double = 0

        Public Scaricabile_SI As Double = 0
        Public Scaricabile_SEL As Double = 0
        Public Indice As Integer = 0


        ''' <summary>
        ''' Field descriptors keyed by field name; a second Add with the same key throws.
        ''' </summary>
        Public Campi As New Dictionary(Of String, CCampo)
        Public ListaCampi As List(Of String)
        ''' <summary>
        ''' An empty GruppoLimite makes ControllaLimiti count only this table's rows; otherwise
        ''' every table in the group is summed.
        ''' </summary>
        Public GruppoLimite As String = ""
        Public GGUIDSchema As String = ""


        'Valori di default
        Public ValoriDefault As New Dictionary(Of String, Object)


        Public CampiEtichetta As New List(Of String)


    End Class

    ''' <summary>
    ''' A module entry that wraps its own CTabellaDB, created anew for each instance, together with
    ''' display data such as group, icons and order.
    ''' </summary>
    Friend Class CModulo
        Public GGUIDModulo As String = ""
        Public NomeTabella As String = ""

        Public Parametri As New Dictionary(Of String, Object)
        Public TabellaDB As New CTabellaDB

        Public EtichettaModulo As String = ""
        Public Gruppo As String = ""
        Public TipoClient As Double = 0
        Public TipoModulo As TipoModulo = TipoModulo.Nessuno
        Public Visualizzabile As Double = 0
        Public Indice As Integer = 0
        Public Eliminato As Boolean = False
        Public IconaBianca As Image = Nothing
        Public IconaNera As Image = Nothing
    End Class

    ''' <summary>
    ''' Field descriptor bound to an editing control; it repeats most of CCampo's layout and column
    ''' settings for a single field shown in a form.
    ''' </summary>
    Friend Class CCampoControllo
        Public GGUID As String = ""
        Public NomeCampo As String = ""
        Public NomeTabella As String = ""
        Public Controllo As IControlloCampo = Nothing
        Public ValoreCampoOLD As Object = Nothing


        Public TipoCampo As TipoCampo = CDati.TipoCampo.Nessuno


        Public Parametri As New Dictionary(Of String, Object)

        Public Indice As Integer = 0
        Public Speciale As Boolean = False
        Public Obbligatorio As Boolean = False

        Public Editabile As Double = 0
        Public Visualizzabile As Double = 0

        Public Pannello As String = ""
        Public IndicePannello As Integer = 0

        Public EtichettaCampo As String = ""


        Public Larghezza As CCampo.TipLarghezza = CCampo.TipLarghezza.Nessuna
        Public NoDuplicabile As Boolean = False


        Public LarghezzaColonna As Integer = 0
        Public VisualizzaColonna As Boolean = False
        Public IndiceColonna As Integer = 0
        Public Ordinamento As CDati.OrdineColonna = CDati.OrdineColonna.Nessuno

        Public Stile As New Dictionary(Of String, Object)

        Private _ValoreCampo As Object = Nothing
        ''' <summary>
        ''' The property adds no logic and only stores the value in _ValoreCampo.
        ''' </summary>
        Public Property ValoreCampo() As Object
            Get
                Return _ValoreCampo
            End Get
            Set(ByVal Value As Object)
                _ValoreCampo = Value
            End Set
        End Property

    End Class

    Partial Friend Class CCampo
        ''' <summary>
        ''' CCampo fields describe one column of a table, covering label, width, type, permissions,
        ''' panel placement, style and column order.
        ''' </summary>
        Public GGUID As String = ""

        Public NoDuplicabile As Boolean = False
        Public Eli As Integer = 0
        Public Arc As Integer = 0
        Public NomeCampo As String = ""
        Public NomeTabella As String = ""

        Public EtichettaCampo As String = ""
        Public EtichettaCampo2 As String = ""

        Public LarghezzaColonna As Integer = 0
        Public Larghezza As TipLarghezza = TipLarghezza.Nessuna

        Public TipoCampo As TipoCampo = CDati.TipoCampo.Nessuno
        Public Controllo As IControlloCampo = Nothing
        Public ValoreCampo As Object = Nothing
        Public ValoreCampoOLD As Object = Nothing

        Public Editabile As Double = 0
        Public Visualizzabile As Double = 0
        ''' <summary>
        ''' No initializer, so it starts as False like the Boolean defaults set explicitly around
        ''' it.
        ''' </summary>
        Public VisualizzaColonna As Boolean
        Public Eliminabile As Double = 0
        Public Pannello As String = ""
        Public IndicePannello As Integer = 0
        Public Obbligatorio As Boolean = False


        Public Parametri As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Public Espressione As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        Public Tag As Object = Nothing

        Public Stile As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        Public Indice As Integer = 0
        Public IndiceColonna As Integer = 0

        Public diBase As Boolean = False
        Public Speciale As Boolean = False
        Public Ordinamento As CDati.OrdineColonna = CDati.OrdineColonna.Nessuno

        ''' <summary>
        ''' Leaves every field at its declared default; Stile stays empty.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' The label is copied into both EtichettaCampo and EtichettaCampo2. Colours are stored as
        ''' ARGB integers under "CCS" (background) and "CCT" (text); for example Color.Red becomes
        ''' -65536. Stile starts empty, so the two Add calls cannot collide.
        ''' </summary>
        Sub New(ByVal TipoCampo As CDati.TipoCampo, ByVal NomeCampo As String, ByVal EtichettaCampo As String, ByVal LarghezzaColonna As Integer, ByVal ColoreColonnaTesto As System.Drawing.Color, ByVal ColoreColonnaSfondo As System.Drawing.Color)
            Me.NomeCampo = NomeCampo
            Me.TipoCampo = TipoCampo
            Me.EtichettaCampo = EtichettaCampo
            Me.EtichettaCampo2 = EtichettaCampo
            Me.LarghezzaColonna = LarghezzaColonna
            Me.Stile.Add("CCS", ColoreColonnaSfondo.ToArgb)
            Me.Stile.Add("CCT", ColoreColonnaTesto.ToArgb)
        End Sub

        ''' <summary>
        ''' The explicit zeros and empty labels equal the declared defaults; this overload sets no
        ''' table name and adds no Stile entries.
        ''' </summary>
        Sub New(ByVal TipoCampo As CDati.TipoCampo, ByVal NomeCampo As String)
            Me.NomeCampo = NomeCampo
            Me.TipoCampo = TipoCampo
            Me.EtichettaCampo = ""
            Me.EtichettaCampo2 = ""
            Me.LarghezzaColonna = 0
            Me.Visualizzabile = 0
            Me.Editabile = 0

        End Sub

        ''' <summary>
        ''' Takes its column colours from MMain.NT. Its argument order (NomeCampo, NomeTabella,
        ''' TipoCampo) differs from the four-argument overload (TipoCampo, NomeTabella, NomeCampo),
        ''' so two string arguments can be swapped without any compiler error.
        ''' </summary>
        Sub New(ByVal NomeCampo As String, ByVal NomeTabella As String, ByVal TipoCampo As CDati.TipoCampo)
            Me.NomeCampo = NomeCampo
            Me.NomeTabella = NomeTabella
            Me.TipoCampo = TipoCampo
            Me.Stile.Add("CCS", MMain.NT.ColoreSfondoColonna.ToArgb)
            Me.Stile.Add("CCT", MMain.NT.ColoreTestoColonna.ToArgb)
        End Sub

        Sub New(ByVal TipoCampo As CDati.TipoCampo, ByVal NomeTabella As String, ByVal NomeCampo As String, ByVal EtichettaCampo As String)
            Me.NomeCampo = NomeCampo
            Me.NomeTabella = NomeTabella
            Me.TipoCampo = TipoCampo
            Me.EtichettaCampo = EtichettaCampo
            Me.EtichettaCampo2 = EtichettaCampo
            Me.Stile.Add("CCS", MMain.NT.ColoreSfondoColonna.ToArgb)
            Me.Stile.Add("CCT", MMain.NT.ColoreTestoColonna.ToArgb)

        End Sub

    End Class
    ''' <summary>
    ''' Returns an empty dictionary when no live row exists, {"AW":1} when the stored JSON
    ''' deserializes to Nothing, and Nothing with error E048 when reading or parsing fails. Callers
    ''' must therefore check for Nothing before using the result.
    ''' </summary>
    Public Function ParametriTabella(ByVal NomeTabella As String, ByVal Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Dictionary(Of String, Object)
        errore.Reset()

        Dim Parametri As New Dictionary(Of String, Object)

        Try

            ' Only rows with eli=0 are considered; the table name goes through NT.CONVAP before it
            ' is placed inside the quoted literal.
            Dim Tab As DataTable = Sistema.Tabella("SELECT [param] FROM so_tables WHERE tablename='" & NT.CONVAP(NomeTabella) & "' AND eli=0")

            ' A missing table is not an error: errore stays reset and the dictionary is empty.
            If Tab.Rows.Count = 0 Then
                Return Parametri
            End If

            ' Only the first matching row is read. A DBNull value or malformed JSON throws here
            ' and ends in the catch block.
            Parametri = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(Tab.Rows(0)("param"))

            ' A column holding the JSON literal null yields Nothing; that case is replaced with a
            ' dictionary containing AW=1, unlike the empty result for a missing row.
            If IsNothing(Parametri) Then
                Parametri = New Dictionary(Of String, Object)
                Parametri.Add("AW", 1)
            End If

        Catch ex As Exception
            errore.CodiceErrore = "E048"
            errore.MessaggioErrore = ex.Message
            Return Nothing
        End Try

        Return Parametri
    End Function

    ''' <summary>
    ''' Returns the limit, the usage and Valido; usage is checked inclusively against the limit. The
    ''' method has no error channel, so exceptions from the queries reach the caller.
    ''' </summary>
    Public Function ControllaLimiti(ByVal Sistema As CSistema, ByVal TabellaDB As CTabellaDB) As DatLimite
        Dim DatoLimite As New DatLimite
        DatoLimite.GruppoLimite = TabellaDB.GruppoLimite
        ' Starts invalid; every branch below sets Valido explicitly when the check passes.
        DatoLimite.Valido = False

        ' With no limit data loaded the check is skipped: the limit is reported as 1 and
        ' Utilizzato is left unset.
        If IsNothing(Sistema.LimitiDati) Then
            DatoLimite.Limite = 1
            DatoLimite.Valido = True
            Return DatoLimite
        End If

        ' The MMain.NT.SuperU flag skips counting in the same way, reporting a limit of 1 and
        ' marking the result valid.
        If MMain.NT.SuperU Then
            DatoLimite.Limite = 1
            DatoLimite.Valido = True
            Return DatoLimite
        End If

        Dim JK As Newtonsoft.Json.Linq.JToken = Nothing
        ' An empty GruppoLimite is also looked up, as the key "". Any group missing from
        ' LimitiDati gets a default limit of 2000.
        If Sistema.LimitiDati.TryGetValue(TabellaDB.GruppoLimite, JK) Then
            DatoLimite.Limite = CInt(Sistema.LimitiDati(TabellaDB.GruppoLimite))
        Else
            DatoLimite.Limite = 2000
        End If

        DatoLimite.Utilizzato = 0
        'Tengo conto anche dei gruppi, quindi sommo quanto creato internamente e quanto creato dalle tabelle esterne che vi appartengono
        If DatoLimite.GruppoLimite <> "" Then


            'Recupero tutti i moduli del gruppo
            Dim TabGruppo As DataTable = Sistema.Tabella("SELECT tablename FROM so_tables WHERE lgroup='" & NT.CONVAP(LCase(TabellaDB.GruppoLimite)) & "'")

            ' When the group has no rows in so_tables, only this table is counted, exactly as if
            ' it had no group.
            If TabGruppo.Rows.Count = 0 Then
                ' GROUP BY eli HAVING eli=0 returns one row with the live-row count, or no row at
                ' all when the table has no live rows, which counts as valid.
                Dim Tabella As DataTable = Sistema.Tabella("SELECT Count(gguid) AS CG, eli FROM " & TabellaDB.NomeTabella & " GROUP BY eli HAVING eli=0")
                If Tabella.Rows.Count = 0 Then
                    DatoLimite.Valido = True
                Else
                    DatoLimite.Utilizzato = Tabella.Rows(0)("CG")
                    ' Inclusive check: with a limit of 2000, 2000 rows are valid and 2001 are not.
                    If DatoLimite.Utilizzato <= DatoLimite.Limite Then
                        DatoLimite.Valido = True
                    End If
                End If
                Tabella.Dispose()
                Tabella = Nothing

            Else
                For Each Riga As DataRow In TabGruppo.Rows
                    If Riga.RowState <> DataRowState.Deleted Then
                        ' Tables whose names start with "so_" or "lo_" (case-insensitive, first
                        ' three characters) are left out of the group total.
                        If LCase(Mid(Riga("tablename"), 1, 3)) <> "so_" And LCase(Mid(Riga("tablename"), 1, 3)) <> "lo_" Then
                            Dim TableDati As DataTable = Sistema.Tabella("SELECT Count(gguid) AS CG, eli FROM " & Riga("tablename") & " GROUP BY eli HAVING eli=0")
                            If TableDati.Rows.Count > 0 Then
                                ' Counts are summed across the group. For example, tables holding
                                ' 1500 and 600 live rows give 2100, which exceeds a limit of 2000
                                ' and makes the result invalid.
                                DatoLimite.Utilizzato += TableDati.Rows(0)("CG")
                            End If
                        End If
                    End If
                Next
                If (DatoLimite.Utilizzato <= DatoLimite.Limite) Then
                    DatoLimite.Valido = True
                End If
            End If
        Else
            ' With no group, only this table's live rows are counted.
            Dim Tabella As DataTable = Sistema.Tabella("SELECT Count(gguid) AS CG, eli FROM " & TabellaDB.NomeTabella & " GROUP BY eli HAVING eli=0")
            If Tabella.Rows.Count > 0 Then
                DatoLimite.Utilizzato += Tabella.Rows(0)("CG")
            End If
            If (DatoLimite.Utilizzato <= DatoLimite.Limite) Then
                DatoLimite.Valido = True
            End If
        End If

        Return DatoLimite

    End Function

    ''' <summary>
    ''' Returns the new list's GGUID, or "" on failure; the list is stored under NomeLista with an
    ''' empty JSON array as its value.
    ''' </summary>
    Public Function CreaLista(ByVal Sistema As CSistema, ByVal NomeLista As String, ByRef errore As CPocketSell.CErrore) As String
        errore.Reset()

        Try

            'Creo la lista
            Dim NewGGUID As String = Guid.NewGuid.ToString
            ' Every column is appended with a trailing comma. The Mid call below drops the last
            ' character and closes the parenthesis, so "...listvalue," becomes "...listvalue)".
            Dim Query As String = "INSERT INTO so_lists ("

            Query &= "gguid,"

            Query &= "tid,"

            Query &= "eli,"

            Query &= "arc,"

            Query &= "ut,"

            Query &= "uta,"

            Query &= "exp,"

            Query &= "gguidp,"

            Query &= "ind,"

            Query &= "utc,"

            Query &= "tidc,"

            Query &= "tap,"

            Query &= "dsp,"

            Query &= "dsc,"

            Query &= "dsq1,"

            Query &= "dsq2,"

            Query &= "listname,"
            Query &= "listvalue,"



            Query = Mid(Query, 1, Len(Query) - 1) & ")"

            ' Values must follow the column list one to one: gguid, tid, eli=0, arc=0, ut, uta,
            ' exp, gguidp, ind, utc, tidc, then tap, dsp, dsc, dsq1, dsq2, listname and listvalue.
            Query &= " VALUES('" & NewGGUID & "',"

            Query &= NT.NTID() & ","

            Query &= "0,"

            Query &= "0,"

            ' The user name and the ind value are taken from NT.Sistema, while the statement runs
            ' on the Sistema argument.
            Query &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"

            Query &= "'',"

            Query &= "'',"

            Query &= "'',"

            Query &= DB.RecuperaIND("so_lists", NT.Sistema) & ","

            Query &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"

            Query &= "" & NT.NTID() & ","

            Query &= "'',"

            Query &= "'',"

            Query &= "'',"

            Query &= "0,"

            Query &= "0,"

            Query &= "'" & NT.CONVAP(NomeLista) & "',"
            ' A new list always starts with the empty JSON array '[]'.
            Query &= "'[]',"

            Query = Mid(Query, 1, Len(Query) - 1) & ")"



            ' When EseguiSQL returns False, the method returns "" and errore keeps whatever
            ' EseguiSQL left in it.
            If Sistema.EseguiSQL(Query, errore, "114", False) = False Then
                Return ""
            End If

            Return NewGGUID
        Catch ex As Exception
            errore.CodiceErrore = "123Z"
            errore.MessaggioErrore = ex.Message
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Returns the new archive index, or -1. A cancelled prompt also returns -1 but leaves errore
    ''' reset, so a caller can tell a cancel apart from a failure by checking errore.CodiceErrore.
    ''' </summary>
    Public Function CreaArchivio(ByVal Sistema As CSistema, ByVal NomeTabella As String, ByRef NomeArchivio As String, ByRef errore As CPocketSell.CErrore) As Integer
        errore.Reset()

        Try


            ' The name is requested interactively, so this method needs the user interface; an
            ' empty answer stops the method before any query runs.
            NomeArchivio = NT.CINPUT(NT.TR("INSERTNAMENEWARC"), "", False)
            If NomeArchivio = "" Then
                Return -1
            End If

            ' Reads the live archives of every table. They serve both the duplicate check and the
            ' calculation of the next index.
            Dim arc As DataTable = Sistema.Tabella("SELECT arcindex,archivename,tablename FROM so_archives WHERE eli=0")

            Dim arcmax As Integer = 0
            For Each riga As DataRow In arc.Rows
                If riga.RowState <> DataRowState.Deleted Then
                    ' Duplicates are matched case-insensitively on the name and table pair, so the
                    ' same name may be reused on a different table.
                    If UCase(riga("archivename")) = UCase(NomeArchivio) And UCase(riga("tablename")) = UCase(NomeTabella) Then
                        errore.CodiceErrore = "E049"
                        errore.MessaggioErrore = MMain.NT.TR("ARCALREADYEXIST")
                        Return -1
                    End If
                    ' The maximum is taken across all tables, not just NomeTabella. For example,
                    ' existing indexes 1 and 3 on any tables give 4 for the new archive, and no
                    ' archives at all give 1.
                    If riga("arcindex") > arcmax Then
                        arcmax = riga("arcindex")
                    End If
                End If
            Next
            arcmax += 1

            ' Built with the same trailing-comma pattern as CreaLista, but here utc and tidc come
            ' after dsq2, and the values must follow that order.
            Dim Query As String = "INSERT INTO so_archives ("

            Query &= "gguid,"

            Query &= "tid,"

            Query &= "eli,"

            Query &= "arc,"

            Query &= "ut,"

            Query &= "uta,"

            Query &= "exp,"

            Query &= "gguidp,"

            Query &= "ind,"

            Query &= "tap,"

            Query &= "dsp,"

            Query &= "dsc,"

            Query &= "dsq1,"

            Query &= "dsq2,"

            Query &= "utc,"

            Query &= "tidc,"


            Query &= "tablename,"
            Query &= "arcindex,"
            Query &= "archivename,"

            Query = Mid(Query, 1, Len(Query) - 1) & ")"

            Query &= " VALUES('" & Guid.NewGuid.ToString & "',"

            Query &= NT.NTID() & ","

            Query &= "0,"

            Query &= "0,"

            Query &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"

            Query &= "'',"

            Query &= "'',"

            Query &= "'',"

            Query &= DB.RecuperaIND("so_archives", NT.Sistema) & ","

            Query &= "'',"

            Query &= "'',"

            Query &= "'',"

            Query &= "0,"

            Query &= "0,"

            Query &= "'" & NT.CONVAP(NT.Sistema.NomeUtente) & "',"

            Query &= "" & NT.NTID() & ","


            Query &= "'" & NT.CONVAP(NomeTabella) & "',"
            ' The index is written as an unquoted number.
            Query &= "" & arcmax & ","
            Query &= "'" & NT.CONVAP(NomeArchivio) & "',"

            Query = Mid(Query, 1, Len(Query) - 1) & ")"



            ' On SQL failure NomeArchivio still holds the entered name; only the catch block below
            ' clears it.
            If Sistema.EseguiSQL(Query, errore, "138", False) = False Then
                Return -1
            End If

            Return arcmax

        Catch ex As Exception
            errore.CodiceErrore = "E050"
            errore.MessaggioErrore = ex.Message
            ' Clears the ByRef name so that callers do not use an archive that was never created.
            NomeArchivio = ""
            Return -1
        End Try

    End Function

End Class
