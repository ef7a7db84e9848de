Namespace My.Resources

    '''<summary>
    '''  The project's resources: the settings, the texts in five languages, the LUA fragments, the script
    '''  templates (files in Resources\), the icon and the images (one blank placeholder, Resources\blank.png).
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Zenrerex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property settaggi() As String
            Get
                Return ResourceManager.GetString("settaggi", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IT() As String
            Get
                Return ResourceManager.GetString("IT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RO() As String
            Get
                Return ResourceManager.GetString("RO", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ES() As String
            Get
                Return ResourceManager.GetString("ES", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FR() As String
            Get
                Return ResourceManager.GetString("FR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EN() As String
            Get
                Return ResourceManager.GetString("EN", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property fragments_lua() As String
            Get
                Return ResourceManager.GetString("fragments_lua", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_Card() As String
            Get
                Return ResourceManager.GetString("Script_Card", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_FieldCard() As String
            Get
                Return ResourceManager.GetString("Script_FieldCard", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_Row() As String
            Get
                Return ResourceManager.GetString("Script_Row", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_FieldRow() As String
            Get
                Return ResourceManager.GetString("Script_FieldRow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_GGUIDRow() As String
            Get
                Return ResourceManager.GetString("Script_GGUIDRow", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_Program() As String
            Get
                Return ResourceManager.GetString("Script_Program", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Script_DataSync() As String
            Get
                Return ResourceManager.GetString("Script_DataSync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AppIcon() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("AppIcon", resourceCulture), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property A24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("A24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property A24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("A24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property A50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("A50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property A50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("A50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property abacus32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("abacus32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property access232() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("access232", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property add32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property add_row32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("add_row32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property address32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("address32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property address_book32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("address_book32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property anonymous_1_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("anonymous_1_32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property apri22nero() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("apri22nero", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property B24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("B24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property B24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("B24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property B50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("B50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property B50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("B50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bell32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bell32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bomb32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bomb32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property book32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("book32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property box32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("box32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property broken_link32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("broken_link32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property button32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("button32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property C50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("C50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cancel32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cancel32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cestino22nero() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cestino22nero", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chat32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("chat32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chat_exclamation32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("chat_exclamation32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property check_box_empty32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("check_box_empty32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property checkmark32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("checkmark32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property chiave16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("chiave16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property close24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property close32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("close32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud_add32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud_add32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud_clock32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud_clock32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud_computing512() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud_computing512", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud_up32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud_up32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cloud_zoom32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cloud_zoom32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cms32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cms32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property copy2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("copy2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cube_add32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("cube_add32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property D24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("D24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property D24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("D24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property D50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("D50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property D50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("D50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash10() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash10", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash11() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash11", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash12() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash12", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash13() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash13", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash14() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash14", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash15() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash15", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash3", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash4() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash4", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash5() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash5", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash6() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash6", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash7() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash7", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash8() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash8", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dash9() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dash9", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property database32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("database32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property database_add32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("database_add32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property database_up32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("database_up32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property database_zoom32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("database_zoom32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property databasew24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("databasew24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property diagram32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("diagram32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property disconnect32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("disconnect32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property discount32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("discount32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property discount32b() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("discount32b", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property diskette32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("diskette32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property diskette_warning64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("diskette_warning64", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property document32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("document32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property done24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("done24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property done32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("done32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property download32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("download32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property E24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("E24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property E24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("E24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property E50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("E50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property E50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("E50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ecology24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ecology24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edit32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("edit32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edita16nero() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("edita16nero", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property edita22nero() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("edita22nero", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property equipment32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("equipment32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property esporta16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("esporta16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property export32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("export32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property export_database32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("export_database32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property F24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("F24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property F24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("F24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property F50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("F50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property F50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("F50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_format_rtf32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_format_rtf32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_format_txt32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_format_txt32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property flag32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("flag32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property flow32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("flow32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder232() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder232", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property G24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("G24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property G24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("G24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property G50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("G50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property G50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("G50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gridw32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("gridw32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property H24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("H24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property H24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("H24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property H50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("H50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property H50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("H50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property help32b() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help32b", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property I24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("I24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property I24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("I24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property I50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("I50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property I50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("I50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property import_database32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("import_database32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property importa16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("importa16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property inbox32b() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("inbox32b", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property indicatore32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("indicatore32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property istogramma32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("istogramma32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property L24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("L24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property L24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("L24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property L50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("L50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property L50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("L50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property labels32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("labels32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logotondo64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logotondo64", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property M24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("M24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property M24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("M24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property M50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("M50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property M50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("M50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mail10() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mail10", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property message64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("message64", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property mondo10() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("mondo10", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property N24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("N24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property N24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("N24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property N50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("N50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property N50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("N50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property notepad32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("notepad32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property O24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("O24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property O24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("O24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property O50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("O50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property O50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("O50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property outbox32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("outbox32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property P24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("P24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property P24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("P24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property P50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("P50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property P50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("P50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property paste32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("paste32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property pathfinder_substract32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("pathfinder_substract32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property piechart32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("piechart32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property populate_database32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("populate_database32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property power_button32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("power_button32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property printer32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("printer32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property push_pin() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("push_pin", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property push_pin2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("push_pin2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Q24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Q24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Q24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Q24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Q50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Q50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Q50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Q50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r10() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r10", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r11() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r11", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r12() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r12", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property R24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("R24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property R24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("R24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r3", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r4() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r4", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r5() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r5", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property R50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("R50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property R50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("R50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r6() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r6", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r7() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r7", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r8() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r8", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property r9() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("r9", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property razzo32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("razzo32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property refresh16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property refresh32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property reply32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("reply32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property rete16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rete16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property round32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("round32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property S24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("S24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property S24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("S24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property S50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("S50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property S50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("S50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property scissors32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("scissors32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property script32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("script32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto3", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto4() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto4", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto5() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto5", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto6() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto6", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property sfondobenvenuto7() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("sfondobenvenuto7", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property star64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("star64", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property stick_man32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("stick_man32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property storage_432() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("storage_432", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property T24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("T24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property T24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("T24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property T50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("T50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property T50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("T50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property table32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("table32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property target24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("target24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property technical_wrench24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("technical_wrench24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property technical_wrench32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("technical_wrench32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property telefono10() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telefono10", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property the_sum_of32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("the_sum_of32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property trash_can32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("trash_can32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property U24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("U24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property U24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("U24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property U50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("U50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property U50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("U50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property V24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("V24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property V24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("V24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property V50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("V50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property V50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("V50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property vuoto24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("vuoto24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property vuoto32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("vuoto32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property vuoto50() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("vuoto50", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property wizard32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("wizard32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property word_wrap232() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("word_wrap232", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property world32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("world32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property youtube32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("youtube32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Z24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Z24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Z24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Z24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Z50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Z50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Z50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Z50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZA24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZA24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZA24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZA24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZA50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZA50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZA50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZA50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZB24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZB24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZB24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZB24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZB50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZB50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZB50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZB50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZC24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZC24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZC24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZC24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZC50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZC50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZC50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZC50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZD24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZD24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZD24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZD24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZD50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZD50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZD50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZD50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZE24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZE24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZE24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZE24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZE50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZE50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZE50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZE50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property zero32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("zero32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZF24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZF24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZF24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZF24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZF50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZF50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZF50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZF50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZG24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZG24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZG24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZG24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZG50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZG50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZG50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZG50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZH24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZH24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZH24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZH24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZH50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZH50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZH50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZH50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZI24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZI24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZI24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZI24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZI50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZI50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZI50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZI50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZL24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZL24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZL24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZL24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZL50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZL50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZL50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZL50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZM24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZM24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZM24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZM24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZM50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZM50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZM50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZM50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZN24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZN24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZN24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZN24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZN50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZN50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZN50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZN50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZO24B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZO24B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZO24N() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZO24N", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZO50B() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZO50B", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ZO50G() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ZO50G", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
