' Stand-in for Microsoft's DAO/Jet engine, which is reached through COM and cannot be had here.
' A database is one SQLite file (Mono.Data.Sqlite); only the members BrasaNor calls are here.

Public Enum RecordsetTypeEnum
    dbOpenDynaset = 2
End Enum

Public Class DBEngine
    Private ReadOnly Workspace As New Workspace

    Public ReadOnly Property Workspaces(ByVal Index As Integer) As Workspace
        Get
            Return Workspace
        End Get
    End Property
End Class

Public Class Workspace

    Public Function OpenDatabase(ByVal Name As String) As Database
        Dim Path As String = Database.FindFile(Name)
        If Path Is Nothing Then Throw Database.JetError(3024, "Could not find file '" & Name & "'.")
        Return New Database(Path)
    End Function

    Public Function CreateDatabase(ByVal Name As String, ByVal Locale As String) As Database
        If Database.FindFile(Name) IsNot Nothing Then Throw Database.JetError(3204, "Database already exists.")
        Dim Path As String = Name.Replace("\"c, IO.Path.DirectorySeparatorChar)
        SqliteConnection.CreateFile(Path)
        Return New Database(Path)
    End Function
End Class
