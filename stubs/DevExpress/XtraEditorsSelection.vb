' Stand-in for DevExpress (DevExpress.XtraEditors): part of the DevExpress stand-in, written from the
' project's calls. Members the record card's code (CDati.SottoTabella: typing into a lookup) calls that the
' editors' stand-in lacks.

Namespace DevExpress.XtraEditors

    Partial Public Class TextEdit
        ''' <summary>The length of the selected text of the box.</summary>
        Public Property SelectionLength As Integer
            Get
                Return Box.SelectionLength
            End Get
            Set(value As Integer)
                Box.SelectionLength = value
            End Set
        End Property
    End Class

End Namespace
