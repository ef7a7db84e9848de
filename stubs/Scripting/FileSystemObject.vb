' Stand-in for the COM class Scripting.FileSystemObject (there is no COM here): the drive members that
' LeggiSerialePC calls. CreateObject("Scripting.FileSystemObject") finds this class by its ProgId.
' A "drive" is the mounted volume that holds a path; its serial number is the volume's file system id.
Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    ''' <summary>The mount point of the volume that holds Percorso.</summary>
    Public Function GetDriveName(Percorso As String) As String
        Dim Pieno As String = IO.Path.GetFullPath(Replace(Percorso, "\", "/")).TrimEnd("/"c) & "/"
        Dim Migliore As String = "/"
        For Each Riga As String In IO.File.ReadAllLines("/proc/self/mountinfo")
            Dim Punto As String = Riga.Split(" "c)(4).Replace("\040", " ")
            If Pieno.StartsWith(Punto.TrimEnd("/"c) & "/") AndAlso Punto.Length > Migliore.Length Then Migliore = Punto
        Next
        Return Migliore
    End Function

    Public Function GetDrive(NomeDrive As String) As Drive
        Return New Drive With {.Path = NomeDrive}
    End Function

    Public Class Drive
        Public Path As String

        Public ReadOnly Property IsReady As Boolean
            Get
                Return IO.Directory.Exists(Path)
            End Get
        End Property

        ''' <summary>The volume's 32-bit serial: the low half of its file system id (statvfs f_fsid).</summary>
        Public ReadOnly Property SerialNumber As Integer
            Get
                ' struct statvfs (64-bit Linux): eight unsigned longs, then f_fsid.
                Dim Dati(31) As Long
                If statvfs(Path, Dati) <> 0 Then Throw New IO.IOException("statvfs " & Path)
                Return BitConverter.ToInt32(BitConverter.GetBytes(Dati(8)), 0)
            End Get
        End Property

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function statvfs(path As String, buf As Long()) As Integer
        End Function
    End Class
End Class
