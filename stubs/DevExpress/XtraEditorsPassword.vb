' Stand-in for DevExpress (DevExpress.XtraEditors): members the start forms (FInputBox, FStart, FSplash,
' FSceltaSuVGriglia) use that the rest of the stand-in lacks.
Imports DevExpress.XtraEditors.Repository
Namespace DevExpress.XtraEditors.Repository
    Partial Public Class RepositoryItemTextEdit
        Private _PasswordChar As Char
        ''' <summary>The character shown in place of each typed one (none when Nothing).</summary>
        Public Property PasswordChar As Char
            Get
                Return _PasswordChar
            End Get
            Set(value As Char)
                _PasswordChar = value : OnPropertiesChanged()
            End Set
        End Property
    End Class
End Namespace

Namespace DevExpress.XtraEditors
    Partial Public Class TextEdit
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            Dim t = TryCast(MyBase.Properties, RepositoryItemTextEdit)
            If t IsNot Nothing Then Box.PasswordChar = t.PasswordChar
        End Sub
    End Class
End Namespace
