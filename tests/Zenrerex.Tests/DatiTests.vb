Imports T = Zenrerex.CDati.TipoCampo

' The data layer (MMain.DB) over the program's databases: the system tables of a new database, a
' user table's definition, a record's values, and the accounts store (MCP.mdb).
Public Class DatiTests

    ''' <summary>
    ''' Runs the first install, then, in the main window's step, checks that each listed table
    ''' exists in the system database and that so_localusers holds one row for 'mario' and
    ''' so_dbversion one row. It then calls CreaDataBaseBase again with True as its last argument
    ''' and compares the so_fields and so_localusers counts taken before and after, so running the
    ''' creation path over an existing database must insert no duplicate rows.
    ''' </summary>
    <Fact>
    Public Sub NewDatabaseGetsItsSystemTablesAndChecksAgainUnchanged()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                For Each Nome In {"so_tables", "so_fields", "so_users", "so_dashboard", "so_scriptslua", "so_dbversion", "so_forms", "so_scripts", "so_localusers", "so_notifications", "so_prints", "info", "lo_settings", "lo_cleanbox", "lo_file"}
                    Assert.True(DB.EsisteTabella(Nome, NT.Sistema), Nome)
                Next
                ' The first administrator, with Jet's types.
                Dim U = NT.Sistema.Tabella("SELECT * FROM so_localusers").Rows.Cast(Of DataRow).Single
                Assert.Equal("mario", U("username"))
                ' Checked by type rather than by value, because Jet returns this numeric column as
                ' a Double; code that reads tid must not expect an Integer.
                Assert.IsType(Of Double)(U("tid"))
                Assert.Equal(1, U("admin"))
                Assert.Equal(1, NT.Sistema.Tabella("SELECT * FROM so_dbversion").Rows.Count)
                ' A forced check of an existing database adds nothing and fails on nothing.
                Dim Campi = NT.Sistema.Tabella("SELECT * FROM so_fields").Rows.Count
                ' Errore receives any failure, and its MessaggioErrore becomes the assertion's
                ' message; every data call in these tests follows this pattern.
                Assert.True(DB.CreaDataBaseBase(NT.Sistema, "mario", "segreta", True, Errore, True), Errore.MessaggioErrore)
                Assert.Equal(Campi, NT.Sistema.Tabella("SELECT * FROM so_fields").Rows.Count)
                Assert.Equal(1, NT.Sistema.Tabella("SELECT * FROM so_localusers").Rows.Count)
            End Sub))
    End Sub

    ''' <summary>
    ''' Creates a table and adds one field of each listed type, then reads the definition back
    ''' through CreaTabellaDB's companion CreaCTabellaDB. It then writes two records through the two
    ''' PreparaCampoXSQL overloads and reads their values back.
    ''' </summary>
    <Fact>
    Public Sub UserTableKeepsItsFieldsAndARecordsValues()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                Dim S = NT.Sistema
                Assert.True(DB.CreaTabella("Clienti", S, Errore, False), Errore.MessaggioErrore)
                ' This name differs from the table just made only by case, and the call fails, so
                ' table names are compared without regard to case; the lookup by 'CLIENTI' below
                ' depends on the same rule.
                Assert.False(DB.CreaTabella("clienti", S, Errore, False))
                Dim Tipi = {T.Testo, T.NumeroIntero, T.NumeroVirgola, T.Data, T.Check, T.Immagine}
                For Each Tipo In Tipi
                    ' Each field's name is 'c' followed by the type's numeric value, so the
                    ' c-names used below pick out types by those values; renumbering TipoCampo
                    ' renames the fields.
                    Assert.True(DB.SalvaCampo(New CDati.CCampo(Tipo, "clienti", "c" & CInt(Tipo), "Campo " & Tipo.ToString), S, Errore), Errore.MessaggioErrore)
                Next
                ' A second field called c0 in the same table is refused, even with a different
                ' label.
                Assert.False(DB.SalvaCampo(New CDati.CCampo(T.Testo, "clienti", "c0", "Doppio"), S, Errore))

                Dim TD = DB.CreaCTabellaDB(S, "CLIENTI")
                Assert.Equal("clienti", TD.NomeTabella)
                ' ListaCampi keeps the order in which the fields were saved, which is the order of
                ' Tipi.
                Assert.Equal(Tipi.Select(Function(x) "c" & CInt(x)), TD.ListaCampi)
                Assert.Equal(T.Data, TD.Campi("c18").TipoCampo)
                Assert.Equal("Campo Check", TD.Campi("c4").EtichettaCampo)
                ' No style was set on the date field, yet SalvaCampo leaves 'dataora' under its
                ' 'dtype' key.
                Assert.Equal("dataora", TD.Campi("c18").Stile("dtype"))
                ' Saving the image field also adds a column named 'thumb_' followed by the field's
                ' name.
                Assert.True(DB.EsisteCampo("clienti", "thumb_c2", S))
                ' For a table that does not exist the result is Nothing rather than an error.
                Assert.Null(DB.CreaCTabellaDB(S, "fornitori"))

                ' A record written with PreparaCampoXSQL reads back unchanged; the first row by the
                ' columns' types (as the card's save writes), the second by the fields' types.
                Dim Testo = "L'uomo dice ""sì"" al 100%"
                ' A leap day with seconds, so the read-back must keep the date and the time down
                ' to the second.
                Dim Quando = New Date(2024, 2, 29, 13, 45, 10)
                Dim Colonne = S.Tabella("SELECT * FROM clienti").Columns
                Dim Valori As New Dictionary(Of String, Object) From {{"c0", Testo}, {"c9", 42}, {"c10", 3.25}, {"c18", Quando}, {"c4", True}}
                ' The values are concatenated into the SQL text, so PreparaCampoXSQL must quote
                ' and escape them: the text holds an apostrophe, double quotes and a percent sign,
                ' and it must read back unchanged.
                Assert.True(S.EseguiSQL("INSERT INTO clienti (gguid," & String.Join(",", Valori.Keys) & ") VALUES ('a1'," & String.Join(",", Valori.Select(Function(v) DB.PreparaCampoXSQL(Colonne(v.Key), v.Value))) & ")", Errore, "T1"), Errore.MessaggioErrore)
                ' The edge values for the second row: an empty text, DBNull for a number and for a
                ' date, a decimal written with a comma, and False.
                Valori = New Dictionary(Of String, Object) From {{"c0", ""}, {"c9", DBNull.Value}, {"c10", "-1,5"}, {"c18", DBNull.Value}, {"c4", False}}
                Assert.True(S.EseguiSQL("INSERT INTO clienti (gguid," & String.Join(",", Valori.Keys) & ") VALUES ('a2'," & String.Join(",", Valori.Select(Function(v) DB.PreparaCampoXSQL(TD.Campi(v.Key).TipoCampo, S.TipoDB, v.Value))) & ")", Errore, "T2"), Errore.MessaggioErrore)

                ' Filters through the @p0 placeholder with 'a1' as its value; the second read puts
                ' the value straight into the SQL text, so both forms of Tabella are exercised.
                Dim R = S.Tabella("SELECT * FROM clienti WHERE gguid=@p0", "a1").Rows(0)
                Assert.Equal(Testo, R("c0"))
                Assert.Equal(42, R("c9"))
                Assert.Equal(3.25, R("c10"))
                Assert.Equal(Quando, R("c18"))
                Assert.True(CBool(R("c4")))
                ' gguidp was never written, yet it reads as an empty string rather than DBNull, so
                ' the table supplies that default.
                Assert.Equal("", R("gguidp"))
                R = S.Tabella("SELECT * FROM clienti WHERE gguid='a2'").Rows(0)
                Assert.Equal("", R("c0"))
                ' DBNull given for the integer field comes back as 0, whereas DBNull for the date
                ' field stays null.
                Assert.Equal(0, R("c9"))
                ' The text '-1,5' reads back as -1.5, so the field-type overload treats the comma
                ' as the decimal separator.
                Assert.Equal(-1.5, R("c10"))
                Assert.True(IsDBNull(R("c18")))
                Assert.False(CBool(R("c4")))
            End Sub))
    End Sub

    ''' <summary>
    ''' Saves the accounts file through NT, then reads it back with a fresh CPocketSell that has the
    ''' same serial, and again with one that has a different serial.
    ''' </summary>
    <Fact>
    Public Sub StartReadsTheSerialAndTheAccountsRoundTripThroughMCP()
        Azzera()
        Esegui(AvvioTests.PrimaInstallazione(
            Sub(fm)
                ' The serial of the program's volume, read at start (FileSystemObject).
                Assert.Matches("^\d+$", NT.SerialePC)
                Dim A = NT.AccountMCP("negozio")
                ' The apostrophe in the mail address checks that the saved value survives quoting.
                A.MailAccount = "o'neil@example.org"
                A.CustomData("k") = "v"
                NT.ContaCloud = 7
                Assert.True(NT.SalvaSettaggiMCP(NT.AccountMCP, NT.CNMCP, Errore), Errore.MessaggioErrore)

                ' Read back on this machine: the same accounts, systems and counter.
                Dim Letto As New CPocketSell With {.SerialePC = NT.SerialePC}
                Dim L = Letto.CaricaSettaggiMCP(NT.CNMCP, Errore)
                ' This call returns a dictionary rather than a Boolean, so success is checked
                ' through the code 'E000' in CodiceErrore.
                Assert.Equal("E000", Errore.CodiceErrore)
                Assert.Equal("o'neil@example.org", L("negozio").MailAccount)
                Assert.Equal("v", L("negozio").CustomData("k"))
                Assert.Equal(A.Sistemi.Select(Function(x) x.NomeSistema), L("negozio").Sistemi.Select(Function(x) x.NomeSistema))
                Assert.Equal(NT.Sistema.StringaDataBase, L("negozio").Sistemi.Single.StringaDataBase)
                ' The 7 set before saving comes back only because this reader's SerialePC matches
                ' the one used for the save.
                Assert.Equal(7, Letto.ContaCloud)
                ' On another machine the counter tied to the serial falls back.
                Letto = New CPocketSell With {.SerialePC = "1" & NT.SerialePC}
                Letto.CaricaSettaggiMCP(NT.CNMCP, Errore)
                ' Under a different serial the counter reads 20 instead of the saved 7.
                Assert.Equal(20, Letto.ContaCloud)
            End Sub))
    End Sub

End Class
