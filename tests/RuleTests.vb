' The text, date and web rules the program rests on.
Public Class RuleTests
    Inherits DataTest

    <Fact>
    Public Sub ParamGeneraliReadsTheFlagOfAnIndex()
        ' Before 1Parametri.txt exists, the default flag "N" comes back.
        Assert.Equal("N", ParamGenerali("52"))
        Directory.CreateDirectory("IMPOSTAZIONI")
        ' Each line reads flag, index, description, and the lookup matches on the second field.
        File.WriteAllLines("IMPOSTAZIONI/1Parametri.txt", {"N,51,nome per camera,", "S,52,nome della prenotazione,", "N,53,altro,"})
        Assert.Equal("S", ParamGenerali("52"))
        Assert.Equal("N", ParamGenerali("51"))

        ' A blank line is passed over, and an index the file lacks gives the default flag.
        File.WriteAllLines("IMPOSTAZIONI/1Parametri.txt", {"N,51,nome per camera,", "", "S,52,nome della prenotazione,"})
        Assert.Equal("S", ParamGenerali("52"))
        Assert.Equal("N", ParamGenerali("60"))
    End Sub

    <Fact>
    Public Sub ControllaDataKnowsTheLengthOfEveryMonth()
        ' The result is 1 for a valid date and 0 otherwise. 2028 is a leap year, and a day or
        ' month without two digits, as in "1/3/2027", is rejected.
        Assert.Equal(1, ControllaData("31/01/2027"))
        Assert.Equal(0, ControllaData("31/04/2027"))
        Assert.Equal(1, ControllaData("29/02/2028"))
        Assert.Equal(0, ControllaData("29/02/2027"))
        Assert.Equal(0, ControllaData("1/3/2027"))
        Assert.Equal(0, ControllaData("10/13/2027"))
    End Sub

    <Fact>
    Public Sub ControllaDateOrdersTwoDates()
        ' The result is 1 when the first date is not after the second, so equal dates pass; the
        ' last case checks the order across a year change.
        Assert.Equal(1, ControllaDate("31/01/2027", "01/02/2027"))
        Assert.Equal(1, ControllaDate("01/02/2027", "01/02/2027"))
        Assert.Equal(0, ControllaDate("01/01/2028", "31/12/2027"))
    End Sub

    <Fact>
    Public Sub SistemaCleansTextAndNumbersByType()
        ' Type 0 trims and turns the apostrophe into ´, and null gives " ". Type 1 keeps digits
        ' and commas, type 2 formats with a thousands dot and a decimal comma, and type 4 gives a
        ' decimal point, or "0" when there is no digit.
        Assert.Equal("l´albergo", Sistema(" l'albergo ", 0))
        Assert.Equal(" ", Sistema(DBNull.Value, 0))
        Assert.Equal("12,5", Sistema("a12,5b", 1))
        Assert.Equal("1.234,56", Sistema("1234.56", 2))
        Assert.Equal("12.5", Sistema("12,5 €", 4))
        Assert.Equal("0", Sistema("abc", 4))
    End Sub

    <Fact>
    Public Sub ParserTagliaTestoAndCercaTipoColoreCutTheirPiece()
        Dim Xml As String = "<booking><name>Rossi</name><city>Roma</city></booking>"
        Assert.Equal("Rossi", Parser(Xml, 1, Len(Xml), "<name>"))
        ' The <city> tag starts at character 28, past the end limit of 20, so the result is " ".
        Assert.Equal(" ", Parser(Xml, 1, 20, "<city>"))
        ' A field that no tag closes runs to the end of the text.
        Dim Unclosed As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(Function() Parser("<name>Rossi", 1, 20, "<name>"))
        Assert.True(Unclosed.Wait(5000))
        Assert.Equal("Rossi", Unclosed.Result)
        ' Fields are 1-based and split on commas: field 2 is "RoomCodeSH" and field 4 is "6".
        Assert.Equal("RoomCodeSH", TagliaTesto("Rooms,RoomCodeSH,10,6,", 2))
        Assert.Equal("6", TagliaTesto("Rooms,RoomCodeSH,10,6,", 4))
        ' Gives the text between a pair of asterisks, or "" when the second asterisk or both are
        ' absent.
        Assert.Equal("WEB", CercaTipoColore("*WEB* arrivo tardi"))
        Assert.Equal("", CercaTipoColore("*WEB arrivo tardi"))
        Assert.Equal("", CercaTipoColore("arrivo tardi"))
    End Sub

    <Fact>
    Public Sub SendGetRequestAsksWithTheAccountAndGivesTheFailureAsText()
        Dim Port As Integer = FreePort()
        Dim Address As String = "http://127.0.0.1:" & Port & "/v1/GetAvailability.cfm"
        ' With nothing listening, the call returns non-empty text rather than throwing.
        Assert.False(String.IsNullOrEmpty(SendGetRequest(Address, "hotel", "segreta", "7")))

        ' A password containing "&" still matches, and a wrong password brings back the service's
        ' error body as the result.
        Dim Service As Net.HttpListener = TaltaVio.TaltaVio.Start(Port, "7", "hotel", "se&greta")
        Try
            Assert.Equal("<availability />", SendGetRequest(Address, "hotel", "se&greta", "7"))
            Assert.Equal("<error>wrong credentials</error>", SendGetRequest(Address, "hotel", "segreta", "7"))
        Finally
            Service.Close()
        End Try
    End Sub
End Class
