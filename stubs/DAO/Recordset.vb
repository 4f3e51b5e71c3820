' Stand-in for Microsoft's DAO/Jet engine: a dynaset over one table of a SQLite file. It keeps the
' keys of its rows (SQLite rowids) and reads a row when it becomes current, so it sees the changes
' made through it and through other recordsets; SQLite evaluates the Jet criteria of the Find
' methods.

Public Class Recordset
    Private ReadOnly Db As Database
    Private ReadOnly Table As String
    Private ReadOnly KeySql As String
    Private ReadOnly Columns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private Keys As New List(Of Long)
    Private Position As Integer = -1
    Private Current As Dictionary(Of String, Object)
    Private Buffer As Dictionary(Of String, Object)
    Private Adding As Boolean
    Public ReadOnly Fields As Fields
    Public NoMatch As Boolean

    ' Source is a table name or a SELECT on one table.
    Friend Sub New(ByVal Db As Database, ByVal Source As String)
        Me.Db = Db
        Fields = New Fields(Me)
        Dim Sel As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(Source, "^\s*select\s.*?\sfrom\s+\[?([^\s\]]+)\]?(.*)$", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        Table = If(Sel.Success, Sel.Groups(1).Value, Source)
        KeySql = "SELECT rowid FROM [" & Table & "]" & If(Sel.Success, Sel.Groups(2).Value, "")
        For Each Col As Dictionary(Of String, Object) In Db.Query("PRAGMA table_info('" & Table.Replace("'", "''") & "')")
            Columns(CStr(Col("name"))) = Database.DaoType(CStr(Col("type")))
        Next
        Requery()
    End Sub

    Public ReadOnly Property RecordCount As Integer
        Get
            ' DAO's RecordCount on a dynaset counts only the rows reached so far until MoveLast.
            ' This stub counts every row this recordset has not deleted, since a key set to 0 by
            ' Delete is left out.
            Return Keys.Where(Function(k) k > 0).Count()
        End Get
    End Property

    Public Sub Requery()
        Keys = Db.Query(KeySql).Select(Function(r) CLng(r("rowid"))).ToList()
        Position = If(Keys.Count > 0, 0, -1)
        Load()
    End Sub

    Private Sub Load()
        Current = Nothing
        If Position < 0 OrElse Position >= Keys.Count OrElse Keys(Position) <= 0 Then Exit Sub
        Dim Rows As List(Of Dictionary(Of String, Object)) = Db.Query("SELECT * FROM [" & Table & "] WHERE rowid = @p0", Keys(Position))
        If Rows.Count = 0 Then Exit Sub
        Current = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each Col As KeyValuePair(Of String, Object) In Rows(0)
            Current(Col.Key) = Database.ToType(Col.Value, Columns(Col.Key))
        Next
    End Sub

    Public Sub FindFirst(ByVal Criteria As String)
        Find(Criteria, 0)
    End Sub

    Public Sub FindNext(ByVal Criteria As String)
        Find(Criteria, Position + 1)
    End Sub

    ' The first row from Start on that meets the criteria becomes current; with none, NoMatch is
    ' set and the current row stays. Jet's left(Field, n) is SQLite's substr(Field, 1, n).
    Private Sub Find(ByVal Criteria As String, ByVal Start As Integer)
        ' Only left() is rewritten. Other Jet syntax, such as # date literals or the * wildcard of
        ' Like, reaches SQLite as written, where Jet would read it differently.
        Dim Sql As String = Text.RegularExpressions.Regex.Replace(Criteria, "\bleft\s*\(([^,()]+),", "substr($1, 1,", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim Matches As New HashSet(Of Long)(Db.Query("SELECT rowid FROM [" & Table & "] WHERE " & Sql).Select(Function(r) CLng(r("rowid"))))
        For i As Integer = Math.Max(Start, 0) To Keys.Count - 1
            If Matches.Contains(Keys(i)) Then
                Position = i
                Load()
                NoMatch = False
                Exit Sub
            End If
        Next
        NoMatch = True
    End Sub

    Friend Function GetValue(ByVal Name As String) As Object
        If Not Columns.ContainsKey(Name) Then Throw Database.JetError(3265, "Item not found in this collection.")
        If Buffer IsNot Nothing AndAlso Buffer.ContainsKey(Name) Then Return Buffer(Name)
        If Adding Then Return DBNull.Value
        If Current Is Nothing Then Throw Database.JetError(3021, "No current record.")
        Return Current(Name)
    End Function

    Friend Sub SetValue(ByVal Name As String, ByVal Value As Object)
        If Not Columns.ContainsKey(Name) Then Throw Database.JetError(3265, "Item not found in this collection.")
        If Buffer Is Nothing Then Throw Database.JetError(3020, "Update or CancelUpdate without AddNew or Edit.")
        Buffer(Name) = Database.ToType(Value, Columns(Name))
    End Sub

    Public Sub AddNew()
        Buffer = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Adding = True
    End Sub

    Public Sub Edit()
        If Current Is Nothing Then Throw Database.JetError(3021, "No current record.")
        Buffer = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Adding = False
    End Sub

    ' After an added row is saved, the row current before AddNew is current again, as in Jet.
    Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
        ' UpdateType and Force are ignored in this stub.
        If Buffer Is Nothing Then Throw Database.JetError(3020, "Update or CancelUpdate without AddNew or Edit.")
        Dim Names As List(Of String) = Buffer.Keys.ToList()
        Dim Values As Object() = Names.Select(Function(n) Buffer(n)).ToArray()
        If Adding Then
            Dim Sql As String = If(Names.Count = 0, "INSERT INTO [" & Table & "] DEFAULT VALUES",
                "INSERT INTO [" & Table & "] ([" & String.Join("], [", Names) & "]) VALUES (" & String.Join(", ", Names.Select(Function(n, i) "@p" & i)) & ")")
            Keys.Add(CLng(Db.Query(Sql & "; SELECT last_insert_rowid() AS rowid", Values)(0)("rowid")))
        ElseIf Names.Count > 0 Then
            Db.Query("UPDATE [" & Table & "] SET " & String.Join(", ", Names.Select(Function(n, i) "[" & n & "] = @p" & i)) & " WHERE rowid = " & Keys(Position), Values)
        End If
        Buffer = Nothing
        Adding = False
        Load()
    End Sub

    Public Sub Delete()
        If Current Is Nothing Then Throw Database.JetError(3021, "No current record.")
        Db.Query("DELETE FROM [" & Table & "] WHERE rowid = @p0", Keys(Position))
        Keys(Position) = 0
        ' After Delete, reading a field here raises 3021, because Current is cleared. DAO instead
        ' raises 3167, "Record is deleted", until the position moves.
        Current = Nothing
    End Sub
End Class
