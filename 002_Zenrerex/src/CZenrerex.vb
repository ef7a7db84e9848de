Imports System.Data.OleDb

''' <summary>
''' The object handed to every plug-in (MMain.N4, set as N4 on each loaded DLL): the open
''' database, plus the error, card and table wrappers that the program passes to plug-in calls.
''' Public, because plug-in DLLs are compiled against the program.
''' </summary>
Public Class CZenrerex
    Public Database As New CDatabase

    Public Class CDatabase
        ''' <summary>
        ''' The open system's connection, set when a system is opened (CSistema.ApriSistema).
        ''' </summary>
        Public CN As OleDbConnection
    End Class

    Public Class CError
        Public Message As String = ""
    End Class

    Public Class CDetail
        Friend Dettaglio As IDettaglio
    End Class

    Public Class CTableView
        Friend Tabella As CTabella
    End Class
End Class
