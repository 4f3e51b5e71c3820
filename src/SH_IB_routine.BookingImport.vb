' Imports one web booking, passed in as three DAO recordsets (booking header, rooms, nightly
' arrangements), into the hotel's Jet databases found under the folder named by the SHDATI
' environment variable. RegistraPreno drives the work: it finds the booking by voucher number and
' either marks an existing one cancelled or only reports it, or writes a new header, room rows and
' per-night arrangement rows. NumPreno supplies the new booking number from a shared counter
' table, and TrovaArr1 maps an arrangement code to a charge item. RegistraPreno depends on the
' module-level table TabCam being filled for this booking before it is called.
Option Strict Off
Option Explicit On

Imports DAO

Partial Module SH_IB_routine

    ''' <summary>
    ''' RSWbRes must already be positioned on the booking to import; RSWbRoom and RSWbArr are
    ''' searched by that booking's BookingNumber. Defaults for arrival hour and booking type come
    ''' from text files in the current directory.
    ''' </summary>
    Public Sub RegistraPreno(ByVal RSWbRes As Recordset, ByVal RSWbRoom As Recordset, ByVal RSWbArr As Recordset)
        Dim db As Database
        Dim RS_Res As Recordset
        Dim DBRoom As Database
        Dim RS_Room As Recordset
        Dim DBArr As Database
        Dim RS_Arr As Recordset
        Dim NumPren As Integer
        Dim i As Integer
        Dim NF As Integer
        Dim Data As String
        Dim TipoPrenotazione As String
        Dim OraArrivo As String

        ' Only the first line of the file is read; without the file the arrival hour defaults to
        ' "20" and is stored as text.
        If Dir("OraArrivoStd.txt") > "" Then
            NF = FreeFile()
            FileOpen(NF, "OraArrivoStd.txt", OpenMode.Input)
            OraArrivo = LineInput(NF)
            FileClose(NF)
        Else
            OraArrivo = "20"
        End If

        ' Only the first character of this line is used later, by the Left(...,1) calls on the
        ' header and room rows.
        If Dir("TipoPrenoLista.txt") > "" Then
            NF = FreeFile()
            FileOpen(NF, "TipoPrenoLista.txt", OpenMode.Input)
            TipoPrenotazione = LineInput(NF)
            FileClose(NF)
        Else
            TipoPrenotazione = "C"
        End If

        '
        ' JET DB
        '

        db = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
        RS_Res = db.OpenRecordset("Scheda_Prenotazione", RecordsetTypeEnum.dbOpenDynaset)

        DBRoom = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
        RS_Room = DBRoom.OpenRecordset("Camere_Prenotazione", RecordsetTypeEnum.dbOpenDynaset)

        DBArr = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Arrangiamento.mdb")
        RS_Arr = DBArr.OpenRecordset("Arrangiamento", RecordsetTypeEnum.dbOpenDynaset)

        ' Single quotes are doubled so a voucher containing an apostrophe stays inside the
        ' criteria literal, and & "" turns a Null booking number into an empty string.
        RS_Res.FindFirst("NVoucher = '" & Replace(RSWbRes.Fields("BookingNumber").Value & "", "'", "''") & "'")
        ' A voucher already present is never re-imported: a Cancelled status cancels it, and any
        ' other status only shows a message.
        If RS_Res.NoMatch = False Then

            'Se prenotazione già caricata
            NumPren = RS_Res.Fields("NumeroPrenotazione").Value
            'Se Cancelled 
            If RSWbRes.Fields("Status").Value = "Cancelled" Then
                ' AggDispoMon gets 0 as its third argument here and 1 after a new booking is
                ' saved.
                Call AggDispoMon("P", NumPren, 0)
                MsgBox("Cancellata prenotazione n. " & RS_Res.Fields("NumeroPrenotazione").Value & " (" & RS_Res.Fields("NomeCliente").Value & ")", MsgBoxStyle.Exclamation, "TaltaVio")
                RS_Res.Edit()
                RS_Res.Fields("TipoPrenotazione").Value() = "A"
                ' Today as yyyyMMdd; month 3, day 5 gives a value ending in 0305.
                RS_Res.Fields("DataScadenza").Value() = Format$(Year(Now), "0000") & Format$(Month(Now), "00") & Format(Now.Day, "00")
                RS_Res.Update()

                ' Every room row of the booking gets the same type "A" as the header, advancing
                ' with FindNext until no row matches.
                RS_Room.FindFirst("NumeroPrenotazione = " & NumPren)
                Do Until RS_Room.NoMatch
                    RS_Room.Edit()
                    RS_Room.Fields("TipoPrenotazione").Value() = "A"
                    RS_Room.Update()
                    RS_Room.FindNext("NumeroPrenotazione = " & NumPren)
                Loop
                ' Writing files T0 through TNTERM signals the workstations to refresh. That is
                ' NTERM + 1 files, because the loop includes 0; Val turns an unset NTERM into 0,
                ' so only T0 is written then.
                For i = 0 To Val(Environ("NTERM"))
                    NF = FreeFile()
                    FileOpen(NF, "T" & i, OpenMode.Output)
                    Print(NF, " " & Chr(13) & Chr(10))
                    FileClose(NF)
                Next

            Else
                ' Nothing is written in this case; the stored booking keeps its earlier data.
                MsgBox("Modificata prenotazione n. " & RS_Res.Fields("NumeroPrenotazione").Value & " (" & RS_Res.Fields("NomeCliente").Value & ")", MsgBoxStyle.Exclamation, "TaltaVio")
            End If
            ' DBArr stays open here and is closed after the If block, which both branches reach.
            db.Close()
            DBRoom.Close()

        Else

            'Update Contatore
            NumPren = NumPreno()

            ' The counter is incremented before this AddNew, so a failure while filling the record
            ' still consumes a number.
            RS_Res.AddNew()
            RS_Res.Fields("NumeroHotel").Value() = 1
            RS_Res.Fields("IdUser").Value() = "WEB"
            RS_Res.Fields("NumeroPrenotazione").Value() = NumPren
            RS_Res.Fields("DataRegistrazione").Value() = Format$(Year(Now), "0000") & Format$(Month(Now), "00") & Format(Now.Day, "00")
            RS_Res.Fields("DataModifica").Value() = Format$(Year(Now), "0000") & Format$(Month(Now), "00") & Format(Now.Day, "00")
            ' Hours and minutes as HHmm, so 9:07 becomes "0907".
            RS_Res.Fields("OraRegistrazione").Value() = Format$(Hour(Now), "00") & Format$(Minute(Now), "00")
            RS_Res.Fields("Operatore").Value() = " "

            ' Surname first, then a space and the first name, cut to 100 characters.
            RS_Res.Fields("NomeCliente").Value() = Left(RSWbRes.Fields("LastName").Value & " " & RSWbRes.Fields("FirstName").Value, 100)

            RS_Res.Fields("CodiceCliente").Value() = 0

            RS_Res.Fields("Ditta").Value() = " "
            RS_Res.Fields("CodiceDitta").Value() = 0

            ' Each & "" with Left turns a Null web field into an empty string, then trims it to
            ' the column length.
            RS_Res.Fields("Agenzia").Value() = Left(RSWbRes.Fields("Source").Value & "", 100)

            RS_Res.Fields("CodiceAgenzia").Value() = 0
            RS_Res.Fields("Indirizzo").Value() = Left(RSWbRes.Fields("Address").Value & "", 100)
            RS_Res.Fields("CAP").Value() = Left(RSWbRes.Fields("PostalCode").Value & "", 10)
            RS_Res.Fields("Località").Value() = Left(RSWbRes.Fields("City").Value & "", 100)
            RS_Res.Fields("Provincia").Value() = " "

            RS_Res.Fields("Telefono").Value() = Left(RSWbRes.Fields("Phone").Value & "", 20)

            RS_Res.Fields("Telefono2").Value() = " "

            RS_Res.Fields("EMail").Value() = Left(RSWbRes.Fields("EMail").Value & "", 50)

            RS_Res.Fields("CartaCredito").Value() = " "
            RS_Res.Fields("Calendario").Value() = " "
            RS_Res.Fields("Listino").Value() = " "

            RS_Res.Fields("Trattamento").Value() = Sistema(TabCam(1, 5), 0)

            RS_Res.Fields("Prezzo").Value() = RSWbRes.Fields("TotalPrice").Value

            RS_Res.Fields("NumeroPersone").Value() = RSWbRes.Fields("Persons").Value
            'Orario std di arrivo
            RS_Res.Fields("OraArrivo").Value() = OraArrivo
            RS_Res.Fields("TimeLimit").Value() = 0
            'Prenotazione std
            RS_Res.Fields("TipoPrenotazione").Value() = Left(TipoPrenotazione, 1)
            RS_Res.Fields("DataScadenza").Value() = " "

            RS_Res.Fields("Agente").Value() = " "

            RS_Res.Fields("CodiceAgente").Value() = 0

            RS_Res.Fields("CodiceAllotment").Value() = 0
            ' The "*WEB* " prefix counts toward the 100-character limit, leaving 94 characters of
            ' the web note.
            RS_Res.Fields("Commento").Value() = Left("*WEB* " & RSWbRes.Fields("Note").Value, 100)
            ' This is the value the NVoucher lookup at the top of this method searches for.
            RS_Res.Fields("NVoucher").Value() = Left(RSWbRes.Fields("BookingNumber").Value, 20)

            RS_Res.Fields("Preventivo").Value() = 0
            ' Stato and Nazione both receive the first six characters of Country.
            RS_Res.Fields("Stato").Value() = Left(RSWbRes.Fields("Country").Value & "", 6)

            RS_Res.Fields("Nazione").Value() = Left(RSWbRes.Fields("Country").Value & "", 6)

            RS_Res.Fields("OffertaS").Value() = " "
            RS_Res.Fields("TipoCliente").Value() = "WEB"
            RS_Res.Fields("Pagamento").Value() = "S"
            RS_Res.Fields("TipoDoc1").Value() = " "
            RS_Res.Fields("NumeDoc1").Value() = 0
            RS_Res.Fields("DataDoc1").Value() = " "
            RS_Res.Fields("ImpoDoc1").Value() = 0
            RS_Res.Fields("TipoDoc2").Value() = " "
            RS_Res.Fields("NumeDoc2").Value() = 0
            RS_Res.Fields("DataDoc2").Value() = " "
            RS_Res.Fields("ImpoDoc2").Value() = 0
            RS_Res.Fields("TipoDoc3").Value() = " "
            RS_Res.Fields("NumeDoc3").Value() = 0
            RS_Res.Fields("DataDoc3").Value() = " "
            RS_Res.Fields("ImpoDoc3").Value() = 0
            RS_Res.Fields("Referente").Value() = " "
            RS_Res.Fields("CodScaCap").Value() = " "
            RS_Res.Fields("ContoExtra").Value() = 1
            RS_Res.Update()

            'Descrizione tipologie arrangiamento
            RS_Arr.FindFirst("NumeroHotel = 1 and CodiceCliente = " & NumPren & " and left(NumeroCamera,1) = '*'")
            ' Arrangement rows whose NumeroCamera starts with "*" and whose CodiceCliente is the
            ' new number are removed first. After Delete the current row is gone, so the search
            ' restarts with FindFirst instead of FindNext.
            Do Until RS_Arr.NoMatch
                RS_Arr.Delete
                RS_Arr.FindFirst("NumeroHotel = 1 and CodiceCliente = " & NumPren & " and left(NumeroCamera,1) = '*'")
            Loop

            ' TabCam is scanned over rows 1 to 50; a row counts only when columns 1 and 4 are
            ' non-blank after trimming, and its index i is also matched as RoomId_level.
            For i = 1 To 50
                If Trim$(TabCam(i, 1)) > "" And Trim(TabCam(i, 4)) > "" Then
                    ' The web room is matched by booking number, Val of column 1 as RoomId, and
                    ' the row index as level; Arrival and Departure are read from it below.
                    RSWbRoom.FindFirst("BookingNumber = '" & Replace(RSWbRes.Fields("BookingNumber").Value & "", "'", "''") & "' and RoomId = " & Val(TabCam(i, 1)) & " and RoomId_level = " & i)
                    ' An existing room row with the same booking number, arrival and room number
                    ' is edited in place; otherwise a new row is added.
                    RS_Room.FindFirst("NumeroPrenotazione = " & NumPren & " and DataArrivo = '" & Replace(RSWbRoom.Fields("Arrival").Value & "", "'", "''") & "' and NumeroCamera = '" & Replace(TabCam(i, 3) & "", "'", "''") & "'")
                    If RS_Room.NoMatch = False Then
                        RS_Room.Edit()
                    Else
                        RS_Room.AddNew()
                    End If
                    RS_Room.Fields("NumeroHotel").Value() = 1
                    RS_Room.Fields("NumeroPrenotazione").Value() = NumPren
                    RS_Room.Fields("DataRegistrazione").Value() = Format$(Year(Now), "0000") & Format$(Month(Now), "00") & Format(Now.Day, "00")
                    RS_Room.Fields("DataModifica").Value() = Format$(Year(Now), "0000") & Format$(Month(Now), "00") & Format(Now.Day, "00")

                    RS_Room.Fields("OraRegistrazione").Value() = Format$(Hour(Now), "00") & Format$(Minute(Now), "00")

                    RS_Room.Fields("TipoPrenotazione").Value() = Left(TipoPrenotazione, 1)
                    RS_Room.Fields("DataArrivo").Value() = RSWbRoom.Fields("Arrival").Value
                    RS_Room.Fields("DataPartenza").Value() = RSWbRoom.Fields("Departure").Value

                    RS_Room.Fields("TipoCamera").Value() = Left(TabCam(i, 4), 6)

                    ' Room type, room number and board are cut to six characters from TabCam
                    ' columns 4, 3 and 5.
                    RS_Room.Fields("NumeroCamera").Value() = Sistema(Left(TabCam(i, 3), 6), 0)
                    RS_Room.Fields("QuantitàCamere").Value() = 1
                    RS_Room.Fields("Trattamento").Value() = Sistema(Left(TabCam(i, 5), 6), 0)

                    ' Val turns a blank or non-numeric column 6 into 0, so both cases fall to the
                    ' default of 2 persons.
                    If Val(TabCam(i, 6)) <= 0 Then
                        'AL MOMENTO LO SETTO A 2 PERSONE TANTO SONO PRENOTAZIONI WEB
                        'E DIFFICILMENTE SARA' SETTATO SOLO UNA PERSONA E CMQ SE PRENOTA QUESTO IMPORTANTE
                        'TE CHIAMA IL CLIENTE E TE CI PARLI
                        RS_Room.Fields("NumeroPersone").Value() = 2
                    Else
                        RS_Room.Fields("NumeroPersone").Value() = Val(TabCam(i, 6))
                    End If
                    RS_Room.Fields("GiorniTariffa").Value() = 1
                    RS_Room.Fields("Note").Value() = " "

                    ' FormatCurrency yields a two-decimal currency string in the machine's locale,
                    ' and the same value goes to Prezzo and Totale.
                    RS_Room.Fields("Prezzo").Value() = FormatCurrency(TabCam(i, 7), 2)
                    RS_Room.Fields("Totale").Value() = FormatCurrency(TabCam(i, 7), 2)

                    RS_Room.Fields("CodiceAllotment").Value() = 0
                    RS_Room.Fields("OffertaS").Value() = " "

                    RS_Room.Fields("Food").Value() = 1
                    RS_Room.Fields("Beverage").Value() = 1

                    '
                    'Descrizione tipologie arrangiamento
                    '
                    If Sistema(Left(TabCam(i, 5), 6), 0) > " " Then
                        ' Nightly rows run only when the board value is above a space. Each web
                        ' arrangement row with this booking, RoomId and level becomes one row in
                        ' Arrangiamento.
                        RSWbArr.FindFirst("BookingNumber = '" & Replace(RSWbRes.Fields("BookingNumber").Value & "", "'", "''") & "' and RoomId = " & Val(TabCam(i, 1)) & " and RoomId_level = " & i)
                        Do Until RSWbArr.NoMatch
                            ' The existing-row lookup keys on hotel 1, start day and "*" plus the
                            ' six-character room number, not on the booking number.
                            RS_Arr.FindFirst("NumeroHotel = 1 and DataInizio = '" & Replace(RSWbArr.Fields("DayDate").Value & "", "'", "''") & "' and NumeroCamera = '*" & Replace(Left(TabCam(i, 3), 6), "'", "''") & "'")
                            If RS_Arr.NoMatch = False Then
                                RS_Arr.Edit()
                            Else
                                RS_Arr.AddNew()
                            End If
                            RS_Arr.Fields("NumeroHotel").Value() = 1
                            RS_Arr.Fields("CodiceCliente").Value() = NumPren
                            RS_Arr.Fields("NumeroCamera").Value() = "*" & Left(TabCam(i, 3), 6)
                            RS_Arr.Fields("Calendario").Value() = " "
                            RS_Arr.Fields("Tariffario").Value() = " "
                            RS_Arr.Fields("Arrangiamento").Value() = Sistema(Left(TabCam(i, 5), 6), 0)
                            ' TrovaArr1 opens and closes its own database, so this runs once per
                            ' night.
                            RS_Arr.Fields("VoceAddebito").Value() = TrovaArr1(Left(TabCam(i, 5), 6))
                            RS_Arr.Fields("Descrizione").Value() = Sistema(Left(TabCam(i, 5), 6), 0)
                            RS_Arr.Fields("Quantità").Value() = 1
                            RS_Arr.Fields("ImportoUnitario").Value() = RSWbArr.Fields("Amount").Value
                            RS_Arr.Fields("ImportoTotale").Value() = RSWbArr.Fields("Amount").Value
                            RS_Arr.Fields("NumeroConto").Value() = 1
                            RS_Arr.Fields("Pacchetto").Value() = 1
                            RS_Arr.Fields("DataInizio").Value() = RSWbArr.Fields("DayDate").Value
                            Data = RSWbArr.Fields("DayDate").Value
                            ' DayDate is read as yyyyMMdd and rearranged to dd/MM/yyyy so DateAdd
                            ' can parse it.
                            Data = Mid(Data, 7, 2) & "/" & Mid(Data, 5, 2) & "/" & Mid(Data, 1, 4)
                            ' Adding one day makes each arrangement cover a single night; the last
                            ' day of a month rolls into day 01 of the next month.
                            Data = Format(DateAdd("d", 1, Data), "dd/MM/yyyy")
                            ' Back to yyyyMMdd: characters 7-10 are the year, 4-5 the month, 1-2
                            ' the day.
                            Data = Mid(Data, 7, 4) & Mid(Data, 4, 2) & Mid(Data, 1, 2)
                            RS_Arr.Fields("DataFine").Value() = Data
                            RS_Arr.Fields("OffertaS").Value() = " "
                            RS_Arr.Fields("TipoArran").Value() = "C"
                            RS_Arr.Update()
                            ' FindNext with the same criteria moves to the next night for this
                            ' room; the loop ends when NoMatch is set.
                            RSWbArr.FindNext("BookingNumber = '" & Replace(RSWbRes.Fields("BookingNumber").Value & "", "'", "''") & "' and RoomId = " & Val(TabCam(i, 1)) & " and RoomId_level = " & i)
                        Loop
                    End If

                    ' The room row's Edit or AddNew has stayed pending through the arrangement
                    ' loop and is saved only here.
                    RS_Room.Update()

                End If
            Next

            ' Both databases are closed before the availability call and the message box; DBArr is
            ' closed after the If block.
            db.Close()
            DBRoom.Close()

            ' The availability call comes after every header and room row for the new number has
            ' been saved.
            Call AggDispoMon("P", NumPren, 1)
            MsgBox("Numero assegnato alla prenotazione : " & NumPren, MsgBoxStyle.OkOnly, "TaltaVio")

            ' The workstation refresh files are rewritten only after the user dismisses the number
            ' message.
            For i = 0 To Val(Environ("NTERM"))
                NF = FreeFile()
                FileOpen(NF, "T" & i, OpenMode.Output)
                Print(NF, " " & Chr(13) & Chr(10))
                FileClose(NF)
            Next
        End If
        ' Reached by both branches, so the arrangement database is closed whatever path was taken.
        DBArr.Close()

    End Sub


    ''' <summary>
    ''' Looks up the trimmed code in the Rates table of SH_IB_base.mdb and returns its RateVoceSH as
    ''' an Integer.
    ''' </summary>
    Function TrovaArr1(ByVal Sigla As String) As Integer

        Dim db As Database = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "SH_IB_base.mdb")
        Dim RS_Temp As Recordset = db.OpenRecordset("Rates", RecordsetTypeEnum.dbOpenDynaset)
        RS_Temp.FindFirst("RateCodeSH = '" & Replace(Trim(Sigla), "'", "''") & "'")
        If RS_Temp.NoMatch = False Then
            TrovaArr1 = CInt(RS_Temp.Fields("RateVoceSH").Value)
        Else
            ' An unknown or blank code yields 0 rather than an error.
            TrovaArr1 = 0
        End If

        db.Close()

    End Function

    ''' <summary>
    ''' Reads and advances the booking counter for hotel 1 in Contatori.mdb, returning the new
    ''' value.
    ''' </summary>
    Function NumPreno() As Long

        Dim db As Database = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Contatori.mdb")
        Dim RS_Temp As Recordset = db.OpenRecordset("Contatori", RecordsetTypeEnum.dbOpenDynaset)
        RS_Temp.FindFirst("NumeroHotel = 1")
        Dim NumPren As Integer
        If RS_Temp.NoMatch = False Then
            RS_Temp.Edit()
            ' The stored count plus one is both saved and returned; a stored 41 gives 42.
            NumPren = RS_Temp.Fields("PrenotazioniHotel").Value + 1
            RS_Temp.Fields("PrenotazioniHotel").Value() = NumPren
            RS_Temp.Update()
        Else
            ' Without a counter row for hotel 1 the result is 1, and no row is created, so every
            ' call then returns 1.
            NumPren = 1
        End If
        NumPreno = NumPren
        db.Close()

    End Function

End Module
