''' <summary>
''' A condition of a trigger, {C: "[field]", CO: code, V1, V2}: the trigger runs only when all its
''' conditions hold (CEspressioni for read triggers, CDati.SalvataggioDettaglio and .SalvataggioTabella for write triggers). FTrigger
''' and FTriggerW edit the list under the column Colonna gives.
''' </summary>
Friend Class CCondizione

    ''' <summary>
    ''' The codes stored in CO, in the order of Etichette. Code 7 (between) holds when the value lies
    ''' strictly between V1 and V2, code 8 (not between) where code 7 fails, as all readers check them.
    ''' </summary>
    Public Enum TipoCondizioniTrigger
        Nessuna = 0
        Campo_Costante_uguale = 1
        Campo_Costante_diverso = 2
        Campo_Costante_minore = 3
        Campo_Costante_minore_uguale = 4
        Campo_Costante_maggiore = 5
        Campo_Costante_maggiore_uguale = 6
        Campo_Costante_compreso = 7
        Campo_Costante_non_compreso = 8
        Campo_Costante_contiene = 9
    End Enum

    ''' <summary>The labels of the codes, as FTabella also reads them for its formatting rules.</summary>
    Public Shared Function Etichette() As String()
        Return {NT.TR("NOTHINGB"), NT.TR("EQUAL"), NT.TR("NOTEQUAL"), NT.TR("MIN"), NT.TR("MINEQUAL"), NT.TR("MAX"), NT.TR("MAXEQUAL"), NT.TR("BETWEEN"), NT.TR("NOTBETWEEN"), NT.TR("CONTAIN")}
    End Function

    ''' <summary>The "condizioni" column of a trigger editor (key "cond"), over the given fields.</summary>
    Public Shared Function Colonna(Campi As List(Of String)) As FEditorRegole.CColonna
        Return New FEditorRegole.CColonna("condizioni", "cond", NT.TR("CONDITIONS")) With {.Sottocolonne = {
            New FEditorRegole.CColonna("C", "C", NT.TR("FIELD"), Campi),
            New FEditorRegole.CColonna("CO", "CO", NT.TR("CONDITION")) With {.Etichette = Etichette()},
            New FEditorRegole.CColonna("V1", "V1", NT.TR("VALUE") & " 1"),
            New FEditorRegole.CColonna("V2", "V2", NT.TR("VALUE") & " 2")}}
    End Function

End Class
