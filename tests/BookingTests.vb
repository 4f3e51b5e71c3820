' Importing a web booking (RegistraPreno) and the planner and daily counts it updates (AggDispoMon).
Public Class BookingTests
    Inherits DataTest

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so these seeds come before every test. The
    ''' booking counter starts at 41, which is why 42 is the number asserted after an import. The
    ''' DBL, SGL and TRP totals of 5, 3 and 4 are the starting points for the free counts checked
    ''' below.
    ''' </summary>
    Public Sub New()
        MakeDatabases()
        ' TabCam is written by the shared WebBooking, not by an instance, so it is cleared here to
        ' keep one test's room rows out of the next.
        Array.Clear(TabCam, 0, TabCam.Length)
        Environment.SetEnvironmentVariable("NTERM", Nothing)
        Add("Contatori", "Contatori", "NumeroHotel", 1, "PrenotazioniHotel", 41)
        Add("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "DBL", "Quantita", 5)
        Add("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "SGL", "Quantita", 3)
        Add("TipiCamere", "TipiCamere", "NumeroHotel", 1, "Sigla", "TRP", "Quantita", 4)
        ' Rate code BB maps to 12, the VoceAddebito later asserted for a night of the web booking.
        Add("SH_IB_Base", "Rates", "RateCodeSH", "BB", "RateVoceSH", 12)
        ' R = 10 comes back as "010", three characters a day, in the Monitor's Red string.
        Add("Colori", "Colori", "Tipo", "TCONFE", "Utente", "SFONDO", "Codice", 0, "R", 10, "G", 20, "B", 30)
    End Sub

    ' The caller's web booking W1: rooms 101 (DBL) and 201 (SGL), bed and breakfast, from
    ' 30/01/2027 to 02/02/2027; TabCam rows 1 and 2 as the caller fills them.
    Private Shared Sub WebBooking()
        ' After the bracketed file name, each line gives table, field, a DAO type code (10 text, 5
        ' currency, 4 long) and a size.
        File.WriteAllLines("Web.DBT", {"[Web.MDB]",
            "Reservations,BookingNumber,10,20,", "Reservations,Status,10,20,", "Reservations,LastName,10,50,",
            "Reservations,FirstName,10,50,", "Reservations,Source,10,50,", "Reservations,Address,10,50,",
            "Reservations,PostalCode,10,10,", "Reservations,City,10,50,", "Reservations,Phone,10,20,",
            "Reservations,EMail,10,50,", "Reservations,TotalPrice,5,0,", "Reservations,Persons,4,0,",
            "Reservations,Note,10,100,", "Reservations,Country,10,6,",
            "Rooms,BookingNumber,10,20,", "Rooms,RoomId,4,0,", "Rooms,RoomId_level,4,0,", "Rooms,Arrival,10,8,", "Rooms,Departure,10,8,",
            "Arrangements,BookingNumber,10,20,", "Arrangements,RoomId,4,0,", "Arrangements,RoomId_level,4,0,",
            "Arrangements,DayDate,10,8,", "Arrangements,Amount,5,0,"})
        CreazioneDatabase1("Web")
        Add("Web", "Reservations", "BookingNumber", "W1", "Status", "Confirmed", "LastName", "Rossi", "FirstName", "Mario",
            "Source", "Portale", "Address", "Via Roma 1", "PostalCode", "00100", "City", "Roma", "Phone", "06123",
            "EMail", "mario@example.org", "TotalPrice", 450, "Persons", 3, "Note", "arrivo tardi", "Country", "IT")
        ' Two rooms (RoomId 11 and 12, levels 1 and 2), each with three nights, give the 2 room
        ' rows and 6 arrangement rows the first test asserts.
        For Level As Integer = 1 To 2
            Add("Web", "Rooms", "BookingNumber", "W1", "RoomId", 10 + Level, "RoomId_level", Level, "Arrival", "20270130", "Departure", "20270202")
            For Each Night As String In {"20270130", "20270131", "20270201"}
                Add("Web", "Arrangements", "BookingNumber", "W1", "RoomId", 10 + Level, "RoomId_level", Level, "DayDate", Night, "Amount", 75)
            Next
        Next
        ' Column 1 holds the web RoomId. Room number, type, rate code and price in columns 3, 4, 5
        ' and 7 are what the imported room rows are checked against, for example 201, SGL and 150
        ' for the second row.
        TabCam(1, 1) = "11" : TabCam(1, 3) = "101" : TabCam(1, 4) = "DBL" : TabCam(1, 5) = "BB" : TabCam(1, 6) = "2" : TabCam(1, 7) = "300"
        TabCam(2, 1) = "12" : TabCam(2, 3) = "201" : TabCam(2, 4) = "SGL" : TabCam(2, 5) = "BB" : TabCam(2, 6) = "1" : TabCam(2, 7) = "150"
    End Sub

    Private Shared Function Import() As List(Of String)
        ' The result is compared below with whole lists of message texts, so an extra or missing
        ' message fails a test.
        Return Answering(Sub() RegistraPreno(Open("Web", "Reservations"), Open("Web", "Rooms"), Open("Web", "Arrangements")))
    End Function

    ' Day d of a day string with Width characters a day.
    Private Shared Function DayOf(ByVal File As String, ByVal Table As String, ByVal Criteria As String, ByVal Field As String, ByVal d As Integer, Optional ByVal Width As Integer = 5) As String
        Dim Rs As Recordset = Open(File, Table)
        Rs.FindFirst(Criteria)
        Assert.False(Rs.NoMatch, Criteria)
        ' Day d starts at character (d - 1) * Width + 1. For example, day 31 at width 5 reads
        ' characters 151 to 155, and day 30 at width 3 reads 88 to 90.
        Return Mid(CStr(Rs.Fields(Field).Value), (d - 1) * Width + 1, Width)
    End Function

    Private Shared Function Found(ByVal File As String, ByVal Table As String, ByVal Criteria As String) As Recordset
        Dim Rs As Recordset = Open(File, Table)
        Rs.FindFirst(Criteria)
        Assert.False(Rs.NoMatch, Criteria)
        Return Rs
    End Function

    <Fact>
    Public Sub RegistraPrenoWritesANewWebBookingAndItsAvailability()
        WebBooking()
        ' The counter moves from 41 to 42, and 42 is both the reported number and the
        ' NumeroPrenotazione below.
        Assert.Equal({"Numero assegnato alla prenotazione : 42"}, Import())

        Assert.Equal(42, Open("Contatori", "Contatori").Fields("PrenotazioniHotel").Value)
        Dim Res As Recordset = Found("Scheda_Prenotazione", "Scheda_Prenotazione", "NVoucher = 'W1'")
        Assert.Equal(42, Res.Fields("NumeroPrenotazione").Value)
        Assert.Equal("Rossi Mario", Res.Fields("NomeCliente").Value)
        Assert.Equal("C", Res.Fields("TipoPrenotazione").Value)
        Assert.Equal(2, Open("Camere_Prenotazione", "Camere_Prenotazione").RecordCount)
        Dim Room As Recordset = Found("Camere_Prenotazione", "Camere_Prenotazione", "NumeroCamera = '201'")
        Assert.Equal("SGL", Room.Fields("TipoCamera").Value)
        Assert.Equal(150D, Room.Fields("Prezzo").Value)
        ' The departure is kept as an eight-digit day string, the same text the web Rooms row
        ' carried.
        Assert.Equal("20270202", Room.Fields("DataPartenza").Value)

        Assert.Equal(6, Open("Arrangiamento", "Arrangiamento").RecordCount)
        ' The asterisk is part of the stored room number, because the criteria compare with =, not
        ' Like.
        Dim Night As Recordset = Found("Arrangiamento", "Arrangiamento", "NumeroCamera = '*101' and DataInizio = '20270131'")
        Assert.Equal("20270201", Night.Fields("DataFine").Value)
        Assert.Equal(12, Night.Fields("VoceAddebito").Value)

        ' Monitor rows are found by year and month followed by the room number. The arrival day,
        ' 30, holds the booking type C, and the next day holds the booking number right-aligned in
        ' five characters.
        Assert.Equal("C", DayOf("Disponibilita", "Monitor", "AMC = '202701101'", "Uso", 30, 1))
        Assert.Equal("   42", DayOf("Disponibilita", "Monitor", "AMC = '202701101'", "Codice", 31))
        Assert.Equal("010", DayOf("Disponibilita", "Monitor", "AMC = '202701101'", "Red", 30, 3))
        ' The stay runs into the next month's row: its day 1 is still taken, and day 2, the
        ' departure day, is left blank.
        Assert.Equal("C", DayOf("Disponibilita", "Monitor", "AMC = '202702201'", "Uso", 1, 1))
        Assert.Equal(" ", DayOf("Disponibilita", "Monitor", "AMC = '202702201'", "Uso", 2, 1))
        ' DBL stays at its total of 5 the day before arrival and drops to 4 from the arrival day.
        ' SGL is 2 on its last night and back to 3 on the departure day.
        Assert.Equal("    5", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202701DBL'", "Libere", 29))
        Assert.Equal("    4", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202701DBL'", "Libere", 30))
        Assert.Equal("    1", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202701DBL'", "Confermate", 31))
        Assert.Equal("    2", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202702SGL'", "Libere", 1))
        Assert.Equal("    3", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202702SGL'", "Libere", 2))
        ' A second import of the same booking reports it as modified but leaves the counter, the
        ' rows and the absence of T0 unchanged. Deleting T0 first lets that last point be checked.
        Assert.True(File.Exists("T0"))
    End Sub

    <Fact>
    Public Sub RegistraPrenoOnlyTellsOfAnImportedBookingAndGivesBackACancelledOne()
        WebBooking()
        Import()
        File.Delete("T0")

        Assert.Equal({"Modificata prenotazione n. 42 (Rossi Mario)"}, Import())
        Assert.Equal(42, Open("Contatori", "Contatori").Fields("PrenotazioniHotel").Value)
        Assert.Equal(1, Open("Scheda_Prenotazione", "Scheda_Prenotazione").RecordCount)
        Assert.Equal(2, Open("Camere_Prenotazione", "Camere_Prenotazione").RecordCount)
        Assert.False(File.Exists("T0"))

        Dim Res As Recordset = Open("Web", "Reservations")
        ' The recordset opens with its first and only row current, so Edit and Update change the
        ' Status of W1.
        Res.Edit()
        Res.Fields("Status").Value = "Cancelled"
        Res.Update()
        Assert.Equal({"Cancellata prenotazione n. 42 (Rossi Mario)"}, Import())

        Assert.Equal("A", Open("Scheda_Prenotazione", "Scheda_Prenotazione").Fields("TipoPrenotazione").Value)
        ' The SELECT source limits the count to rooms not marked A. After the cancellation none
        ' remain, and the DBL counts return to 5 free and 0 confirmed.
        Assert.Equal(0, Open("Camere_Prenotazione", "SELECT * FROM Camere_Prenotazione WHERE TipoPrenotazione <> 'A'").RecordCount)
        Assert.Equal("    5", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202701DBL'", "Libere", 30))
        Assert.Equal("    0", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202701DBL'", "Confermate", 31))
        Assert.Equal(" ", DayOf("Disponibilita", "Monitor", "AMC = '202701101'", "Uso", 30, 1))
        Assert.True(File.Exists("T0"))
    End Sub

    <Fact>
    Public Sub RegistraPrenoTakesAWebBookingWithoutAddressPhoneCityOrCountry()
        WebBooking()
        Dim Web As Recordset = Open("Web", "Reservations")
        Web.Edit()
        For Each Name As String In {"Address", "Phone", "City", "Country"}
            Web.Fields(Name).Value = DBNull.Value
        Next
        Web.Update()

        Assert.Equal({"Numero assegnato alla prenotazione : 42"}, Import())
        Dim Res As Recordset = Found("Scheda_Prenotazione", "Scheda_Prenotazione", "NVoucher = 'W1'")
        ' Null web values arrive as empty strings rather than Null.
        Assert.Equal("", Res.Fields("Indirizzo").Value)
        Assert.Equal("", Res.Fields("Nazione").Value)
    End Sub

    ' A booking of the hotel's own, as the program's booking screens write it.
    Private Shared Sub Booking(ByVal Number As Integer, ByVal Type As String, ByVal Arrival As String, ByVal Departure As String)
        ' Only the room number 301, its type TRP and the stay vary in what the tests read. The
        ' other columns get a single space or zero.
        Add("Scheda_Prenotazione", "Scheda_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Number, "TipoPrenotazione", Type,
            "NomeCliente", "Bianchi", "Commento", " ", "CodiceAgenzia", 0, "CodiceDitta", 0, "Ditta", " ", "Agenzia", " ", "CodiceAllotment", 0, "DataScadenza", " ")
        Add("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", Number, "TipoPrenotazione", Type,
            "NumeroCamera", "301", "TipoCamera", "TRP", "DataArrivo", Arrival, "DataPartenza", Departure, "NumeroPersone", 3, "QuantitàCamere", 1)
    End Sub

    <Fact>
    Public Sub AggDispoMonTakesAnOptionAndGivesItBack()
        Booking(77, "O", "20270310", "20270312")
        ' The third argument is 1 to take the rooms and 0 to give them back, judging by the
        ' asserts either side. Nights 10 and 11 are counted, and day 12, the departure, stays at
        ' the full 4.
        AggDispoMon("P", 77, 1)
        Assert.Equal("P", DayOf("Disponibilita", "Monitor", "AMC = '202703301'", "Uso", 10, 1))
        Assert.Equal("    3", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202703TRP'", "Libere", 11))
        Assert.Equal("    1", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202703TRP'", "Opzionate", 11))
        Assert.Equal("    4", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202703TRP'", "Libere", 12))

        AggDispoMon("P", 77, 0)
        Dim Counts As Recordset = Found("Disponibilita", "DisponibilitàTipi", "AMT = '202703TRP'")
        ' Giving back leaves the month rows in place, with all 31 five-character slots back at the
        ' TRP total and no option left.
        Assert.Equal(String.Concat(Enumerable.Repeat("    4", 31)), Counts.Fields("Libere").Value)
        Assert.Equal(String.Concat(Enumerable.Repeat("    0", 31)), Counts.Fields("Opzionate").Value)
        Assert.Equal(Space(31), Found("Disponibilita", "Monitor", "AMC = '202703301'").Fields("Uso").Value)
    End Sub

    <Fact>
    Public Sub AggDispoMonCountsAnAllotmentTypeFromItsOwnTotalAndALeapDayAcrossTheYear()
        Booking(79, "D", "20270310", "20270312")
        ' This row makes room 301 count as SGL, so the SGL row starts from its own total of 3, not
        ' the TRP total of 4.
        Add("RifAllot_Prenotazione", "RifAllot_Prenotazione", "NumeroHotel", 1, "NumeroPrenotazione", 79, "NumeroCamera", "301", "TipoCameraAll", "SGL")
        AggDispoMon("P", 79, 1)
        Assert.Equal("    3", DayOf("Disponibilita", "DisponibilitàTipi", "AMT = '202703SGL'", "Libere", 1))

        ' This stay crosses a 29th of February and runs into the following year. The check is that
        ' the leap day is marked like any other night.
        Booking(80, "C", "20280227", "20290102")
        AggDispoMon("P", 80, 1)
        Assert.Equal("C", DayOf("Disponibilita", "Monitor", "AMC = '202802301'", "Uso", 29, 1))
    End Sub

    <Fact>
    Public Sub AggDispoMonStopsOnABadDate()
        ' The arrival is a 30th of February, which is not a real day. The call reports the booking
        ' number and writes no Monitor or DisponibilitàTipi rows.
        Booking(78, "C", "20270230", "20270302")
        Assert.Equal({"Errore riscontrato nella Prenotazione n. 78"}, Answering(Sub() AggDispoMon("P", 78, 1)))
        Assert.Equal(0, Open("Disponibilita", "Monitor").RecordCount)
        Assert.Equal(0, Open("Disponibilita", "DisponibilitàTipi").RecordCount)
    End Sub
End Class
