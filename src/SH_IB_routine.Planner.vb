' Keeps two day-by-day stores in step with one booking: the per-room month rows in Monitor that
' the planner draws, and the per-room-type month rows of free, confirmed, optioned and allotment
' counts in DisponibilitàTipi. Each row holds 31 fixed-width day slots inside strings, so every
' change reads a slot by offset, splices a new value in with Left and Right, and writes the whole
' string back. The booking header, rooms, guest list, allotment references, colours and Riserva
' rows come from separate Access databases under the SHDATI folder. The routine also reads shared
' values such as HotelRif, ParamGenerali and ActivePwd, and assigns GiorniMese(2) and DBAlt
' itself.
Partial Module SH_IB_routine

    ''' <summary>
    ''' Updates the room planner (Monitor) and the daily counts per room type for booking Codice.
    ''' Work is done only when PC is "P"; any other value just opens and closes the room-type and
    ''' availability databases. In the planner, FlagCA = 0 blanks the booking's days and any other
    ''' value writes them. In the counts, FlagCA = 1 takes rooms out of the free count and adds them
    ''' to the status count, and any other value reverses that. A date error shows a message and
    ''' leaves at once, closing the databases, so rooms handled before it stay updated.
    ''' </summary>
    Public Sub AggDispoMon(ByVal PC As String, ByVal Codice As Long, ByVal FlagCA As Integer)

        Dim DbTipiCam As DAO.Database
        Dim RsTipiCam As DAO.Recordset
        Dim DbScheda As DAO.Database
        Dim RsScheda As DAO.Recordset
        Dim DbListaC As DAO.Database
        Dim RsListaC As DAO.Recordset
        Dim DbCamere As DAO.Database
        Dim RsCamere As DAO.Recordset
        Dim DbRifAll As DAO.Database
        Dim RsRifAll As DAO.Recordset
        Dim DbColori As DAO.Database
        Dim RsColori As DAO.Recordset
        Dim DbDispo As DAO.Database
        Dim RsMonitor As DAO.Recordset
        Dim RsTOccupaz As DAO.Recordset
        Dim RsTAllot As DAO.Recordset
        Dim RsDispTipi As DAO.Recordset
        Dim RsDispTipiCamPre As DAO.Recordset
        ' In both passes aa, mm and anno walk forward from the first day, one month per loop turn,
        ' while si, mmfin and annofin hold the end. sp is the count being changed for one day. si5
        ' is the room count of the current room row, or the unused rooms of an allotment day, and
        ' si6 is an allotment day's total rooms. In Visual Basic .NET every name in this list is
        ' an Integer.
        Dim aa, i, si, sp, aaInizio, mmInizio, si5, si6 As Integer
        Dim mmfin As Integer
        Dim annoInizio As Integer
        Dim QuantitaTipo As Integer
        Dim QuantitaCambio As Integer
        Dim NumeroHotel As Integer
        Dim SerieAA As String
        Dim mm As Integer
        Dim TipoCamTmp As String
        Dim anno As Integer
        Dim annofin As Integer
        Dim Data1 As String
        Dim Data2 As String

        Dim TipoCameraCambio As String
        Dim AmtDisp As String = ""
        Dim strTipoPren As String

        Dim DataGiorno As String
        Dim RifTipoColore As String
        Dim StringaApp As String = ""
        Dim StringaApp2 As String = ""

        Dim Libere As String = ""
        Dim Confermate As String = ""
        Dim Occupate As String = ""
        Dim Opzionate As String = ""
        Dim StringaApp4 As String = ""

        Dim StringaApp6 As String = ""
        Dim StringaApp7 As String = ""

        Dim Uso, Codici, CodTmp, Nomi, Redc, Greenc, Bluec As String
        Dim spostamento, Red, Green, Blue As Integer
        Dim AppCodice As Long = 0
        Dim NomeComp, TipoColoCliente As String

        ' TipiCamere and Disponibilita are opened for every PC value, so the two closes after the
        ' PC block must be reached on every path, including a jump to Chiusura.
        DbTipiCam = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        RsTipiCam = DbTipiCam.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)

        DbDispo = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        RsDispTipi = DbDispo.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' RsDispTipi and RsDispTipiCamPre are two separate cursors on the same table. Finding the
        ' allotment type's month row on one never moves the other off the booked type's month row.
        RsDispTipiCamPre = DbDispo.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)

        If PC = "P" Then
            DbScheda = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
            DbListaC = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
            DbCamere = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
            DbRifAll = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "RifAllot_Prenotazione.mdb")


            ' Each recordset is filtered only by booking number; the hotel condition is added by
            ' the later FindFirst calls.
            RsScheda = DbScheda.OpenRecordset("SELECT * FROM Scheda_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsListaC = DbListaC.OpenRecordset("SELECT * FROM ListaClienti_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsCamere = DbCamere.OpenRecordset("SELECT * FROM Camere_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsRifAll = DbRifAll.OpenRecordset("SELECT * FROM RifAllot_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)


            DbColori = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Colori.mdb")

            RsColori = DbColori.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)

            ' DBAlt is not declared in this routine; it is opened here and closed at Chiusura.
            ' RsTAllot and RsTOccupaz are two cursors on Riserva. The first is searched by this
            ' booking's number and room type for allotment bookings, and the second by the
            ' header's CodiceAllotment for bookings of type D.
            DBAlt = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Allotments.mdb")
            RsTAllot = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
            RsTOccupaz = DBAlt.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
            ' With no agency, firm or comment colour, the owner stays SFONDO with code 0, so the
            ' first colour lookup already asks for the background row.
            TipoColoCliente = "SFONDO"
            AppCodice = 0
            ' CodTmp right-aligns the booking number in 5 characters, the width of one day in the
            ' Monitor Codice string; Codice 42 gives three spaces followed by 42.
            CodTmp = Space(5 - Len(Codice.ToString.Trim)) & Codice.ToString.Trim

            'recupera dati per colorare sul FD
            RsScheda.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice)
            If RsScheda.NoMatch = False Then
                strTipoPren = RsScheda.Fields("TipoPrenotazione").Value
                RifTipoColore = CercaTipoColore(RsScheda.Fields("Commento").Value.ToString.Trim)
                ' Colour owner: an agency sets owner A with the agency code, and a firm then
                ' overrides with D and its code. Only without a firm does a non-empty result of
                ' CercaTipoColore on the Commento take over, with code 0, and that replaces an
                ' agency. Example: CodiceAgenzia 12 with CodiceDitta 7 gives D and 7;
                ' CodiceAgenzia 12, no firm and an empty result give A and 12.
                If RsScheda.Fields("CodiceAgenzia").Value > 0 Then
                    AppCodice = RsScheda.Fields("CodiceAgenzia").Value
                    TipoColoCliente = "A"
                End If
                If RsScheda.Fields("CodiceDitta").Value > 0 Then
                    AppCodice = RsScheda.Fields("CodiceDitta").Value
                    TipoColoCliente = "D"
                Else
                    If RifTipoColore > "" Then
                        TipoColoCliente = RifTipoColore
                        AppCodice = 0
                    End If
                End If
                ' Builds the Colori key StringaApp6 from the booking type and sets the one-letter
                ' code written into the planner. C and D both write C, O and T both write P, and R
                ' and 1 keep their letter. Any other type becomes Z, which skips the planner pass.
                ' Example: an optioned firm booking gives the key DOPZIO and the letter P.
                Select Case strTipoPren
                    Case "C" 'confermata
                        StringaApp6 = "CONFE"
                        If RifTipoColore > "" Then StringaApp6 = "TCONFE"
                        ' A D or A owner replaces the T-prefixed key set just above, so the T key
                        ' survives only when the owner is the CercaTipoColore value.
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DCONFE"
                            Case "A"
                                StringaApp6 = "ACONFE"
                        End Select
                    Case "D" 'confermata per ditta
                        strTipoPren = "C"
                        StringaApp6 = "CONFE"
                        If RifTipoColore > "" Then StringaApp6 = "TCONFE"
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DCONFE"
                            Case "A"
                                StringaApp6 = "ACONFE"
                        End Select
                    Case "O" 'opzionata
                        strTipoPren = "P"
                        StringaApp6 = "OPZIO"
                        If RifTipoColore > "" Then StringaApp6 = "TOPZIO"
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DOPZIO"
                            Case "A"
                                StringaApp6 = "AOPZIO"
                        End Select
                    Case "T" 'attesa
                        strTipoPren = "P"
                        StringaApp6 = "ATTES"
                        If RifTipoColore > "" Then StringaApp6 = "TATTES"
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DATTES"
                            Case "A"
                                StringaApp6 = "AATTES"
                        End Select
                    Case "R" 'allotment
                        StringaApp6 = "ALLOT"
                        If RifTipoColore > "" Then StringaApp6 = "TALLOT"
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DALLOT"
                            Case "A"
                                StringaApp6 = "AALLOT"
                        End Select
                    Case "1" 'occupata
                        StringaApp6 = "OCCUP"
                        If RifTipoColore > "" Then StringaApp6 = "TOCCUP"
                        Select Case TipoColoCliente
                            Case "D"
                                StringaApp6 = "DOCCUP"
                            Case "A"
                                StringaApp6 = "AOCCUP"
                        End Select
                    Case Else
                        strTipoPren = "Z"
                        Red = 255
                        Green = 255
                        Blue = 255
                End Select
                If strTipoPren <> "Z" Then
                    'recupero valori
                    RsColori.FindFirst("Tipo = '" & StringaApp6 & "' and Utente = '" & TipoColoCliente & "' and Codice = " & AppCodice)
                    If RsColori.NoMatch = False Then
                        Red = RsColori.Fields("R").Value
                        Green = RsColori.Fields("G").Value
                        Blue = RsColori.Fields("B").Value
                    Else
                        'se non c'è trova comunque sfondo
                        RsColori.FindFirst("Tipo = '" & StringaApp6 & "' and Utente = 'SFONDO' and Codice = 0")
                        If RsColori.NoMatch = False Then
                            Red = RsColori.Fields("R").Value
                            Green = RsColori.Fields("G").Value
                            Blue = RsColori.Fields("B").Value
                        End If
                    End If

                    ' Planner pass: only room rows with NumeroPersone > 0 are walked, by this
                    ' FindFirst and a FindNext with the same criteria at the end of the loop.
                    RsCamere.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                    'effettua aggiornamento disponibilità TUTTE le camere della prenotazione
                    Do Until RsCamere.NoMatch
                        'DAL MOMENTO CHE UN CLIENTE POTREBBE AVERE PIU CAMERE ASSEGNATE, E NON SAPPIAMO QUALE CONSIDERARE, 
                        'PRENDIAMO COME RIFERIMENTO IL CLIENTE SULLA PRIMA CAMERA PER QUANTO RIGUARDA IL COLORE.

                        RsListaC.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroCamera = '" & RsCamere.Fields("NumeroCamera").Value & "'")
                        ' The per-room guest name is used only when ParamGenerali(52) is N and the
                        ' guest list has a row for this room; otherwise the header's name is used.
                        ' When ActivePwd contains 1, a non-empty Ditta replaces it. When ActivePwd
                        ' contains 2, a non-empty Agenzia replaces it, so the agency wins when
                        ' both apply. NomeComp always begins with a space.
                        If RsListaC.NoMatch = False And ParamGenerali(52) = "N" Then
                            NomeComp = " " & RsListaC.Fields("NomeCliente").Value.ToString.Trim
                        Else
                            NomeComp = " " & RsScheda.Fields("NomeCliente").Value.ToString.Trim
                        End If
                        If InStr(ActivePwd, "1") > 0 Then
                            If RsScheda.Fields("Ditta").Value.ToString.Trim > "" Then
                                NomeComp = " " & RsScheda.Fields("Ditta").Value.ToString.Trim
                            End If
                        End If
                        If InStr(ActivePwd, "2") > 0 Then
                            If RsScheda.Fields("Agenzia").Value.ToString.Trim > "" Then
                                NomeComp = " " & RsScheda.Fields("Agenzia").Value.ToString.Trim
                            End If
                        End If
                        ' spostamento is the position in NomeComp of the three characters written
                        ' into the next day. It steps by 3 and wraps to 1 once past the end. It is
                        ' reset only per room, so the name runs on across month rows. Example:
                        ' NomeComp ' ABCDE' (6 characters) fills the days with ' AB', 'CDE', then
                        ' ' AB' again.
                        spostamento = 1

                        Data1 = RsCamere.Fields("DataArrivo").Value
                        Data2 = RsCamere.Fields("DataPartenza").Value
                        ' Dates are stored as yyyymmdd and rebuilt as dd/mm/yyyy for ControllaData
                        ' and ControllaDate; 20240315 becomes 15/03/2024.
                        If ControllaData(Mid(Data1, 7, 2) & "/" & Mid(Data1, 5, 2) & "/" & Mid(Data1, 1, 4)) = 0 Or ControllaData(Mid(Data2, 7, 2) & "/" & Mid(Data2, 5, 2) & "/" & Mid(Data2, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, 0, TM("Errore"))
                            GoTo Chiusura
                        End If

                        If ControllaDate(Mid(Data1, 7, 2) & "/" & Mid(Data1, 5, 2) & "/" & Mid(Data1, 1, 4), Mid(Data2, 7, 2) & "/" & Mid(Data2, 5, 2) & "/" & Mid(Data2, 1, 4)) = 0 Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, 0, TM("Errore"))
                            GoTo Chiusura
                        End If

                        ' CInt raises on non-numeric text, and only dates that passed both checks
                        ' reach here. Right(Data1, 2) is the day, Mid(Data1, 5, 2) the month and
                        ' Left(Data1, 4) the year.
                        aa = CInt(Microsoft.VisualBasic.Right(Data1, 2))
                        mm = CInt(Mid(Data1, 5, 2))
                        anno = CInt(Left(Data1, 4))

                        si = CInt(Microsoft.VisualBasic.Right(Data2, 2))
                        mmfin = CInt(Mid(Data2, 5, 2))
                        annofin = CInt(Left(Data2, 4))


                        ' Each turn fills one month row. An earlier month runs from aa to its last
                        ' day; the departure month runs to the day before departure, so the
                        ' departure day stays free. Example: arrival 20240130 and departure
                        ' 20240202 mark 30 and 31 January, then 1 February, and stop with aa = 2.
                        ' Equal arrival and departure dates mark nothing.
                        Do Until anno = annofin And mm = mmfin And aa = si
                            'passaggio arrivo
                            RsMonitor = DbDispo.OpenRecordset("Select * From Monitor Where NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & anno & CreaStringa(2 - Len(mm.ToString.Trim), "0") & mm.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
                            RsMonitor.Requery()
                            RsMonitor.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & anno & CreaStringa(2 - Len(mm.ToString.Trim), "0") & mm.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")
                            If RsMonitor.NoMatch = False Then
                                RsMonitor.Edit()
                            Else
                                ' A new month row is blanked to full width: 31 characters for Uso,
                                ' 31 × 5 = 155 for Codice, and 31 × 3 = 93 for Cliente and each
                                ' colour. This keeps every later slot offset inside the string.
                                RsMonitor.AddNew()
                                RsMonitor.Fields("NumeroHotel").Value = RsScheda.Fields("NumeroHotel").Value
                                RsMonitor.Fields("AMC").Value = anno & CreaStringa(2 - Len(mm.ToString.Trim), "0") & mm.ToString.Trim & RsCamere.Fields("NumeroCamera").Value.ToString.Trim
                                RsMonitor.Fields("Uso").Value = Space(31)
                                RsMonitor.Fields("Codice").Value = Space(155)
                                RsMonitor.Fields("Cliente").Value = Space(93)
                                RsMonitor.Fields("Red").Value = Space(93)
                                RsMonitor.Fields("Green").Value = Space(93)
                                RsMonitor.Fields("Blue").Value = Space(93)
                                RsMonitor.Update(1, 0)
                                ' After Update the added row is not the current record. It is
                                ' found again before Edit, using Format(mm, "00") to build the
                                ' same key.
                                RsMonitor.FindFirst("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and AMC = '" & anno & Format(mm, "00") & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")
                                RsMonitor.Edit()
                            End If

                            Uso = RsMonitor.Fields("Uso").Value
                            Codici = RsMonitor.Fields("Codice").Value
                            Nomi = RsMonitor.Fields("Cliente").Value
                            Redc = RsMonitor.Fields("Red").Value
                            Greenc = RsMonitor.Fields("Green").Value
                            Bluec = RsMonitor.Fields("Blue").Value
                            ' In the departure month the days run only to si - 1; in any earlier
                            ' month they run to the month's last day, taken from GiorniMese.
                            If anno = annofin And mm = mmfin Then
                                For i = aa To si - 1
                                    If FlagCA = 0 Then
                                        ' Day i sits at character i of Uso and at offset (i - 1) ×
                                        ' 5 or (i - 1) × 3 in the other strings. Left keeps the
                                        ' days before it and Right keeps the days after, so the
                                        ' length never changes. Example: i = 3 keeps 10 code
                                        ' characters, inserts 5 and keeps the last 140, giving
                                        ' 155. FlagCA = 0 fills the slot with a space, 00000 and
                                        ' blanks.
                                        Uso = Left(Uso, i - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - i)
                                        Codici = Left(Codici, (i - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codici, (31 - i) * 5)
                                        Nomi = Left(Nomi, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Nomi, (31 - i) * 3)
                                        Redc = Left(Redc, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Redc, (31 - i) * 3)
                                        Greenc = Left(Greenc, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Greenc, (31 - i) * 3)
                                        Bluec = Left(Bluec, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Bluec, (31 - i) * 3)

                                    Else
                                        ' Writes the planner letter, the padded booking number,
                                        ' the next three name characters, and each colour as three
                                        ' digits, so 255 stays 255 and 7 becomes 007.
                                        Uso = Left(Uso, i - 1) & strTipoPren & Microsoft.VisualBasic.Right(Uso, 31 - i)
                                        Codici = Left(Codici, (i - 1) * 5) & CodTmp & Microsoft.VisualBasic.Right(Codici, (31 - i) * 5)
                                        Nomi = Left(Nomi, (i - 1) * 3) & Mid(NomeComp, spostamento, 3) & Microsoft.VisualBasic.Right(Nomi, (31 - i) * 3)
                                        Redc = Left(Redc, (i - 1) * 3) & Format(Red, "000") & Microsoft.VisualBasic.Right(Redc, (31 - i) * 3)
                                        Greenc = Left(Greenc, (i - 1) * 3) & Format(Green, "000") & Microsoft.VisualBasic.Right(Greenc, (31 - i) * 3)
                                        Bluec = Left(Bluec, (i - 1) * 3) & Format(Blue, "000") & Microsoft.VisualBasic.Right(Bluec, (31 - i) * 3)

                                    End If
                                    spostamento = spostamento + 3
                                    If spostamento > Len(NomeComp) Then
                                        spostamento = 1
                                    End If
                                Next i
                                ' Setting aa to si meets the loop's end test once this month row
                                ' is written.
                                aa = si
                            Else
                                ' February's entry in the shared GiorniMese table is set from
                                ' Bisestile for this year before it bounds the day loop.
                                GiorniMese(2) = 28 + Bisestile(anno)
                                For i = aa To GiorniMese(mm)
                                    If FlagCA = 0 Then
                                        Uso = Left(Uso, i - 1) & " " & Microsoft.VisualBasic.Right(Uso, 31 - i)
                                        Codici = Left(Codici, (i - 1) * 5) & "00000" & Microsoft.VisualBasic.Right(Codici, (31 - i) * 5)
                                        Nomi = Left(Nomi, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Nomi, (31 - i) * 3)
                                        Redc = Left(Redc, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Redc, (31 - i) * 3)
                                        Greenc = Left(Greenc, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Greenc, (31 - i) * 3)
                                        Bluec = Left(Bluec, (i - 1) * 3) & "   " & Microsoft.VisualBasic.Right(Bluec, (31 - i) * 3)
                                    Else
                                        Uso = Left(Uso, i - 1) & strTipoPren & Microsoft.VisualBasic.Right(Uso, 31 - i)
                                        Codici = Left(Codici, (i - 1) * 5) & CodTmp & Microsoft.VisualBasic.Right(Codici, (31 - i) * 5)
                                        Nomi = Left(Nomi, (i - 1) * 3) & Mid(NomeComp, spostamento, 3) & Microsoft.VisualBasic.Right(Nomi, (31 - i) * 3)
                                        Redc = Left(Redc, (i - 1) * 3) & Format(Red, "000") & Microsoft.VisualBasic.Right(Redc, (31 - i) * 3)
                                        Greenc = Left(Greenc, (i - 1) * 3) & Format(Green, "000") & Microsoft.VisualBasic.Right(Greenc, (31 - i) * 3)
                                        Bluec = Left(Bluec, (i - 1) * 3) & Format(Blue, "000") & Microsoft.VisualBasic.Right(Bluec, (31 - i) * 3)
                                    End If
                                    spostamento = spostamento + 3
                                    If spostamento > Len(NomeComp) Then
                                        spostamento = 1
                                    End If
                                Next i
                                ' Moves to day 1 of the next month; December rolls over to January
                                ' of the next year.
                                aa = 1
                                mm = mm + 1
                                If mm > 12 Then
                                    mm = 1
                                    anno = anno + 1
                                End If
                            End If
                            RsMonitor.Fields("Uso").Value = Uso
                            RsMonitor.Fields("Codice").Value = Codici
                            RsMonitor.Fields("Cliente").Value = Nomi
                            RsMonitor.Fields("Red").Value = Redc
                            RsMonitor.Fields("Green").Value = Greenc
                            RsMonitor.Fields("Blue").Value = Bluec

                            ' Each month row is saved before the next month's row is opened.
                            RsMonitor.Update(1, 0)
                        Loop
                        RsCamere.FindNext("NumeroHotel = " & RsScheda.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                    Loop

                End If

                'termine aggiorna colore
                'diminuisce per la prenotazione a meno che sia scaduta e che venga cambiato lo stato
                'aumenta per il nuovo status qualunque esso sia

                'passaggio arrivo
                strTipoPren = RsScheda.Fields("TipoPrenotazione").Value
                ' strTipoPren has just been reloaded from the header because the planner pass
                ' rewrote D to C and O or T to P, and the counts below need the original letters.
                ' This counts pass also runs for a type that became Z above. Rooms are matched on
                ' HotelRif here, whereas the planner pass used the header's NumeroHotel.
                RsCamere.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")

                Do While RsCamere.NoMatch = False

                    ' TipoCameraCambio starts as the booked type. For a room row of type D that
                    ' has a RifAllot entry, it becomes that entry's TipoCameraAll. When the two
                    ' types differ, the allotment type's month row is edited alongside the booked
                    ' type's.
                    TipoCameraCambio = RsCamere.Fields("TipoCamera").Value
                    NumeroHotel = RsCamere.Fields("NumeroHotel").Value
                    'per controllo da disponibilità prima di entrata definitiva nell'occupazione !!!!!
                    If RsCamere.Fields("TipoPrenotazione").Value = "D" Then
                        RsRifAll.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsCamere.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '" & RsCamere.Fields("NumeroCamera").Value.ToString.Trim & "'")
                        If RsRifAll.NoMatch = False Then TipoCameraCambio = RsRifAll.Fields("TipoCameraAll").Value.ToString.Trim
                    End If

                    ' For an allotment header with a valid DataScadenza later than the arrival,
                    ' counting starts at the expiry date; yyyymmdd strings compare in date order.
                    ' Example: arrival 20240601 and expiry 20240610 start the counts on 10 June.
                    If strTipoPren = "R" And RsScheda.Fields("DataScadenza").Value > "" And RsScheda.Fields("DataScadenza").Value > RsCamere.Fields("DataArrivo").Value And ControllaData(Mid(RsScheda.Fields("DataScadenza").Value, 7, 2) & "/" & Mid(RsScheda.Fields("DataScadenza").Value, 5, 2) & "/" & Mid(RsScheda.Fields("DataScadenza").Value, 1, 4)) = 1 Then
                        Data1 = RsScheda.Fields("DataScadenza").Value
                    Else
                        Data1 = RsCamere.Fields("DataArrivo").Value
                    End If
                    Data2 = RsCamere.Fields("DataPartenza").Value
                    If ControllaData(Mid(Data1, 7, 2) & "/" & Mid(Data1, 5, 2) & "/" & Mid(Data1, 1, 4)) = 0 Or ControllaData(Mid(Data2, 7, 2) & "/" & Mid(Data2, 5, 2) & "/" & Mid(Data2, 1, 4)) = 0 Then
                        ' For an allotment header, a failed date check shows no message and
                        ' counting goes on. Val below reads non-numeric text as 0 instead of
                        ' raising.
                        If strTipoPren <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, 0, TM("Errore"))
                            GoTo Chiusura
                        End If
                    End If

                    If ControllaDate(Mid(Data1, 7, 2) & "/" & Mid(Data1, 5, 2) & "/" & Mid(Data1, 1, 4), Mid(Data2, 7, 2) & "/" & Mid(Data2, 5, 2) & "/" & Mid(Data2, 1, 4)) = 0 Then
                        If strTipoPren <> "R" Then
                            IntApp = MsgBox(TM("Errore riscontrato nella Prenotazione n.") & " " & RsCamere.Fields("NumeroPrenotazione").Value, 0, TM("Errore"))
                            GoTo Chiusura
                        End If
                    End If

                    aa = Val(Microsoft.VisualBasic.Right(Data1, 2))
                    mm = Val(Mid(Data1, 5, 2))
                    anno = Val(Left(Data1, 4))

                    si = Val(Microsoft.VisualBasic.Right(Data2, 2))
                    mmfin = Val(Mid(Data2, 5, 2))
                    annofin = Val(Left(Data2, 4))

                    ' si becomes the last night, the day before departure. A departure on the 1st
                    ' steps back to the last day of the previous month, with January stepping back
                    ' to December of the previous year. Example: departure 20250101 gives 31
                    ' December 2024, and 20240301 gives 29 February when Bisestile(2024) holds.
                    si = si - 1
                    If si = 0 Then
                        mmfin = mmfin - 1
                        If mmfin = 0 Then
                            mmfin = 12
                            annofin = annofin - 1
                        End If
                        If Bisestile(annofin) And mmfin = 2 Then
                            GiorniMese(2) = 29
                        Else
                            GiorniMese(2) = 28
                        End If
                        si = GiorniMese(mmfin)
                    End If

                    ' The start day, month and year are saved here and restored after this room's
                    ' months are done.
                    aaInizio = aa
                    mmInizio = mm
                    annoInizio = anno
                    ' si5 is the number of rooms on this room row. QuantitaTipo is the total rooms
                    ' of the booked type, which seeds the free count of a new month row.
                    RsTipiCam.FindFirst("NumeroHotel = " & NumeroHotel & " and Sigla = '" & RsCamere.Fields("TipoCamera").Value.ToString.Trim & "'")
                    TipoCamTmp = RsCamere.Fields("TipoCamera").Value.ToString.Trim
                    si5 = RsCamere.Fields("QuantitàCamere").Value
                    QuantitaTipo = RsTipiCam.Fields("Quantita").Value
                    ' Unlike the planner pass, this end test includes si, since si is already the
                    ' last night. Each turn handles one month of the booked type and, when it
                    ' differs, of the allotment type. Example: arrival 20240130 and departure
                    ' 20240202 give si = 1 in February. 30 and 31 January and 1 February are
                    ' counted, then aa = 2 ends the loop.
                    Do While anno < annofin Or (anno = annofin And mm < mmfin) Or (anno = annofin And mm = mmfin And aa < si) Or (anno = annofin And mm = mmfin And aa = si)
                        'passaggio arrivo

                        SerieAA = anno.ToString.Trim
                        ' SerieAA is yyyymm; joined with a type sigla it forms the AMT key, so
                        ' 202403 with DBL gives 202403DBL.
                        If mm < 10 Then SerieAA = SerieAA & "0" & mm.ToString.Trim Else SerieAA = SerieAA & mm.ToString.Trim
                        ' The allotment type's row is loaded only when its type differs from the
                        ' booked type. Otherwise Libere, Confermate, Opzionate and AmtDisp play no
                        ' part in this month.
                        If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                            RsDispTipi.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & SerieAA & TipoCameraCambio & "'")
                            If RsDispTipi.NoMatch = True Then
                                ' A missing month row starts with every day's free count at
                                ' the allotment type's total and all other counts at 0, each as
                                ' five right-aligned characters. After Update the record is not
                                ' current, so it is found again before the write-back.
                                RsTipiCam.FindFirst("NumeroHotel = " & NumeroHotel & " and Sigla = '" & Replace(TipoCameraCambio, "'", "''") & "'")
                                QuantitaCambio = RsTipiCam.Fields("Quantita").Value
                                RsDispTipi.AddNew()
                                RsDispTipi.Fields("NumeroHotel").Value = NumeroHotel
                                RsDispTipi.Fields("AMT").Value = SerieAA & TipoCameraCambio
                                Libere = Space(155)
                                Confermate = Space(155)
                                Occupate = Space(155)
                                Opzionate = Space(155)
                                AmtDisp = Space(155)
                                For i = 1 To 31
                                    Libere = Left(Libere, (i - 1) * 5) & Space(5 - Len(QuantitaCambio.ToString.Trim)) & QuantitaCambio.ToString.Trim & Microsoft.VisualBasic.Right(Libere, (31 - i) * 5)
                                    Occupate = Left(Occupate, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(Occupate, (31 - i) * 5)
                                    Confermate = Left(Confermate, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(Confermate, (31 - i) * 5)
                                    Opzionate = Left(Opzionate, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(Opzionate, (31 - i) * 5)
                                    AmtDisp = Left(AmtDisp, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(AmtDisp, (31 - i) * 5)
                                Next i
                                RsDispTipi.Fields("Libere").Value = Libere
                                RsDispTipi.Fields("Occupate").Value = Occupate
                                RsDispTipi.Fields("Confermate").Value = Confermate
                                RsDispTipi.Fields("Opzionate").Value = Opzionate
                                RsDispTipi.Fields("Allotment").Value = AmtDisp
                                RsDispTipi.Update(1, 0)
                            Else
                                ' An existing allotment-type row's five count strings are read
                                ' into buffers that the day loops edit and the end of the turn
                                ' writes back.
                                Libere = RsDispTipi.Fields("Libere").Value
                                Occupate = RsDispTipi.Fields("Occupate").Value
                                Confermate = RsDispTipi.Fields("Confermate").Value
                                Opzionate = RsDispTipi.Fields("Opzionate").Value
                                AmtDisp = RsDispTipi.Fields("Allotment").Value
                            End If
                        End If
                        'DispoMaese Camere prenotate
                        RsDispTipiCamPre.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & SerieAA & TipoCamTmp & "'")
                        If RsDispTipiCamPre.NoMatch = True Then
                            RsDispTipiCamPre.AddNew()
                            RsDispTipiCamPre.Fields("NumeroHotel").Value = NumeroHotel
                            RsDispTipiCamPre.Fields("AMT").Value = SerieAA & TipoCamTmp
                            StringaApp = Space(155)
                            StringaApp2 = Space(155)
                            StringaApp6 = Space(155)
                            StringaApp7 = Space(155)
                            StringaApp4 = Space(155)

                            For i = 1 To 31
                                ' A new row starts every day's free count at QuantitaTipo,
                                ' right-aligned in five characters, and every other count at 0. A
                                ' QuantitaTipo of 12 gives three spaces followed by 12.
                                StringaApp = Left(StringaApp, (i - 1) * 5) & Space(5 - Len(QuantitaTipo.ToString.Trim)) & QuantitaTipo.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp, (31 - i) * 5)
                                StringaApp6 = Left(StringaApp6, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(StringaApp6, (31 - i) * 5)
                                StringaApp2 = Left(StringaApp2, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(StringaApp2, (31 - i) * 5)
                                StringaApp7 = Left(StringaApp7, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(StringaApp7, (31 - i) * 5)
                                StringaApp4 = Left(StringaApp4, (i - 1) * 5) & "    0" & Microsoft.VisualBasic.Right(StringaApp4, (31 - i) * 5)
                            Next i
                            RsDispTipiCamPre.Fields("Libere").Value = StringaApp
                            RsDispTipiCamPre.Fields("Occupate").Value = StringaApp6
                            RsDispTipiCamPre.Fields("Confermate").Value = StringaApp2
                            RsDispTipiCamPre.Fields("Opzionate").Value = StringaApp7
                            RsDispTipiCamPre.Fields("Allotment").Value = StringaApp4
                            ' After Update the added row is not current; the write-back after the
                            ' day loops finds it again by its AMT key.
                            RsDispTipiCamPre.Update(1, 0)
                        Else
                            StringaApp = RsDispTipiCamPre.Fields("Libere").Value
                            StringaApp6 = RsDispTipiCamPre.Fields("Occupate").Value
                            StringaApp2 = RsDispTipiCamPre.Fields("Confermate").Value
                            StringaApp7 = RsDispTipiCamPre.Fields("Opzionate").Value
                            StringaApp4 = RsDispTipiCamPre.Fields("Allotment").Value
                        End If
                        If anno = annofin And mm = mmfin Then
                            ' In the departure month the counts cover aa to si inclusive.
                            For i = aa To si
                                ' DataGiorno is the day as yyyymmdd, the form used by
                                ' DataAllotments.
                                DataGiorno = anno
                                If mm < 10 Then
                                    DataGiorno = DataGiorno & "0" & mm.ToString.Trim
                                Else
                                    DataGiorno = DataGiorno & mm.ToString.Trim
                                End If
                                If i < 10 Then
                                    DataGiorno = DataGiorno & "0" & i.ToString.Trim
                                Else
                                    DataGiorno = DataGiorno & i.ToString.Trim
                                End If
                                'OCCORRE RIVERIFICARE LE CAMERE CHE ERANO STATE PRENOTATE E NON SOLO SOST LA SCIA
                                'ORA SE CAMERA PRENOTATA PRENDI PRENOTATE AGG ALTRIMENTI PRENDI SOLO QUELLE PRENOTATE
                                If strTipoPren = "R" Then
                                    RsTAllot.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & DataGiorno & "' and TipoCamere = '" & TipoCamTmp & "'")
                                    If RsTAllot.NoMatch = False Then
                                        si5 = IIf(RsTAllot.Fields("CamereNonUtilizzate").Value > 0, RsTAllot.Fields("CamereNonUtilizzate").Value, 0)
                                        si6 = RsTAllot.Fields("TotaleCamere").Value
                                    End If
                                End If

                                ' The free count for day i is the five characters at offset (i -
                                ' 1) × 5. For an allotment header it moves by the allotment's
                                ' total rooms; for every type but D it moves by si5. FlagCA = 1
                                ' subtracts and any other value adds.
                                sp = Val(Mid(StringaApp, 1 + (i - 1) * 5, 5))
                                If strTipoPren <> "D" Then
                                    If strTipoPren = "R" Then
                                        If FlagCA = 1 Then
                                            sp = sp - si6
                                        Else
                                            sp = sp + si6
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            sp = sp - si5
                                        Else
                                            sp = sp + si5
                                        End If
                                    End If

                                End If

                                ' For type D, the day row of the header's CodiceAllotment in
                                ' Riserva decides. If that row is marked Scaduto = S, or is
                                ' missing, the free count moves by si5. If it exists and is not
                                ' marked, the free count is left alone and the allotment count
                                ' moves instead, further down.
                                If strTipoPren = "D" Then
                                    RsTOccupaz.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                    If RsTOccupaz.NoMatch = False Then
                                        If RsTOccupaz.Fields("Scaduto").Value = "S" Then
                                            If FlagCA = 1 Then
                                                sp = sp - si5
                                            Else
                                                sp = sp + si5
                                            End If
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            sp = sp - si5
                                        Else
                                            sp = sp + si5
                                        End If
                                    End If
                                End If

                                ' sp is written back right-aligned in five characters, so 7
                                ' becomes four spaces and 7, and -3 becomes three spaces and -3.
                                StringaApp = Left(StringaApp, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp, (31 - i) * 5)
                                ' The status count moves opposite to the free count. With FlagCA =
                                ' 1, si5 is added to Confermate for C and D, to Opzionate for O
                                ' and T, and to Allotment for R, where si5 is the unused rooms.
                                ' Type 1 and any other letter change only the free count.
                                If strTipoPren = "C" Then
                                    sp = Val(Mid(StringaApp2, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If

                                    StringaApp2 = Left(StringaApp2, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp2, (31 - i) * 5)
                                ElseIf strTipoPren = "D" Then

                                    sp = Val(Mid(StringaApp2, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If

                                    StringaApp2 = Left(StringaApp2, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp2, (31 - i) * 5)

                                    ' On a live allotment day, a D booking takes its rooms from an
                                    ' allotment count. When the types differ, that is the
                                    ' allotment type's row; when they match, it is the booked
                                    ' type's row. Example: si5 = 2 and FlagCA = 1 on a live day
                                    ' turn Allotment 5 into 3, raise Confermate by 2 and leave the
                                    ' free count. On an expired day, the free count falls by 2
                                    ' instead.
                                    If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                                        sp = Val(Mid(AmtDisp, 1 + (i - 1) * 5, 5))
                                    Else
                                        sp = Val(Mid(StringaApp4, 1 + (i - 1) * 5, 5))
                                    End If
                                    RsTOccupaz.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                    If RsTOccupaz.NoMatch = False Then
                                        If RsTOccupaz.Fields("Scaduto").Value <> "S" Then
                                            If FlagCA = 1 Then
                                                sp = sp - si5
                                            Else
                                                sp = sp + si5
                                            End If
                                        End If
                                    End If
                                    If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                                        AmtDisp = Left(AmtDisp, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(AmtDisp, (31 - i) * 5)
                                    Else
                                        StringaApp4 = Left(StringaApp4, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp4, (31 - i) * 5)
                                    End If
                                ElseIf strTipoPren = "O" Or strTipoPren = "T" Then
                                    sp = Val(Mid(StringaApp7, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If
                                    StringaApp7 = Left(StringaApp7, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp7, (31 - i) * 5)
                                ElseIf strTipoPren = "R" Then
                                    ' Example: an allotment day with TotaleCamere 10 and
                                    ' CamereNonUtilizzate 4, under FlagCA = 1, lowers the free
                                    ' count by 10 and raises Allotment by 4.
                                    sp = Val(Mid(StringaApp4, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If
                                    StringaApp4 = Left(StringaApp4, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp4, (31 - i) * 5)

                                End If
                            Next i
                            ' aa past si fails the loop's end test, and the month test below is
                            ' false in the departure month, so the loop ends here.
                            aa = si + 1
                        End If
                        ' And binds tighter than Or, so this holds for an earlier month of the
                        ' same year or for any earlier year. Such a month is counted from aa to
                        ' its last day, using the same per-day rules as the departure-month block
                        ' above.
                        If anno = annofin And mm < mmfin Or anno < annofin Then
                            ' February's length is set to 29 or 28 from this month's year before
                            ' it bounds the day loop.
                            If Bisestile(anno) And mm = 2 Then
                                GiorniMese(2) = 29
                            Else
                                GiorniMese(2) = 28
                            End If
                            For i = aa To GiorniMese(mm)
                                DataGiorno = anno
                                If mm < 10 Then
                                    DataGiorno = DataGiorno & "0" & mm.ToString.Trim
                                Else
                                    DataGiorno = DataGiorno & mm.ToString.Trim
                                End If
                                If i < 10 Then
                                    DataGiorno = DataGiorno & "0" & i.ToString.Trim
                                Else
                                    DataGiorno = DataGiorno & i.ToString.Trim
                                End If
                                'OCCORRE RIVERIFICARE LE CAMERE CHE ERANO STATE PRENOTATE E NON SOLO SOST LA SCIA

                                'ORA SE CAMERA PRENOTATA PRENDI PRENOTATE AGG ALTRIMENTI PRENDI SOLO QUELLE PRENOTATE
                                If strTipoPren = "R" Then
                                    RsTAllot.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & DataGiorno & "' and TipoCamere = '" & TipoCamTmp & "'")
                                    If RsTAllot.NoMatch = False Then
                                        si5 = IIf(RsTAllot.Fields("CamereNonUtilizzate").Value > 0, RsTAllot.Fields("CamereNonUtilizzate").Value, 0)
                                        si6 = RsTAllot.Fields("TotaleCamere").Value
                                    End If
                                End If

                                sp = Val(Mid(StringaApp, 1 + (i - 1) * 5, 5))
                                If strTipoPren <> "D" Then
                                    If strTipoPren = "R" Then
                                        If FlagCA = 1 Then
                                            sp = sp - si6
                                        Else
                                            sp = sp + si6
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            sp = sp - si5
                                        Else
                                            sp = sp + si5
                                        End If
                                    End If
                                End If

                                If strTipoPren = "D" Then
                                    RsTOccupaz.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                    If RsTOccupaz.NoMatch = False Then
                                        If RsTOccupaz.Fields("Scaduto").Value = "S" Then
                                            If FlagCA = 1 Then
                                                sp = sp - si5
                                            Else
                                                sp = sp + si5
                                            End If
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            sp = sp - si5
                                        Else
                                            sp = sp + si5
                                        End If
                                    End If
                                End If

                                StringaApp = Left(StringaApp, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp, (31 - i) * 5)
                                If strTipoPren = "C" Then
                                    sp = Val(Mid(StringaApp2, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If
                                    StringaApp2 = Left(StringaApp2, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp2, (31 - i) * 5)
                                ElseIf strTipoPren = "D" Then
                                    sp = Val(Mid(StringaApp2, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If

                                    StringaApp2 = Left(StringaApp2, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp2, (31 - i) * 5)

                                    If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                                        sp = Val(Mid(AmtDisp, 1 + (i - 1) * 5, 5))
                                    Else
                                        sp = Val(Mid(StringaApp4, 1 + (i - 1) * 5, 5))
                                    End If

                                    RsTOccupaz.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & RsScheda.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                    If RsTOccupaz.NoMatch = False Then
                                        If RsTOccupaz.Fields("Scaduto").Value <> "S" Then
                                            If FlagCA = 1 Then
                                                sp = sp - si5
                                            Else
                                                sp = sp + si5
                                            End If
                                        End If
                                    End If
                                    If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                                        AmtDisp = Left(AmtDisp, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(AmtDisp, (31 - i) * 5)
                                    Else
                                        StringaApp4 = Left(StringaApp4, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp4, (31 - i) * 5)
                                    End If
                                ElseIf strTipoPren = "O" Or strTipoPren = "T" Then
                                    sp = Val(Mid(StringaApp7, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If
                                    StringaApp7 = Left(StringaApp7, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp7, (31 - i) * 5)
                                ElseIf strTipoPren = "R" Then
                                    sp = Val(Mid(StringaApp4, 1 + (i - 1) * 5, 5))
                                    If FlagCA = 1 Then
                                        sp = sp + si5
                                    Else
                                        sp = sp - si5
                                    End If
                                    StringaApp4 = Left(StringaApp4, (i - 1) * 5) & Space(5 - Len(sp.ToString.Trim)) & sp.ToString.Trim & Microsoft.VisualBasic.Right(StringaApp4, (31 - i) * 5)
                                End If
                            Next i
                            ' Moves to the first day of the next month, rolling December over to
                            ' the next year.
                            aa = 1
                            mm = mm + 1
                            If mm > 12 Then
                                mm = 1
                                anno = anno + 1
                            End If
                        End If

                        ' The booked type's row is found again by its AMT key, since a row added
                        ' this turn is not current after Update. Libere, Confermate, Opzionate and
                        ' Allotment are written back; Occupate keeps its stored value.
                        RsDispTipiCamPre.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & SerieAA & TipoCamTmp & "'")
                        If RsDispTipiCamPre.NoMatch = False Then
                            RsDispTipiCamPre.Edit()
                            RsDispTipiCamPre.Fields("Libere").Value = StringaApp
                            RsDispTipiCamPre.Fields("Confermate").Value = StringaApp2
                            RsDispTipiCamPre.Fields("Opzionate").Value = StringaApp7
                            RsDispTipiCamPre.Fields("Allotment").Value = StringaApp4
                            RsDispTipiCamPre.Update(1, 0)
                        End If

                        ' When the allotment type differs, its row gets back the Libere,
                        ' Confermate and Opzionate that were loaded, together with the edited
                        ' AmtDisp. Only the allotment count can change on that row in this pass.
                        If TipoCamTmp.Trim <> TipoCameraCambio.Trim Then
                            RsDispTipi.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & SerieAA & TipoCameraCambio & "'")
                            If RsDispTipi.NoMatch = False Then
                                RsDispTipi.Edit()
                                RsDispTipi.Fields("Libere").Value = Libere
                                RsDispTipi.Fields("Confermate").Value = Confermate
                                RsDispTipi.Fields("Opzionate").Value = Opzionate
                                RsDispTipi.Fields("Allotment").Value = AmtDisp
                                RsDispTipi.Update(1, 0)
                            End If
                        End If

                    Loop
                    ' Restores the start saved before this room's month loop.
                    aa = aaInizio
                    mm = mmInizio
                    anno = annoInizio
                    ' Next room row of this booking with people, on the same criteria as the
                    ' FindFirst before the loop.
                    RsCamere.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                Loop
            End If

            ' The booking, colour and allotment databases are opened only for PC = "P", so they
            ' are closed only here, a date error included.
Chiusura:
            DBAlt.Close()
            DbScheda.Close()
            DbCamere.Close()
            DbColori.Close()
            DbRifAll.Close()
            DbListaC.Close()

        End If
        ' Reached for every PC value and after a jump to Chiusura, so the two databases opened
        ' before the PC test are closed on every path.
        DbTipiCam.Close()
        DbDispo.Close()

    End Sub

End Module
