' Stand-in for Microsoft's DAO/Jet engine: a database, its table definitions and fields, kept in
' one SQLite file. No connection, reader or lock stays open between calls, so several Database
' objects on one file can all write, as with Jet.

Public Class Database
    Friend ReadOnly Path As String
    Public ReadOnly TableDefs As TableDefs

    Friend Sub New(ByVal Path As String)
        Me.Path = Path
        TableDefs = New TableDefs(Me)
    End Sub

    Public Function OpenRecordset(ByVal Source As String, Optional ByVal Type As RecordsetTypeEnum = RecordsetTypeEnum.dbOpenDynaset) As Recordset
        Return New Recordset(Me, Source)
    End Function

    Public Function CreateTableDef(ByVal Name As String) As TableDef
        Return New TableDef(Me, Name, False)
    End Function

    Public Sub Close()
    End Sub

    ' Runs one SQL text with its values as parameters @p0, @p1, ... and returns the rows it gives,
    ' each a dictionary from column name (any case) to value.
    Friend Function Query(ByVal Sql As String, ParamArray Values() As Object) As List(Of Dictionary(Of String, Object))
        Dim Rows As New List(Of Dictionary(Of String, Object))
        Using Cnn As New SqliteConnection("Data Source=" & Path)
            Cnn.Open()
            Using Cmd As New SqliteCommand(Sql, Cnn)
                For i As Integer = 0 To Values.Length - 1
                    Cmd.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Using Rd As SqliteDataReader = Cmd.ExecuteReader()
                    While Rd.Read()
                        Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To Rd.FieldCount - 1
                            Row(Rd.GetName(i)) = Rd.GetValue(i)
                        Next
                        Rows.Add(Row)
                    End While
                End Using
            End Using
        End Using
        Return Rows
    End Function

    ' A path finds an existing file whose name differs only in case, as on Windows.
    Friend Shared Function FindFile(ByVal Name As String) As String
        Dim Wanted As String = Name.Replace("\"c, IO.Path.DirectorySeparatorChar)
        If IO.File.Exists(Wanted) Then Return Wanted
        Dim Folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Wanted))
        If Not IO.Directory.Exists(Folder) Then Return Nothing
        Return IO.Directory.GetFiles(Folder).FirstOrDefault(Function(f) String.Equals(IO.Path.GetFileName(f), IO.Path.GetFileName(Wanted), StringComparison.OrdinalIgnoreCase))
    End Function

    ' Jet's errors reach an On Error handler with their own number through the HRESULT.
    Friend Shared Function JetError(ByVal Number As Integer, ByVal Message As String) As Runtime.InteropServices.COMException
        Return New Runtime.InteropServices.COMException(Message, &H800A0000 Or Number)
    End Function

    ' DAO type codes and the SQLite column types that hold them; text compares without regard to
    ' case, as in Jet.
    Friend Shared Function SqlType(ByVal DaoType As Integer, ByVal Size As Integer) As String
        Select Case DaoType
            Case 1 : Return "BIT"
            Case 2 : Return "TINYINT"
            Case 3 : Return "SMALLINT"
            Case 4 : Return "INTEGER"
            Case 5 : Return "CURRENCY"
            Case 6 : Return "FLOAT"
            Case 7 : Return "DOUBLE"
            Case 8 : Return "DATETIME"
            Case 12 : Return "NTEXT COLLATE NOCASE"
            Case Else : Return "VARCHAR(" & If(Size > 0, Size, 255) & ") COLLATE NOCASE"
        End Select
    End Function

    Friend Shared Function DaoType(ByVal SqlType As String) As Integer
        Select Case Split(SqlType.ToUpperInvariant(), "(")(0).Trim()
            Case "BIT" : Return 1
            Case "TINYINT" : Return 2
            Case "SMALLINT" : Return 3
            Case "INTEGER" : Return 4
            Case "CURRENCY" : Return 5
            Case "FLOAT" : Return 6
            Case "DOUBLE" : Return 7
            Case "DATETIME" : Return 8
            Case "NTEXT" : Return 12
            Case Else : Return 10
        End Select
    End Function

    ' Converts a value to a field's type as Jet does on write ("2" into a number, a currency text
    ' into Currency); Null stays Null.
    Friend Shared Function ToType(ByVal Value As Object, ByVal DaoType As Integer) As Object
        If Value Is Nothing OrElse IsDBNull(Value) Then Return DBNull.Value
        Select Case DaoType
            Case 1 : Return CBool(Value)
            Case 2 : Return CByte(Value)
            Case 3 : Return CShort(Value)
            Case 4 : Return CInt(Value)
            Case 5 : Return CDec(Value)
            Case 6 : Return CSng(Value)
            Case 7 : Return CDbl(Value)
            Case 8 : Return CDate(Value)
            Case Else : Return CStr(Value)
        End Select
    End Function
End Class

Public Class TableDefs
    Private ReadOnly Db As Database

    Friend Sub New(ByVal Db As Database)
        Me.Db = Db
    End Sub

    ' A missing table raises Jet's error 3265, "Item not found in this collection".
    Default Public ReadOnly Property Item(ByVal Name As String) As TableDef
        Get
            If Db.Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name = @p0 COLLATE NOCASE", Name).Count = 0 Then
                Throw Database.JetError(3265, "Item not found in this collection.")
            End If
            Return New TableDef(Db, Name, True)
        End Get
    End Property

    Public Sub Append(ByVal Obj As TableDef)
        Obj.Create()
    End Sub
End Class

Public Class TableDef
    Private ReadOnly Db As Database
    Private ReadOnly Name As String
    Private Created As Boolean
    Private ReadOnly Pending As New List(Of String)
    Public ReadOnly Fields As Fields

    Friend Sub New(ByVal Db As Database, ByVal Name As String, ByVal Created As Boolean)
        Me.Db = Db
        Me.Name = Name
        Me.Created = Created
        Fields = New Fields(Me)
    End Sub

    Public Function CreateField(ByVal Name As String, ByVal Type As Integer, ByVal Size As Integer) As Field
        Return New Field(Nothing, "[" & Name & "] " & Database.SqlType(Type, Size))
    End Function

    ' On a table that exists the column is added at once; a column appended twice raises Jet's
    ' error 3191, "Cannot define field more than once".
    Friend Sub AppendField(ByVal Obj As Field)
        If Created Then
            Try
                Db.Query("ALTER TABLE [" & Name & "] ADD COLUMN " & Obj.Name)
            Catch Ex As SqliteException When Ex.Message.Contains("duplicate column")
                Throw Database.JetError(3191, "Cannot define field more than once.")
            End Try
        Else
            Pending.Add(Obj.Name)
        End If
    End Sub

    Friend Sub Create()
        Db.Query("CREATE TABLE [" & Name & "] (" & String.Join(", ", Pending) & ")")
        Created = True
    End Sub
End Class

Public Class Fields
    Private ReadOnly Owner As Object

    Friend Sub New(ByVal Owner As Object)
        Me.Owner = Owner
    End Sub

    Default Public ReadOnly Property Item(ByVal Name As String) As Field
        Get
            Return New Field(CType(Owner, Recordset), Name)
        End Get
    End Property

    Public Sub Append(ByVal Obj As Field)
        CType(Owner, TableDef).AppendField(Obj)
    End Sub
End Class

' A field of a recordset reads and writes its current row; one made by CreateField holds the
' column's definition in its name.
Public Class Field
    Private ReadOnly Rs As Recordset
    Friend ReadOnly Name As String

    Friend Sub New(ByVal Rs As Recordset, ByVal Name As String)
        Me.Rs = Rs
        Me.Name = Name
    End Sub

    Public Property Value As Object
        Get
            Return Rs.GetValue(Name)
        End Get
        Set(ByVal NewValue As Object)
            Rs.SetValue(Name, NewValue)
        End Set
    End Property
End Class
