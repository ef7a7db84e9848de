' Ensures the so_localusers table exists and then saves its eleven fields, each with a field type,
' column name and display label, through CDati's EsisteTabella, CreaTabella and SalvaCampo
' helpers. The steps run in order and return False at the first helper that fails. The same errore
' object is handed to every helper, and any exception becomes code E019B with the exception's
' message.
Imports System.Data.OleDb
Imports Ionic.Zip
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet

Partial Friend Class CDati

    Public Function crea_so_localusers(Sistema As CSistema, ByRef errore As CPocketSell.CErrore) As Boolean

        errore.Reset()

        Try
            ' The table is created only when it is missing, but the field definitions below are
            ' saved on every call, so rerunning this keeps the existing table.
            If EsisteTabella("so_localusers", Sistema) = False Then
                If CreaTabella("so_localusers", Sistema, errore, True) = False Then Return False
            End If

            ' Every field is saved with the same two flags, True then False, and a failure stops
            ' the remaining fields from being saved.
            If SalvaCampo(New CCampo(TipoCampo.Testo, "so_localusers", "username", "UserName"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Check, "so_localusers", "optionsbase", "Opzioni Base"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Check, "so_localusers", "optionsadmin", "Opzioni Admin"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Testo, "so_localusers", "usermail", "E-Mail"), Sistema, errore, True, False) = False Then Return False
            ' Only this label goes through MMain.NT.TR; the other labels are fixed literals.
            If SalvaCampo(New CCampo(TipoCampo.Testo, "so_localusers", "param", MMain.NT.TR("PARAMETER")), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Colore, "so_localusers", "color", "Colore Utente"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.NumeroInteroBIG, "so_localusers", "id", "id"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Testo, "so_localusers", "password_hash", "Password"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Check, "so_localusers", "usercloud", "UtenteCloud"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.Check, "so_localusers", "admin", "Amministratore"), Sistema, errore, True, False) = False Then Return False
            If SalvaCampo(New CCampo(TipoCampo.NumeroInteroBIG, "so_localusers", "categories", "Categorie"), Sistema, errore, True, False) = False Then Return False

            Return True
        Catch ex As Exception
            ' Reached only by an exception, not by a helper returning False.
            errore.CodiceErrore = "E019B"
            errore.MessaggioErrore = ex.Message
            Return False
        End Try


    End Function


End Class
