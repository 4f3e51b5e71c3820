' Stand-in for the TaltaVio web booking service, which can't be had here. It listens on 127.0.0.1
' with one account and keeps in memory the availability that SetAvailabilityRates.cfm receives;
' a GET of any .cfm page with the account's username, password and idhotel answers what it holds.
' Start: TaltaVio.exe port idhotel username password

Public Module TaltaVio
    ' Room id, then day as yyyyMMdd, to the rooms available.
    Private ReadOnly Held As New SortedDictionary(Of String, SortedDictionary(Of String, String))
    Private Hotel, User, Password As String

    Sub Main(ByVal Args() As String)
        Start(CInt(Args(0)), Args(1), Args(2), Args(3))
        Console.WriteLine("TaltaVio stand-in on http://127.0.0.1:" & Args(0) & "/v1/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Function Start(ByVal Port As Integer, ByVal IdHotel As String, ByVal UserName As String, ByVal Pwd As String) As Net.HttpListener
        Hotel = IdHotel : User = UserName : Password = Pwd
        SyncLock Held
            Held.Clear()
        End SyncLock
        Dim Listener As New Net.HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Worker As New Threading.Thread(Sub() Listen(Listener)) With {.IsBackground = True}
        Worker.Start()
        Return Listener
    End Function

    Private Sub Listen(ByVal Listener As Net.HttpListener)
        While Listener.IsListening
            Dim Ctx As Net.HttpListenerContext
            Try
                Ctx = Listener.GetContext()
            Catch ex As Exception
                Exit Sub
            End Try
            Dim Answer As XElement
            SyncLock Held
                Answer = Serve(Ctx.Request)
            End SyncLock
            Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Answer.ToString())
            Ctx.Response.ContentType = "text/xml; charset=utf-8"
            Ctx.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Ctx.Response.Close()
        End While
    End Sub

    Private Function Serve(ByVal Request As Net.HttpListenerRequest) As XElement
        If Not Request.Url.AbsolutePath.EndsWith(".cfm", StringComparison.OrdinalIgnoreCase) Then Return Failure("unknown page")
        If Request.HttpMethod = "GET" Then
            If Not Allowed(Request.QueryString("idhotel"), Request.QueryString("username"), Request.QueryString("password")) Then Return Failure("wrong credentials")
            Return New XElement("availability", From Room In Held, Day In Room.Value Select Stored(Room.Key, Day.Key, Day.Value))
        End If
        If Not Request.Url.AbsolutePath.EndsWith("/SetAvailabilityRates.cfm", StringComparison.OrdinalIgnoreCase) Then Return Failure("unknown page")
        Dim Body As XElement
        Try
            Using Reader As New IO.StreamReader(Request.InputStream, Text.Encoding.UTF8)
                Body = XElement.Parse(Reader.ReadToEnd())
            End Using
        Catch ex As Xml.XmlException
            Return Failure("unreadable XML")
        End Try
        If Body.Name <> "setavailabilityrates" Then Return Failure("unreadable XML")
        If Not Allowed(Body.Element("idhotel")?.Value, Body.Element("username")?.Value, Body.Element("password")?.Value) Then Return Failure("wrong credentials")
        ' Every room is read before any is stored, so a request with one bad room stores nothing.
        Dim Days As New List(Of String())
        For Each Room As XElement In Body.Elements("rooms").Elements("room")
            Dim FromDay, ToDay As Date
            Dim Rooms As Integer
            If Not (Date.TryParseExact(Room.Element("from")?.Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, FromDay) AndAlso
                    Date.TryParseExact(Room.Element("to")?.Value, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ToDay) AndAlso
                    Integer.TryParse(Room.Element("availability")?.Value, Rooms) AndAlso Room.Element("roomid") IsNot Nothing) Then Return Failure("unreadable room")
            While FromDay <= ToDay
                Days.Add({Room.Element("roomid").Value, FromDay.ToString("yyyyMMdd"), Rooms.ToString()})
                FromDay = FromDay.AddDays(1)
            End While
        Next
        For Each Day As String() In Days
            If Not Held.ContainsKey(Day(0)) Then Held(Day(0)) = New SortedDictionary(Of String, String)
            Held(Day(0))(Day(1)) = Day(2)
        Next
        Return New XElement("setavailabilityratesresponse", New XElement("status", "OK"), From Day In Days Select Stored(Day(0), Day(1), Day(2)))
    End Function

    Private Function Allowed(ByVal IdHotel As String, ByVal UserName As String, ByVal Pwd As String) As Boolean
        Return IdHotel = Hotel AndAlso UserName = User AndAlso Pwd = Password
    End Function

    Private Function Stored(ByVal RoomId As String, ByVal Day As String, ByVal Rooms As String) As XElement
        Return New XElement("room", New XAttribute("roomid", RoomId), New XAttribute("day", Day), New XAttribute("availability", Rooms))
    End Function

    Private Function Failure(ByVal Message As String) As XElement
        Return New XElement("error", Message)
    End Function
End Module
