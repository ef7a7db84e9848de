' Stand-in for DevExpress (LookAndFeel, Skins, UserSkins, Images, Data, CodeParser): part of the DevExpress
' stand-in, written from the project's calls. Skins and look are plain values that keep what is set.
Imports System.ComponentModel

Namespace DevExpress.LookAndFeel
    Public Enum LookAndFeelStyle
        Flat = 0
        UltraFlat = 1
        Style3D = 2
        Office2003 = 3
        Skin = 4
    End Enum

    Public Class UserLookAndFeel
        Public Property SkinName As String = ""
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class
End Namespace

Namespace DevExpress.Skins
    Public Class SkinManager
        ''' <summary>Skinned form borders: the stand-in keeps the system's.</summary>
        Public Shared Sub EnableFormSkins()
        End Sub
    End Class
End Namespace

Namespace DevExpress.UserSkins
    Public Class BonusSkins
        ''' <summary>Registers the extra skins: there are none to register here.</summary>
        Public Shared Sub Register()
        End Sub
    End Class
End Namespace

Namespace DevExpress.Images
    ''' <summary>The library's gallery images: each path gives a blank placeholder of the size its name ends with.</summary>
    Public Class ImageResourceCache
        Public Shared ReadOnly Property [Default] As New ImageResourceCache
        Public Function GetImage(path As String) As Image
            Dim m = System.Text.RegularExpressions.Regex.Match(If(path, ""), "(\d+)x(\d+)")
            If m.Success Then Return New Bitmap(CInt(m.Groups(1).Value), CInt(m.Groups(2).Value))
            Return New Bitmap(16, 16)
        End Function
    End Class
End Namespace

Namespace DevExpress.Data
    Public Enum SummaryItemType
        Sum = 0
        Min = 1
        Max = 2
        Count = 3
        Average = 4
        Custom = 5
        None = 6
    End Enum
End Namespace

Namespace DevExpress.CodeParser
    Public Enum TokenCategory
        Text
        Keyword
        [String]
        Comment
        Identifier
        PreprocessorKeyword
        Number
        [Operator]
        Unknown
        XmlComment
        CssComment
        CssKeyword
        CssPropertyName
        CssPropertyValue
        CssSelector
        CssStringValue
        HtmlAttributeName
        HtmlAttributeValue
        HtmlComment
        HtmlElementName
        HtmlEntity
        HtmlOperator
        HtmlServerSideScript
        HtmlString
        HtmlTagDelimiter
    End Enum

    Public Class SourcePoint
        Public Property Line As Integer
        Public Property Offset As Integer
    End Class

    Public Class SourceRange
        Public Property Start As New SourcePoint
        Public Property [End] As New SourcePoint
    End Class

    Public Class Token
        Public Property Range As New SourceRange
    End Class

    Public Class CategorizedToken
        Inherits Token
        Public Property Category As TokenCategory
    End Class

    Public Class TokenCollection
        Inherits System.Collections.ObjectModel.Collection(Of Token)
    End Class

    Public Interface ITokenCategoryHelper
        Function GetTokens(code As String) As TokenCollection
    End Interface

    Public Class TokenCategoryHelperFactory
        ''' <summary>The tokenizer for a file extension: the stand-in has none, so it gives Nothing
        ''' (callers then take no highlighting).</summary>
        Public Shared Function CreateHelperForFileExtensions(extension As String) As ITokenCategoryHelper
            Return Nothing
        End Function
    End Class
End Namespace
