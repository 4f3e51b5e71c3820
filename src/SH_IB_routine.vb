' Finds which physical rooms of a requested room code are free for a date range, and can check one
' room against unusable-room periods, checked-in guests and bookings, each held in a separate
' Access database under the SHDATI folder. CameraDisponibile goes through every level of the code,
' lists the numbered rooms of each level's type, skips rooms already in TabCam column 3, and asks
' CtrlDispo3 about the rest. The module-level HotelRif selects the hotel in every query. ListaCam
' is rebuilt on each search, and StrApp receives the reason a room was found blocked. Dates arrive
' as dd/mm/yyyy text and are compared as yyyymmdd strings.
Imports DAO

Partial Module SH_IB_routine
    Public SHLingua As String = "I"

    Public Htl As String
    Public HotelRif As Integer = 1
    Public Ut As String
    Public Pwd As String
    Public DBAlt As Database
    Public ActivePwd As String
    Public TotPax As Integer
    Public ParPax As Integer

    Public NumPren As String
    ''' <summary>
    ''' Index 0 is a placeholder so a month number 1–12 indexes its day count directly; February is
    ''' fixed at 28.
    ''' </summary>
    Public GiorniMese() As Integer = {0, 31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31}

    Public nf As Integer
    Public riga As String
    ''' <summary>
    ''' CameraDisponibile reads column 3 of rows 1–50 as room numbers to exclude; row 0 and the
    ''' other columns are not read here.
    ''' </summary>
    Public TabCam(50, 7) As String
    Public IntApp As Integer
    Public FlagAtt As Boolean = False
    Public FlagPreno As Integer

    Public ListaCam As String
    Public StrApp As String

    ''' <summary>
    ''' One shared DAO engine; every database open below goes through its first workspace.
    ''' </summary>
    Friend DAODBEngine_definst As New DAO.DBEngine

    ''' <summary>
    ''' Returns a text block that starts with a line break and has one line per free room (number,
    ''' type, beds, attributes), or ",," when none qualify; ListaCam ends up like ",101,105," with
    ''' the same rooms.
    ''' </summary>
    Public Function CameraDisponibile(ByVal RCode As String, ByVal Data1 As String, ByVal Data2 As String) As String
        Dim s As String
        Dim RoomLevel As Integer = 1
        Dim RoomFine As Integer = 0

        ListaCam = ","
        s = vbCrLf
        Dim DBRooms As Database
        Dim DBNumeroCamere As Database

        DBRooms = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "SH_IB_Base.mdb")
        Dim rmL As Recordset
        Dim rmP As Recordset
        ' Two recordsets over the same table: rmP stays on the requested code while rmL is
        ' repositioned for each level.
        rmL = DBRooms.OpenRecordset("Rooms", RecordsetTypeEnum.dbOpenDynaset)
        rmP = DBRooms.OpenRecordset("Rooms", RecordsetTypeEnum.dbOpenDynaset)

        DBNumeroCamere = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "NumeriCamere.mdb")
        Dim nmcam As Recordset
        nmcam = DBNumeroCamere.OpenRecordset("NumeriCamere", RecordsetTypeEnum.dbOpenDynaset)

        ' Val turns a non-numeric RCode into 0 and reads only a leading number, so "12a" searches
        ' code 12.
        rmP.FindFirst("RoomCode = " & Val(RCode))
        If rmP.NoMatch = False Then
            ' Levels are tried 1, 2, 3… and the loop stops at the first missing level, so with
            ' levels 1, 2 and 4 present, level 4 is never reached.
            While RoomFine = 0
                rmL.FindFirst("RoomCode = " & rmP.Fields("RoomCode").Value & " and RoomLevel = " & RoomLevel)

                If rmL.NoMatch = False Then

                    nmcam.FindFirst("TipoCamera = '" & rmL.Fields("RoomCodeSH").Value & "'")
                    Do While nmcam.NoMatch = False
                        Dim app2 As Integer = -1
                        ' Any of the 50 TabCam rows holding this room number sets app2 to 0, which
                        ' skips the availability check.
                        For app As Integer = 1 To 50
                            If TabCam(app, 3) = nmcam.Fields("NumeroCamera").Value Then app2 = 0
                        Next
                        If app2 = 0 Then
                        Else

                            Dim appff As Integer
                            ' Tipo "P" with Codice 0 means the guest check runs and any
                            ' overlapping booking blocks the room.
                            appff = CtrlDispo3(nmcam.Fields("NumeroCamera").Value, Data1, Data2, "P", 0)

                            If appff = 1 Then
                                ListaCam = ListaCam & nmcam.Fields("NumeroCamera").Value & ","
                                s = s & nmcam.Fields("NumeroCamera").Value & " " & nmcam.Fields("TipoCamera").Value & " n. letti " & nmcam.Fields("PostiLetto").Value & " " & nmcam.Fields("Attributi").Value & vbCrLf
                            End If
                        End If
                        nmcam.FindNext("TipoCamera = '" & rmL.Fields("RoomCodeSH").Value & "'")

                    Loop

                    RoomLevel = RoomLevel + 1
                Else
                    RoomFine = 1
                End If
            End While
        End If


        DBNumeroCamere.Close()
        DBRooms.Close()
        ' Nothing was added after the initial comma, so the ",," sentinel replaces the lone line
        ' break.
        If ListaCam = "," Then
            s = ",,"
        End If
        CameraDisponibile = s


    End Function
    ''' <summary>
    ''' Returns 1 if no check blocks the room, else 0. All three checks always run, so StrApp holds
    ''' the message from the last blocking row found.
    ''' </summary>
    Public Function CtrlDispo3(ByVal Camera As String, ByVal Data1 As String, ByVal Data2 As String, ByVal Tipo As String, ByVal Codice As Long) As Integer
        Dim DBCamereInagibili As Database
        Dim DBCameraPrenotazioni As Database
        Dim DBScheda_Cliente As Database
        Dim CamPren As Recordset
        Dim SchCli As Recordset
        Dim rmCamIn As Recordset
        Dim Stat As Integer
        Dim cpz As Long
        Dim Dafa As String
        Dim Dafa2 As String

        Stat = 1
        ' Positions 7–10, 4–5 and 1–2 of dd/mm/yyyy give yyyymmdd, whose text order equals date
        ' order.
        Dafa = Mid(Data1, 7, 4) & Mid(Data1, 4, 2) & Mid(Data1, 1, 2)
        Dafa2 = Mid(Data2, 7, 4) & Mid(Data2, 4, 2) & Mid(Data2, 1, 2)

        DBCamereInagibili = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Generico.mdb")
        ' Blocks when an unusable period starts before departure and ends on or after arrival, so
        ' the end day itself still counts as unusable. Quotes in the room number are doubled.
        rmCamIn = DBCamereInagibili.OpenRecordset("Select NumeroCamera From Camere_Inagibili Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and DataInizio < '" & Dafa2 & "' and DataFine >= '" & Dafa & "'", RecordsetTypeEnum.dbOpenDynaset)
        If rmCamIn.RecordCount > 0 Then
            Stat = 0
            StrApp = "Trovata Camera Inagibile"
        End If
        DBCamereInagibili.Close()

        'Controllo sul cliente in Scheda cliente solo se non è un'opzione nuova
        If Tipo <> "O" Or Codice <> 0 Then
            ' Skipped only for a new option, meaning Tipo "O" with Codice 0.
            DBScheda_Cliente = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Cliente.mdb")
            ' Guests not yet departed whose stay overlaps strictly, so a guest leaving on the new
            ' arrival day does not clash.
            SchCli = DBScheda_Cliente.OpenRecordset("Select NumeroProgressivo,NumeroPrenotazione From Scheda_Cliente Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and Partito <> 'S' and DataArrivo < '" & Dafa2 & "' and DataPartenza > '" & Dafa & "'", RecordsetTypeEnum.dbOpenDynaset)
            If SchCli.RecordCount > 0 Then
                SchCli.FindFirst("NumeroProgressivo > 0")
                Do While SchCli.NoMatch = False
                    ' Only a guest row whose progressive number or booking number is not Codice
                    ' blocks, so the booking being checked does not block its own room.
                    If Not (SchCli.Fields("NumeroProgressivo").Value = Codice Or (SchCli.Fields("NumeroPrenotazione").Value = Codice And Codice > 0)) Then
                        Stat = 0
                        StrApp = "Trovato Cliente n. " & SchCli.Fields("NumeroProgressivo").Value
                    End If
                    SchCli.FindNext("NumeroProgressivo > 0")
                Loop
            End If
            DBScheda_Cliente.Close()

        End If

        'controllo su Camere prenotazione
        DBCameraPrenotazioni = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
        ' Only bookings of types C, D, O, R or T with at least one person and a strictly
        ' overlapping stay are considered.
        CamPren = DBCameraPrenotazioni.OpenRecordset("Select NumeroPrenotazione,TipoPrenotazione From Camere_Prenotazione Where NumeroHotel = " & HotelRif & " and NumeroCamera = '" & Replace(Camera, "'", "''") & "' and NumeroPersone > 0 and (TipoPrenotazione = 'C' or TipoPrenotazione = 'D' or TipoPrenotazione = 'O' or TipoPrenotazione = 'R' or TipoPrenotazione = 'T') and DataArrivo < '" & Dafa2 & "' and DataPartenza > '" & Dafa & "'", RecordsetTypeEnum.dbOpenDynaset)
        CamPren.FindFirst("NumeroPrenotazione > 0")
        Dim CodiceAll As Long
        Do While CamPren.NoMatch = False
            ' With Codice above 0, any other booking number blocks. With Codice 0, rows differing
            ' from cpz block, and cpz keeps its default 0 in this code.
            If (CamPren.Fields("NumeroPrenotazione").Value <> Codice And Codice > 0) Or (Codice = 0 And CamPren.Fields("NumeroPrenotazione").Value <> cpz) Then
                Stat = 0
                If CamPren.Fields("TipoPrenotazione").Value = "R" Then
                    CodiceAll = CamPren.Fields("NumeroPrenotazione").Value
                    StrApp = "Trovata Prenotazione (Allotment) n. " & CamPren.Fields("NumeroPrenotazione").Value
                Else
                    StrApp = "Trovata Prenotazione n. " & CamPren.Fields("NumeroPrenotazione").Value
                End If
            End If
            CamPren.FindNext("NumeroPrenotazione > 0")
        Loop
        DBCameraPrenotazioni.Close()


        ' Stat is still 1 only if no unusable period, guest or booking blocked the room.
        CtrlDispo3 = Stat

    End Function

End Module
