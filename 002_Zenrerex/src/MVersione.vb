''' <summary>
''' The hooks of this build of the program around the plug-in sections (ISectionE).
''' </summary>
Module MVersione
    ''' <summary>
    ''' Runs after the section DLLs are loaded into Sistema.ListaSezioniEsterne. This build has no
    ''' sections of its own to add beside them.
    ''' </summary>
    Public Sub AggiungiSezioniSpecifiche(Sistema As CSistema)
    End Sub

    ''' <summary>
    ''' Runs after a saved card or row has updated the open lists: the loaded sections that show
    ''' the same table refresh too. A failure is shown and stops the refresh.
    ''' </summary>
    Public Function AggiornaSezioniSpecifiche(Dettaglio As IDettaglio, ByRef errore As CPocketSell.CErrore) As Boolean
        Return AggiornaSezioniSpecifiche(Dettaglio.NomeTabella, Nothing, errore)
    End Function

    Public Function AggiornaSezioniSpecifiche(NomeTabella As String, Riga As DataRow, ByRef errore As CPocketSell.CErrore) As Boolean
        For Each Sezione As ISectionE In NT.Sistema.ListaSezioniEsterne.Values
            If Sezione.TabelName <> "" AndAlso UCase(Sezione.TabelName) = UCase(NomeTabella) Then
                Dim ER As New CZenrerex.CError
                If Not Sezione.Refresh(ER) Then
                    FM.VisualizzaErrore(ER.Message)
                    Return False
                End If
            End If
        Next
        Return True
    End Function
End Module
