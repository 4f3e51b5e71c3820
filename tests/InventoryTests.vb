' Pushing availability: ModifyInventory on an export file, with the TaltaVio stand-in listening.
Public Class InventoryTests
    Inherits DataTest

    ''' <summary>
    ''' The local TaltaVio service that each test starts on a port of its own; Dispose closes it
    ''' before the base class deletes the test folder.
    ''' </summary>
    Private ReadOnly Service As Net.HttpListener
    Private ReadOnly Address As String
    ''' <summary>
    ''' This folder sits beside the program, not in the per-test folder, so the constructor empties
    ''' it; each test's Single() lookups then find only the files written by that test.
    ''' </summary>
    Private ReadOnly ExportFolder As String = Path.Combine(Application.StartupPath, "EXPORT")
    Private ReadOnly Tomorrow As Date = Date.Today.AddDays(1)

    ''' <summary>
    ''' The steps run in this order. The service starts, TALTAVIO points at its "/v1/" root, the
    ''' databases are made, and room codes 11 and 12 are mapped to DBL and SGL so that export codes
    ''' become room ids.
    ''' </summary>
    Public Sub New()
        Dim Port As Integer = FreePort()
        Service = TaltaVio.TaltaVio.Start(Port, "7", "hotel", "segreta")
        Address = "http://127.0.0.1:" & Port & "/v1/"
        Environment.SetEnvironmentVariable("TALTAVIO", Address)

        MakeDatabases()
        Add("SH_IB_Base", "Rooms", "RoomCode", 11, "RoomLevel", 1, "RoomCodeSH", "DBL")
        Add("SH_IB_Base", "Rooms", "RoomCode", 12, "RoomLevel", 1, "RoomCodeSH", "SGL")
        Directory.CreateDirectory("IMPOSTAZIONI")
        ' The setup file holds the same three account values the service was started with; the
        ' tests read the file's absence as the reason nothing is sent.
        File.WriteAllText("IMPOSTAZIONI/SH_IB_Setup.txt", "hotel" & vbCrLf & "segreta" & vbCrLf & "7" & vbCrLf)
        If Directory.Exists(ExportFolder) Then Directory.Delete(ExportFolder, True)
        Directory.CreateDirectory(ExportFolder)
    End Sub

    Public Overrides Sub Dispose()
        Service.Close()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Writes the lines into the current (test) folder and gives back the full path that
    ''' ModifyInventory reads.
    ''' </summary>
    Private Shared Function Export(ParamArray Lines() As String) As String
        File.WriteAllLines("export.csv", Lines)
        Return Path.Combine(Environment.CurrentDirectory, "export.csv")
    End Function

    ''' <summary>
    ''' The escaped slashes keep "/" whatever the culture's date separator, so 5 March 2027 becomes
    ''' "05/03/2027".
    ''' </summary>
    Private Shared Function Day(ByVal Value As Date) As String
        Return Value.ToString("dd\/MM\/yyyy")
    End Function

    ''' <summary>
    ''' The default instance of the form. After ModifyInventory, the tests read the request from its
    ''' TextBox1 and the answer from its TextBox2.
    ''' </summary>
    Private Shared ReadOnly Property Window As BrasaNorDT
        Get
            Return Global.BrasaNor.My.MyProject.Forms.BrasaNorDT
        End Get
    End Property

    ''' <summary>
    ''' Asks the service, with the same account, what availability it now holds.
    ''' </summary>
    Private Function Held() As String
        Return SendGetRequest(Address & "GetAvailability.cfm", "hotel", "segreta", "7")
    End Function

    <Fact>
    Public Sub ModifyInventorySendsTheExportShowsBothSidesAndSavesThem()
        ' Each line holds a date, a room code, a kind and then one value per consecutive day.
        ' "DBL,Avail,3,2" gives 3 for tomorrow and 2 for the day after, and the Price line never
        ' turns into availability.
        ModifyInventory(Export(Day(Tomorrow) & ",DBL,Avail,3,2,", Day(Tomorrow) & ",DBL,Price,90,95,", Day(Tomorrow) & ",SGL,Avail,1,"))

        Dim Sent As String = Window.TextBox1.Text
        Assert.Contains("<password>segreta</password>", Sent)
        Assert.Contains("<roomid>11</roomid>      <from>" & Tomorrow.ToString("yyyyMMdd") & "</from>", Sent)
        Assert.Contains("<status>OK</status>", Window.TextBox2.Text)

        ' The saved request shows the password as asterisks. The saved response equals the answer
        ' shown in TextBox2.
        Dim Saved As String = File.ReadAllText(Directory.GetFiles(ExportFolder, "PostDispo_*.xml").Single())
        Assert.Contains("<password>*****</password>", Saved)
        Assert.DoesNotContain("segreta", Saved)
        Assert.Equal(Window.TextBox2.Text.Trim(), File.ReadAllText(Directory.GetFiles(ExportFolder, "PostDispoResponse_*.xml").Single()).Trim())

        Dim Stand As String = Held()
        Assert.Contains("roomid=""11"" day=""" & Tomorrow.ToString("yyyyMMdd") & """ availability=""3""", Stand)
        Assert.Contains("roomid=""11"" day=""" & Tomorrow.AddDays(1).ToString("yyyyMMdd") & """ availability=""2""", Stand)
        Assert.Contains("roomid=""12"" day=""" & Tomorrow.ToString("yyyyMMdd") & """ availability=""1""", Stand)
        Assert.DoesNotContain("availability=""90""", Stand)
    End Sub

    <Fact>
    Public Sub WithoutTheSetupFileNothingIsSent()
        File.Delete("IMPOSTAZIONI/SH_IB_Setup.txt")
        ' Without the setup file there is exactly one message box, the export folder stays empty
        ' and the service holds no room.
        Dim Messages As List(Of String) = Answering(Sub() ModifyInventory(Export(Day(Tomorrow) & ",DBL,Avail,3,")))
        Assert.Equal({"File di configurazione non trovato!"}, Messages)
        Assert.Empty(Directory.GetFiles(ExportFolder))
        Assert.DoesNotContain("<room ", Held())
    End Sub

    <Fact>
    Public Sub AnUnreachableServiceGivesItsFailureAsTheAnswer()
        ' This points TALTAVIO at a port where nothing listens. The answer then carries no status,
        ' yet it is still shown and saved.
        Environment.SetEnvironmentVariable("TALTAVIO", "http://127.0.0.1:" & FreePort() & "/v1/")
        ModifyInventory(Export(Day(Tomorrow) & ",DBL,Avail,3,"))
        Assert.DoesNotContain("<status>", Window.TextBox2.Text)
        Assert.Equal(Window.TextBox2.Text.Trim(), File.ReadAllText(Directory.GetFiles(ExportFolder, "PostDispoResponse_*.xml").Single()).Trim())
    End Sub

    <Fact>
    Public Sub APastExportSendsNoRoomAndAnUnknownCodeGoesOutAsZero()
        ' A date before today leaves the rooms element empty, and nothing reaches the service.
        ModifyInventory(Export(Day(Date.Today.AddDays(-1)) & ",DBL,Avail,3,"))
        Assert.Contains("<rooms>  </rooms>", Window.TextBox1.Text)
        Assert.DoesNotContain("<room ", Held())

        ' XYZ matches no RoomCodeSH, so it goes out as roomid 0 and the service still stores it.
        ModifyInventory(Export(Day(Tomorrow) & ",XYZ,Avail,5,"))
        Assert.Contains("<roomid>0</roomid>", Window.TextBox1.Text)
        Assert.Contains("roomid=""0"" day=""" & Tomorrow.ToString("yyyyMMdd") & """ availability=""5""", Held())
    End Sub
End Class
