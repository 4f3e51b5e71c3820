' Free rooms of a web room type (CameraDisponibile) and whether one room is free (CtrlDispo3),
' for a stay from 10/03/2027 to 13/03/2027.
Public Class RoomTests
    Inherits DataTest

    ''' <summary>
    ''' The stay is given as dd/MM/yyyy, while the tables below store dates as yyyyMMdd text.
    ''' </summary>
    Private Const Arrival As String = "10/03/2027"
    Private Const Departure As String = "13/03/2027"

    Public Sub New()
        MakeDatabases()
        ' TabCam is shared module state. It is cleared so entries from an earlier test cannot take
        ' rooms here; the constructor then sets only TabCam(1, 3) to "105".
        Array.Clear(TabCam, 0, TabCam.Length)
        Add("SH_IB_Base", "Rooms", "RoomCode", 11, "RoomLevel", 1, "RoomCodeSH", "DBL")
        ' Code 11 has two levels, DBL and DUS, so CameraDisponibile("11") looks through the rooms
        ' of both types.
        Add("SH_IB_Base", "Rooms", "RoomCode", 11, "RoomLevel", 2, "RoomCodeSH", "DUS")
        Add("SH_IB_Base", "Rooms", "RoomCode", 12, "RoomLevel", 1, "RoomCodeSH", "SGL")
        ' All seven rooms have 2 beds and the same attributes, and these appear in the listing
        ' text.
        For Each Room As String() In {({"DBL", "101"}), ({"DBL", "102"}), ({"DBL", "103"}), ({"DBL", "104"}), ({"DBL", "105"}), ({"DUS", "106"}), ({"SGL", "201"})}
            Add("NumeriCamere", "NumeriCamere", "TipoCamera", Room(0), "NumeroCamera", Room(1), "PostiLetto", 2, "Attributi", "vista mare")
        Next
        ' Out of service up to the arrival day, which still blocks.
        Add("Generico", "Camere_Inagibili", "NumeroHotel", 1, "NumeroCamera", "102", "DataInizio", "20270301", "DataFine", "20270310")
        ' Room 201 is out of service from the 12th, inside the stay, so type SGL has no free room.
        Add("Generico", "Camere_Inagibili", "NumeroHotel", 1, "NumeroCamera", "201", "DataInizio", "20270312", "DataFine", "20270320")
        ' This guest stays until the 11th and blocks 103; the number 5 shows up in StrApp.
        Add("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroCamera", "103", "Partito", "N", "DataArrivo", "20270305", "DataPartenza", "20270311", "NumeroProgressivo", 5, "NumeroPrenotazione", 0)
        AddBooking("104", 9, "C", "20270312", "20270315")
        ' Leaves on the arrival day, so it does not block.
        AddBooking("101", 8, "C", "20270308", "20270310")
        ' Room 107 is not in NumeriCamere, so it never appears in a listing, but CtrlDispo3 still
        ' finds its type-R booking.
        AddBooking("107", 6, "R", "20270311", "20270312")
        TabCam(1, 3) = "105"
    End Sub

    ''' <summary>
    ''' Every booking is for hotel 1 and 2 people.
    ''' </summary>
    Private Shared Sub AddBooking(ByVal Room As String, ByVal Number As Integer, ByVal Type As String, ByVal From As String, ByVal Until As String)
        Add("Camere_Prenotazione", "Camere_Prenotazione", "NumeroHotel", 1, "NumeroCamera", Room, "NumeroPrenotazione", Number,
            "TipoPrenotazione", Type, "NumeroPersone", 2, "DataArrivo", From, "DataPartenza", Until)
    End Sub

    <Fact>
    Public Sub CameraDisponibileListsTheFreeRoomsOfEveryLevel()
        ' For DBL, 101 is free because its booking leaves on the arrival day. 102, 103 and 104 are
        ' blocked by the rows above, and 105 is held through TabCam, while DUS 106 is free. With
        ' no room found the text is ",," and ListaCam is ",".
        Assert.Equal(vbCrLf & "101 DBL n. letti 2 vista mare" & vbCrLf & "106 DUS n. letti 2 vista mare" & vbCrLf, CameraDisponibile("11", Arrival, Departure))
        Assert.Equal(",101,106,", ListaCam)

        Assert.Equal(",,", CameraDisponibile("12", Arrival, Departure))
        Assert.Equal(",", ListaCam)
    End Sub

    <Fact>
    Public Sub CtrlDispo3TellsWhyARoomIsTaken()
        ' CtrlDispo3 returns 0 when the room is taken, leaving the reason in StrApp, and 1 when it
        ' is free.
        Assert.Equal(0, CtrlDispo3("102", Arrival, Departure, "P", 0))
        Assert.Equal("Trovata Camera Inagibile", StrApp)
        Assert.Equal(0, CtrlDispo3("103", Arrival, Departure, "P", 0))
        Assert.Equal("Trovato Cliente n. 5", StrApp)
        Assert.Equal(0, CtrlDispo3("104", Arrival, Departure, "P", 0))
        Assert.Equal("Trovata Prenotazione n. 9", StrApp)
        Assert.Equal(0, CtrlDispo3("107", Arrival, Departure, "P", 0))
        Assert.Equal("Trovata Prenotazione (Allotment) n. 6", StrApp)
    End Sub

    <Fact>
    Public Sub CtrlDispo3LetsABookingKeepItsOwnRoom()
        ' The last argument is a booking number. Booking 9 may keep room 104, which it holds
        ' itself, but booking 4 may not.
        Assert.Equal(1, CtrlDispo3("104", Arrival, Departure, "P", 9))
        Assert.Equal(0, CtrlDispo3("104", Arrival, Departure, "P", 4))
        ' A new option does not look at the guests.
        Assert.Equal(1, CtrlDispo3("103", Arrival, Departure, "O", 0))
        Assert.Equal(1, CtrlDispo3("101", Arrival, Departure, "P", 0))

        ' The booking's own guest does not free a room that is out of service or shared with
        ' another guest.
        Add("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroCamera", "102", "Partito", "N", "DataArrivo", "20270310", "DataPartenza", "20270313", "NumeroProgressivo", 6, "NumeroPrenotazione", 9)
        Add("Scheda_Cliente", "Scheda_Cliente", "NumeroHotel", 1, "NumeroCamera", "103", "Partito", "N", "DataArrivo", "20270310", "DataPartenza", "20270313", "NumeroProgressivo", 7, "NumeroPrenotazione", 9)
        ' Guests of booking 9 do not free 102, which is out of service, or 103, which is still
        ' shared with guest 5.
        Assert.Equal(0, CtrlDispo3("102", Arrival, Departure, "P", 9))
        Assert.Equal("Trovata Camera Inagibile", StrApp)
        Assert.Equal(0, CtrlDispo3("103", Arrival, Departure, "P", 9))
        Assert.Equal("Trovato Cliente n. 5", StrApp)
    End Sub
End Class
