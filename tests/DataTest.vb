<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test works in a data folder of its own (SHDATI), which is also the current folder.
Public MustInherit Class DataTest
    Implements IDisposable

    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "brasanor-" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("SHDATI", Folder & "/")
        Environment.CurrentDirectory = Folder
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Folder, True)
    End Sub

    ' Makes every database from the definition file that ships beside the program.
    Protected Shared Sub MakeDatabases()
        CreazioneDatabase1(Path.Combine(Application.StartupPath, "BrasaNor"))
    End Sub

    Protected Shared Function Open(ByVal File As String, ByVal Source As String) As Recordset
        Return DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & File & ".mdb").OpenRecordset(Source, RecordsetTypeEnum.dbOpenDynaset)
    End Function

    ' Adds one row, given field names and values in pairs.
    Protected Shared Sub Add(ByVal File As String, ByVal Table As String, ParamArray NamesAndValues() As Object)
        Dim Rs As Recordset = Open(File, Table)
        Rs.AddNew()
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Rs.Fields(NamesAndValues(i)).Value = NamesAndValues(i + 1)
        Next
        Rs.Update()
    End Sub

    ' A port on 127.0.0.1 where nothing listens.
    Protected Shared Function FreePort() As Integer
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, Net.IPEndPoint).Port
        Probe.Stop()
        Return Port
    End Function

    ' Runs Work, answering each message box it opens (they are modal); returns their texts.
    Protected Shared Function Answering(ByVal Work As Action) As List(Of String)
        Dim Texts As New List(Of String)
        Using Clicker As New Timer With {.Interval = 50}
            AddHandler Clicker.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                        Texts.Add(CStr(Box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Box)))
                        Box.Close()
                    Next
                End Sub
            Clicker.Start()
            Work()
        End Using
        Return Texts
    End Function
End Class
