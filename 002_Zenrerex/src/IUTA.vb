''' <summary>
''' Friend contract for a dockable control holding a list of Object arrays, a string field value, an
''' editable flag and ImpostaValoreIniziale.
''' </summary>
Friend Interface IUTA
    Property DockC As DockStyle
    Property Margini As Padding
    Property ListaUtenti As List(Of Object())
    Property ColoreSfondo As Color
    Property ValoreCampo As String
    Property Editabile As Boolean
    Sub ImpostaValoreIniziale()
    Property MODATT As Boolean
End Interface
