' Builds, on first use, a catalog of Lua script commands grouped by the kind of object they act
' on, and returns the group for a requested object name. The catalog lives in ElencoComandiLua, a
' keyed collection that every call reads. ComandiLua fills it only while it is empty, adding
' twenty lowercase keys, each mapped to a list of TipComandoLua entries; later calls only look
' things up. Each entry pairs a command template in Comando, where words between asterisks mark
' what the script writer fills in, with a Descrizione taken from MMain.NT.TR for a key string.
' Lookup lowercases the requested name, so callers may use any letter case, and a name with no
' group yields an empty list rather than an error.
Partial Class CPocketSell

    ''' <summary>
    ''' Oggetto is compared after LCase, so "DataView", "DATAVIEW" and "dataview" all select the
    ''' same 16-entry list. For a known name the method returns the list instance stored in the
    ''' catalog itself, not a copy. A caller that adds or removes entries therefore changes what
    ''' every later caller receives. An unknown name gets a new empty list on each call.
    ''' </summary>
    Public Function ComandiLua(Oggetto As String) As List(Of TipComandoLua)

        ' Count = 0 is the only test for whether the catalog has been built, so this block runs
        ' again only if the collection is emptied; otherwise every call goes straight to the
        ' lookup below. The descriptions are computed during this single pass, so the stored text
        ' is whatever MMain.NT.TR returned at that moment and is never recomputed.
        If ElencoComandiLua.Count = 0 Then

            ' Key holds the current group name. Each group sets it first and then uses it both in
            ' Add and in the indexer, so a group's entries always land in the list registered just
            ' before them.
            Dim Key As String

            'VIEWROW
            Key = "dataview"

            ' This replaces the value set just above before it is used, so the first group is
            ' registered under "viewrow"; the "dataview" list is created further down under its
            ' own heading.
            Key = "viewrow"

            ' Every key in this block is distinct and lowercase. Lowercase matters because the
            ' lookup at the end lowercases only the caller's argument, never the stored keys, so a
            ' key with a capital letter here could never be found.
            ElencoComandiLua.Add(Key, New List(Of TipComandoLua))
            ' Entries are appended in the order written, and List keeps insertion order, so a
            ' caller receives the commands of a group in exactly this sequence. To reorder what
            ' callers see, move the Add lines.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "viewrow.backgroundcell", .Descrizione = MMain.NT.TR("LUA114")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "viewrow.foregroundcell", .Descrizione = MMain.NT.TR("LUA115")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "viewrow.fieldnamecell", .Descrizione = MMain.NT.TR("LUA116")})
            ' In viewrow.getcellvalue(*fieldname*) the script writer replaces *fieldname* with a
            ' real field name. Templates are stored as plain text: nothing in this method parses,
            ' checks or runs them, so a typo here changes only the displayed template.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "viewrow.getcellvalue(*fieldname*)", .Descrizione = MMain.NT.TR("LUA117")})

            'DATAVIEW
            Key = "dataview"
            ' The dataview group holds 16 entries. A leading "*value* = " marks a command that
            ' gives back a result, while templates without it, such as
            ' *dataview*.focus(*fieldname*), are written as plain calls.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ' The receiver is usually a placeholder such as *dataview*, standing for any variable
            ' holding that kind of object. The last three entries of this group use the literal
            ' name dataview instead; both forms are stored exactly as written.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataview*.gguid()", .Descrizione = MMain.NT.TR("LUA1")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataview*.getvalue(*fieldname*)", .Descrizione = MMain.NT.TR("LUA2")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.focus(*fieldname*)", .Descrizione = MMain.NT.TR("LUA148")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.setvalue(*fieldname*,*value*)", .Descrizione = MMain.NT.TR("LUA3")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = *dataview*.listtable()", .Descrizione = MMain.NT.TR("LUA4")})
            ' The result placeholder *tableview* names another group, so the commands usable on
            ' what getatable returns are listed under the "tableview" key. The same naming links
            ' *document*, *dataform*, *datarow*, *xmldocument* and the other result placeholders
            ' to their groups.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*tableview* = *dataview*.getatable(*tablename*)", .Descrizione = MMain.NT.TR("LUA5")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataview*.save()", .Descrizione = MMain.NT.TR("LUA6")})
            ' The three message commands reuse LUA7, LUA8 and LUA9, the same keys used for the
            ' message commands in the tableview and program groups, so all three groups show
            ' identical description text for them.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.showwarning(*message*)", .Descrizione = MMain.NT.TR("LUA7")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.showconfirm(*message*)", .Descrizione = MMain.NT.TR("LUA8")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.showerror(*message*)", .Descrizione = MMain.NT.TR("LUA9")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview*.update()", .Descrizione = MMain.NT.TR("LUA11")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataview*.tablename()", .Descrizione = MMain.NT.TR("LUA10")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataview*.modatt()", .Descrizione = MMain.NT.TR("LUA12")})
            ' title is written without parentheses, so the template reads a member rather than
            ' calling one; the same form appears for closewithx and the document page properties.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = dataview.title", .Descrizione = MMain.NT.TR("LUA13")})
            ' This variant takes only *gguidprint*, while database.createdocument takes a print
            ' id, a table name and a row id; both templates return a *document*, whose commands
            ' are in the "document" group.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*document* = dataview.createdocument(*gguidprint*)", .Descrizione = MMain.NT.TR("LUA149")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*bool* = dataview.isnew()", .Descrizione = MMain.NT.TR("LUA150")})


            'DATAFORM
            Key = "dataform"
            ' The dataform group holds 10 entries. A *dataform* is obtained with
            ' program.newdataform(), listed in the "program" group.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.show()", .Descrizione = MMain.NT.TR("LUA14")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.setheight(*value*)", .Descrizione = MMain.NT.TR("LUA15")})
            ' The four addfield templates differ only in the field kind and, for addfieldlist, the
            ' extra *values* argument. Each has its own description key; addfieldinteger uses
            ' LUA153 although it sits among LUA16 to LUA18, so description keys do not follow list
            ' order.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.addfieldtext(*caption*,*tag*,*defaultvalue*)", .Descrizione = MMain.NT.TR("LUA16")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.addfielddate(*caption*,*tag*,*defaultvalue*)", .Descrizione = MMain.NT.TR("LUA17")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.addfieldlist(*caption*,*tag*,*values*,*defaultvalue*)", .Descrizione = MMain.NT.TR("LUA18")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.addfieldinteger(*caption*,*tag*,*defaultvalue*)", .Descrizione = MMain.NT.TR("LUA153")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataform*.closewithx", .Descrizione = MMain.NT.TR("LUA19")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.settitle(*title*)", .Descrizione = MMain.NT.TR("LUA20")})
            ' Fields are addressed by the *tag* given when they were added with an addfield
            ' command; setvalue and getvalue use that same tag.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform*.setvalue(*tag*,*value*)", .Descrizione = MMain.NT.TR("LUA21")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *dataform*.getvalue(*tag*)", .Descrizione = MMain.NT.TR("LUA22")})


            'DATATABLE
            Key = "datatable"
            ' The datatable group holds 4 entries. A *datatable* is what database.getsql(*sql*)
            ' returns in the "database" group.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ' LUA23, LUA24 and LUA25 are also used for countrows, getrows and adddatarow in the
            ' tableview and reporttable groups, so those commands share one description text
            ' across all three groups.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datatable.countrows()", .Descrizione = MMain.NT.TR("LUA23")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datatable.getrows()", .Descrizione = MMain.NT.TR("LUA24")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datarow* = datatable.adddatarow()", .Descrizione = MMain.NT.TR("LUA25")})
            ' Description key LUA180 appears here, on tableview.deletedatarow and on
            ' utility.regex, so all three entries carry whatever text that key yields.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*boolean* = datatable.deletedatarow(*datarow*)", .Descrizione = MMain.NT.TR("LUA180")})

            'DATAFIELD
            Key = "datafield"
            ' The datafield group holds 5 entries; database.newdatafield() is the template that
            ' produces a *datafield*.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datafield.getvalue()", .Descrizione = MMain.NT.TR("LUA26")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "datafield.focus()", .Descrizione = MMain.NT.TR("LUA164")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "datafield.setvalue(*value*)", .Descrizione = MMain.NT.TR("LUA27")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datafield.name()", .Descrizione = MMain.NT.TR("LUA28")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datafield.type()", .Descrizione = MMain.NT.TR("LUA29")})

            'DATAROW
            Key = "datarow"
            ' The datarow group holds 4 entries. A *datarow* comes from adddatarow in the
            ' datatable, tableview and reporttable groups or from
            ' database.newdatarow(*tablename*).
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.getvalue(*columnname*)", .Descrizione = MMain.NT.TR("LUA32")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "datarow.setvalue(*columnname*,*value*)", .Descrizione = MMain.NT.TR("LUA33")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.tablename()", .Descrizione = MMain.NT.TR("LUA34")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = datarow.save()", .Descrizione = MMain.NT.TR("LUA35")})

            'DOCUMENT
            Key = "document"
            ' The document group holds 5 entries. The last three read page settings and are
            ' written without parentheses.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ' adddocument takes another *document* as its argument, so two documents built with
            ' createdocument can be combined before show() is called.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*document*.adddocument(*document*)", .Descrizione = MMain.NT.TR("LUA154")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*document*.show()", .Descrizione = MMain.NT.TR("LUA155")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *document*.landscape", .Descrizione = MMain.NT.TR("LUA156")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *document*.pagewidth", .Descrizione = MMain.NT.TR("LUA157")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *document*.pageheight", .Descrizione = MMain.NT.TR("LUA158")})

            'TABLEVIEW
            Key = "tableview"
            ' The tableview group holds 10 entries. Four of its commands repeat the datatable ones
            ' with the same description keys, and three repeat the dataview message commands.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "tableview.update()", .Descrizione = MMain.NT.TR("LUA31")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = tableview.countrows()", .Descrizione = MMain.NT.TR("LUA23")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = tableview.getrows()", .Descrizione = MMain.NT.TR("LUA24")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datarow* = tableview.adddatarow()", .Descrizione = MMain.NT.TR("LUA25")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*boolean* = tableview.deletedatarow(*datarow*)", .Descrizione = MMain.NT.TR("LUA180")})
            ' This is the reverse link of *dataview*.getatable: it returns a *dataview*, whose
            ' commands are under the "dataview" key.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview* = tableview.dataview()", .Descrizione = MMain.NT.TR("LUA30")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "tableview.showwarning(*message*)", .Descrizione = MMain.NT.TR("LUA7")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "tableview.showconfirm(*message*)", .Descrizione = MMain.NT.TR("LUA8")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "tableview.showerror(*message*)", .Descrizione = MMain.NT.TR("LUA9")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = tableview.tablename()", .Descrizione = MMain.NT.TR("LUA10")})

            'DATABASE
            Key = "database"
            ' The database group holds 22 entries. Its templates mix placeholders with literal
            ' values, such as true in accessorytable and viewcolumn.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = database.name()", .Descrizione = MMain.NT.TR("LUA36")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.createtable(*tablename*)", .Descrizione = MMain.NT.TR("LUA37")})
            ' The eight arguments are given only in this text, so it is the one place in this
            ' catalog that records their order for script writers.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.createfield(*tablename*,*fieldname*,*fieldlabel*,*fieldtype*,*widthtype*,*panelname*,*editable*,*displayable*)", .Descrizione = MMain.NT.TR("LUA38")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = database.fieldexist(*tablename*,*fieldname*)", .Descrizione = MMain.NT.TR("LUA39")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = database.tableexist(*tablename*)", .Descrizione = MMain.NT.TR("LUA40")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.accessorytable(*tablename*,true)", .Descrizione = MMain.NT.TR("LUA41")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.deletedatarowsql(*sql*)", .Descrizione = MMain.NT.TR("LUA42")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.deletedatarow(*datarow*)", .Descrizione = MMain.NT.TR("LUA43")})
            ' getsql returns a *datatable*, whose row commands are in the "datatable" group, while
            ' setsql is written as a plain call with no result.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datatable* = database.getsql(*sql*)", .Descrizione = MMain.NT.TR("LUA44")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.setsql(*sql*)", .Descrizione = MMain.NT.TR("LUA45")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datafield* = database.newdatafield()", .Descrizione = MMain.NT.TR("LUA46")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datarow* = database.newdatarow(*tablename*)", .Descrizione = MMain.NT.TR("LUA47")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.viewcolumn(*tablename*,*fieldname*,true)", .Descrizione = MMain.NT.TR("LUA48")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.addsyncbox(*tablename*,*gguid*)", .Descrizione = MMain.NT.TR("LUA49")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = database.getind(*tablename*)", .Descrizione = MMain.NT.TR("LUA145")})
            ' The argument here is written as value without asterisks, unlike the placeholders in
            ' the other entries; it is stored exactly as it stands.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*boolean* = database.dbnull(value)", .Descrizione = MMain.NT.TR("LUA160")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*document* = database.createdocument(*gguidprint*,*tablename*,*gguid*)", .Descrizione = MMain.NT.TR("LUA161")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*bool* = database.iscloud()", .Descrizione = MMain.NT.TR("LUA162")})
            ' The last four templates use names containing an underscore (subtable_, list_,
            ' date_), grouping related settings under one prefix.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.subtable_tablename(*tablename*,*fieldname*,*totablename*)", .Descrizione = MMain.NT.TR("LUA50")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.subtable_addpairing(*tablename*,*fieldname*,*fromvalue*,*tovalue*)", .Descrizione = MMain.NT.TR("LUA51")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.list_addvalue(*listname*,*value*)", .Descrizione = MMain.NT.TR("LUA52")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "database.date_format(*tablename*,*fieldname*,*format*)", .Descrizione = MMain.NT.TR("LUA53")})

            'OUTPUT
            Key = "output"
            ' The output group holds only 2 entries, print and clear.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "output.print(*value*)", .Descrizione = MMain.NT.TR("LUA54")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "output.clear()", .Descrizione = MMain.NT.TR("LUA55")})

            'UTILITY
            Key = "utility"
            ' The utility group holds 32 entries, the most of any group. Its templates cover file
            ' dialogs, ids, date arithmetic and string helpers.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.savefiledialog(*title*,*filter*,*filename*)", .Descrizione = MMain.NT.TR("LUA56")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.openfiledialog(*title*,*filter*,*filename*)", .Descrizione = MMain.NT.TR("LUA57")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*path* = utility.openfolderdialog()", .Descrizione = MMain.NT.TR("LUA58")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.tid()", .Descrizione = MMain.NT.TR("LUA59")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.gguid()", .Descrizione = MMain.NT.TR("LUA60")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.getnow()", .Descrizione = MMain.NT.TR("LUA61")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.formatdate(*timestamp*,*format*)", .Descrizione = MMain.NT.TR("LUA62")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.formatnum(*number*,*numberdecimal*)", .Descrizione = MMain.NT.TR("LUA63")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datetostring(*timestamp*)", .Descrizione = MMain.NT.TR("LUA64")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.urlencode(*link*)", .Descrizione = MMain.NT.TR("LUA181")})
            ' Description keys in this group are not in list order: datesecond, dateminute and
            ' datehour use LUA176 to LUA178, then the day, month and year readers use LUA165 to
            ' LUA167.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datesecond(*timestamp*)", .Descrizione = MMain.NT.TR("LUA176")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateminute(*timestamp*)", .Descrizione = MMain.NT.TR("LUA177")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datehour(*timestamp*)", .Descrizione = MMain.NT.TR("LUA178")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateday(*timestamp*)", .Descrizione = MMain.NT.TR("LUA165")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datemonth(*timestamp*)", .Descrizione = MMain.NT.TR("LUA166")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.dateyear(*timestamp*)", .Descrizione = MMain.NT.TR("LUA167")})
            ' createdate takes six parts, from years down to seconds, the same units read back by
            ' the date readers above and shifted by the dateadd commands below.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.createdate(*years*,*months*,*days*,*hours*,*minutes*,*seconds*)", .Descrizione = MMain.NT.TR("LUA175")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.datedifminutes(*timestampstart*,*timestampend*)", .Descrizione = MMain.NT.TR("LUA179")})
            ' The six dateadd templates use LUA168 to LUA173 in the same order they are listed.
            ' Each takes a *timestamp* and a *number* and returns a new *timestamp*.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateadddays(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA168")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddmonths(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA169")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddyears(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA170")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddhours(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA171")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddminutes(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA172")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*timestamp* = utility.dateaddseconds(*timestamp*,*number*)", .Descrizione = MMain.NT.TR("LUA173")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.tidtotimestamp(*tid*)", .Descrizione = MMain.NT.TR("LUA65")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.isnum(*value*)", .Descrizione = MMain.NT.TR("LUA66")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.convap(*value*)", .Descrizione = MMain.NT.TR("LUA67")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.convi(*value*)", .Descrizione = MMain.NT.TR("LUA174")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringwithspace(*value*,*space*)", .Descrizione = MMain.NT.TR("LUA68")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringreplace(*expression*,*find*,*replacement*)", .Descrizione = MMain.NT.TR("LUA69")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = utility.stringtrim(*expression*)", .Descrizione = MMain.NT.TR("LUA70")})
            ' regex returns a *list*, like the list-returning commands in the program group.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = utility.regex(*expression*,*value*)", .Descrizione = MMain.NT.TR("LUA180")})

            'PROGRAM
            Key = "program"
            ' The program group holds 23 entries. Its newdataform, newdataview, newfileinfo and
            ' newxmldocument templates return objects whose commands are in the dataform,
            ' dataview, fileinfo and xmldocument groups.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = program.type()", .Descrizione = MMain.NT.TR("LUA71")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataform* = program.newdataform()", .Descrizione = MMain.NT.TR("LUA72")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*dataview* = program.newdataview(*tablename*,*gguid*)", .Descrizione = MMain.NT.TR("LUA73")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*fileinfo* = program.newfileinfo(*pathfile*)", .Descrizione = MMain.NT.TR("LUA74")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "program.refreshsection(*tablename*)", .Descrizione = MMain.NT.TR("LUA75")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.listlocalusers()", .Descrizione = MMain.NT.TR("LUA76")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.listglobalusers()", .Descrizione = MMain.NT.TR("LUA77")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.listnamedatabases()", .Descrizione = MMain.NT.TR("LUA78")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.listpathdatabases()", .Descrizione = MMain.NT.TR("LUA79")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = program.getusername()", .Descrizione = MMain.NT.TR("LUA111")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = program.getuserid()", .Descrizione = MMain.NT.TR("LUA112")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = program.useradmin()", .Descrizione = MMain.NT.TR("LUA113")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = program.usertoken()", .Descrizione = MMain.NT.TR("LUA182")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument* = program.newxmldocument()", .Descrizione = MMain.NT.TR("LUA80")})
            ' loadxmldocument appears twice, with and without *path*. Each form has its own
            ' description key (LUA81 and LUA82) and is a separate entry in the list.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument* = program.loadxmldocument(*path*)", .Descrizione = MMain.NT.TR("LUA81")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument* = program.loadxmldocument()", .Descrizione = MMain.NT.TR("LUA82")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "program.showwarning(*message*)", .Descrizione = MMain.NT.TR("LUA7")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "program.showconfirm(*message*)", .Descrizione = MMain.NT.TR("LUA8")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "program.showerror(*message*)", .Descrizione = MMain.NT.TR("LUA9")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.geocoding(*address_string*)", .Descrizione = MMain.NT.TR("LUA108")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.geocodingreverse(*lat*,*lng*)", .Descrizione = MMain.NT.TR("LUA109")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = program.geolocation()", .Descrizione = MMain.NT.TR("LUA110")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "program.forcesync()", .Descrizione = MMain.NT.TR("LUA163")})

            'XMLDOCUMENT
            Key = "xmldocument"
            ' The xmldocument group holds 9 entries, several of which are paired forms of the same
            ' command with different arguments.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.appendchild(*element*)", .Descrizione = MMain.NT.TR("LUA83")})
            ' Same command name as the entry above, but with *target* and *data* arguments; the
            ' two forms have different description keys.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.appendchild(*target*,*data*)", .Descrizione = MMain.NT.TR("LUA84")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.createelement(*elementname*)", .Descrizione = MMain.NT.TR("LUA85")})
            ' The three-argument form adds *prefix* and *url* around *elementname*; the
            ' createattribute pair below follows the same pattern.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.createelement(*prefix*,*elementname*,*url*)", .Descrizione = MMain.NT.TR("LUA86")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.getelementbyname(*elementname*)", .Descrizione = MMain.NT.TR("LUA87")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmldocument*.getelementsbyname(*elementname*)", .Descrizione = MMain.NT.TR("LUA88")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute* = *xmldocument*.createattribute(*attributename*)", .Descrizione = MMain.NT.TR("LUA89")})
            ' Both createattribute forms use LUA89, so unlike the createelement pair they show the
            ' same description text.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute* = *xmldocument*.createattribute(*prefix*,*attributename*,*url*)", .Descrizione = MMain.NT.TR("LUA89")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmldocument*.save(*filename*)", .Descrizione = MMain.NT.TR("LUA90")})

            'XMLELEMENT
            Key = "xmlelement"
            ' The xmlelement group holds 8 entries. The getelementbyname and getelementsbyname
            ' templates here mirror those of the xmldocument group, using their own keys LUA97 and
            ' LUA98.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*list* = *xmlelement*.getattributes()", .Descrizione = MMain.NT.TR("LUA91")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.appendattribute(*xmlattribute*)", .Descrizione = MMain.NT.TR("LUA92")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.removeattribute(*xmlattribute*)", .Descrizione = MMain.NT.TR("LUA93")})
            ' appendchild takes another *xmlelement*, so elements from createelement can be nested
            ' before being attached to the document.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.appendchild(*xmlelement*)", .Descrizione = MMain.NT.TR("LUA94")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement*.setvalue(*value*)", .Descrizione = MMain.NT.TR("LUA95")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *xmlelement*.getvalue()", .Descrizione = MMain.NT.TR("LUA96")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmlelement*.getelementbyname(*elementname*)", .Descrizione = MMain.NT.TR("LUA97")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlelement* = *xmlelement*.getelementsbyname(*elementname*)", .Descrizione = MMain.NT.TR("LUA98")})

            'XMLATTRIBUTE
            Key = "xmlattribute"
            ' The xmlattribute group holds 2 entries, a setter and a getter; an *xmlattribute*
            ' comes from *xmldocument*.createattribute.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*xmlattribute*.setvalue(*value*)", .Descrizione = MMain.NT.TR("LUA99")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *xmlattribute*.getvalue()", .Descrizione = MMain.NT.TR("LUA100")})

            'FILEINFO
            Key = "fileinfo"
            ' The fileinfo group holds 4 entries; a *fileinfo* comes from
            ' program.newfileinfo(*pathfile*).
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.name()", .Descrizione = MMain.NT.TR("LUA101")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.dimension()", .Descrizione = MMain.NT.TR("LUA102")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.convertfiletobase64()", .Descrizione = MMain.NT.TR("LUA103")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = *fileinfo*.convertfiletobase64zip()", .Descrizione = MMain.NT.TR("LUA104")})

            'ERRORN
            Key = "errorn"
            ' The errorn group holds 2 entries, both written as member reads without parentheses.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "errorn.errorcode", .Descrizione = MMain.NT.TR("LUA105")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "errorn.errormessage", .Descrizione = MMain.NT.TR("LUA106")})

            'TABLE
            Key = "table"
            ' The table group holds a single entry, table.insert. Like every other group, it is
            ' reached by the lowercase key "table".
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "table.insert(*table*,*object*)", .Descrizione = MMain.NT.TR("LUA107")})

            'REPORTTABLE
            Key = "reporttable"
            ' The reporttable group holds 12 entries: two clear commands, seven column builders
            ' and the three row commands shared with datatable and tableview.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.clearcolumns()", .Descrizione = MMain.NT.TR("LUA118")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.clearrows()", .Descrizione = MMain.NT.TR("LUA119")})
            ' The seven add...column templates share the first four arguments (*fieldname*,
            ' *caption*, *width*, *visible*).
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.addtextcolumn(*fieldname*,*caption*,*width*,*visible*)", .Descrizione = MMain.NT.TR("LUA120")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.addcheckcolumn(*fieldname*,*caption*,*width*,*visible*)", .Descrizione = MMain.NT.TR("LUA121")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.adddatecolumn(*fieldname*,*caption*,*width*,*visible*)", .Descrizione = MMain.NT.TR("LUA122")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.addhourcolumn(*fieldname*,*caption*,*width*,*visible*)", .Descrizione = MMain.NT.TR("LUA123")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.adddatehourcolumn(*fieldname*,*caption*,*width*,*visible*)", .Descrizione = MMain.NT.TR("LUA124")})
            ' The number and currency columns add *precision* and *sum* after the four shared
            ' arguments.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.addnumbercolumn(*fieldname*,*caption*,*width*,*visible*,*precision*,*sum*)", .Descrizione = MMain.NT.TR("LUA125")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "reporttable.addcurrencycolumn(*fieldname*,*caption*,*width*,*visible*,*precision*,*sum*)", .Descrizione = MMain.NT.TR("LUA126")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = reporttable.countrows()", .Descrizione = MMain.NT.TR("LUA23")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = reporttable.getrows()", .Descrizione = MMain.NT.TR("LUA24")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*datarow* = reporttable.adddatarow()", .Descrizione = MMain.NT.TR("LUA25")})

            'FILTERTABLE
            Key = "filtertable"
            ' The filtertable group holds 11 entries, the last of the twenty groups built in this
            ' block.
            ElencoComandiLUA.Add(Key, New List(Of TipComandoLua))
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.clear()", .Descrizione = MMain.NT.TR("LUA127")})
            ' addcategoryrow takes only a *caption*, while every other add...row template starts
            ' with a *key*; getvalue and setvalue read and write rows by that key.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addcategoryrow(*caption*)", .Descrizione = MMain.NT.TR("LUA128")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.adddaterow(*key*,*caption*)", .Descrizione = MMain.NT.TR("LUA129")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addcheckrow(*key*,*caption*)", .Descrizione = MMain.NT.TR("LUA130")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addintegerrow(*key*,*caption*)", .Descrizione = MMain.NT.TR("LUA131")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addnumberrow(*key*,*caption*,*precision*)", .Descrizione = MMain.NT.TR("LUA132")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addtextrow(*key*,*caption*)", .Descrizione = MMain.NT.TR("LUA133")})
            ' addsubtablerow is the only row template with *tablename* and *filter*, and
            ' addlistrow the only one with *values*; addnumberrow alone adds *precision*.
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addsubtablerow(*key*,*caption*,*tablename*,*filter*)", .Descrizione = MMain.NT.TR("LUA134")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.addlistrow(*key*,*caption*,*values*)", .Descrizione = MMain.NT.TR("LUA135")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "*value* = filtertable.getvalue(*key*)", .Descrizione = MMain.NT.TR("LUA136")})
            ElencoComandiLua(Key).Add(New TipComandoLua With {.Comando = "filtertable.setvalue(*key*,*value*)", .Descrizione = MMain.NT.TR("LUA137")})

        End If

        ' ContainsKey guards the indexer, so an unknown name never reaches it. For example,
        ' "Utility" becomes "utility", is found and returns the 32-entry list, while "reportview"
        ' is not a key and falls through to the empty list.
        If ElencoComandiLua.ContainsKey(LCase(Oggetto)) Then
            ' LCase is applied again here with the same input, so it selects the key that
            ' ContainsKey just confirmed.
            Return ElencoComandiLUA(LCase(Oggetto))
        End If

        ' A new empty list is returned and not stored, so callers can always iterate the result
        ' without a null check, and an unknown name never adds a key or changes the catalog's
        ' Count.
        Return New List(Of TipComandoLua)

    End Function

End Class
