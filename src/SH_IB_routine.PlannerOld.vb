Partial Module SH_IB_routine
    ''' <summary>
    ''' Updates availability for booking Codice. The grid update runs only when PC is "P"; any other
    ''' PC just opens and closes the two shared databases. FlagCA 0 clears the booking's days in the
    ''' room grid and any other value writes them. In the daily counts, FlagCA 1 takes rooms from
    ''' Libere and adds them to the status column, and every other value reverses that.
    ''' </summary>
    Sub AggDispoMon_old(ByVal PC As String, ByVal Codice As Long, ByVal FlagCA As Integer)
        ' Disponibilita.mdb holds both tables this routine changes. Monitor has one row per hotel,
        ' room and month, keyed by AMC, and carries the day-by-day grid. DisponibilitàTipi has one
        ' row per hotel, room type and month, keyed by AMT, and carries the daily counts. Every
        ' other database opened below is only read.
        Dim DbDispo As DAO.Database, TbMonitor As DAO.Recordset, TbMon As DAO.Recordset, NewTbMon As DAO.Recordset
        Dim DbSchedaP As DAO.Database, TbSchedaP As DAO.Recordset
        Dim DbCameraP As DAO.Database, TbCameraP As DAO.Recordset
        Dim DbClientiP As DAO.Database, TbClientiP As DAO.Recordset
        Dim DbRifAllotP As DAO.Database, TbRifAllotP As DAO.Recordset
        Dim DbLegenda As DAO.Database, TbLegenda As DAO.Recordset
        Dim DbTipiCam As DAO.Database, TbTipiCam As DAO.Recordset
        Dim DbDitte As DAO.Database, TbRiservaP As DAO.Recordset, TbRiservaSc As DAO.Recordset
        Dim InizioGG As Integer, InizioMM As Integer, InizioAA As Integer
        Dim FineGG As Integer, FineMM As Integer, FineAA As Integer
        Dim tmpinizgg As Integer, tmpinizmm As Integer, tmpinizaa As Integer
        Dim LTA As String, LTCODE As String, LTCLI As String
        Dim LTCOL As String, LTGREEN As String, LTBLUE As String, UtenteLegenda As String
        Dim InizArrivo As String, FineArrivo As String
        Dim TmpCliente As String
        Dim ColRosso As Integer, ColVerde As Integer, ColBlu As Integer
        Dim Punt As Integer
        ' These count strings start as placeholders. LibereTp, ConfermateTP, OpzionateTP and
        ' AllotTP are loaded or built from a TbMon record before they are read, because every read
        ' sits behind the same type-mismatch test that loads them.
        Dim LibereTp As String = Nothing
        Dim ConfermateTP As String = 0
        Dim OpzionateTP As String = 0
        Dim OccupateTp As String
        Dim AllotTP As String = 0
        Dim TpLTC As String, TpLTC1 As String, TpLTC2 As String, TpLTI1 As String, TpLTI2 As String
        Dim CamereP As Integer
        Dim CamereAll As Integer
        Dim Tipo_col As String
        Dim DataGiorno As String
        Dim CodiceLegenda As Long
        Dim ChiaveTP_DispTp As String
        Dim InizioClie As Integer, TipoPrenotazione As String, TipoCameraCambio As String
        Dim RifTipoColore As String
        Dim InizioMMP As Integer, CameraPRen As Integer, TotCameraPRen As Integer, NumeroHotel As Integer
        Dim TipoPren As String
        Dim tmpcodice As String
        ' AggLibere is set to "N" here and is not assigned again in this routine. So every
        ' AggLibere <> "S" test below passes, and D bookings always reach the allotment-column
        ' update.
        Dim AggLibere As String = "N"

        'MODIFICA DISPONIBILITA 20050128
        DbDispo = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Disponibilita.mdb")
        ' Two dynasets on the same table keep separate current records. TbMon serves the allotment
        ' room type and NewTbMon the booked room type.
        TbMon = DbDispo.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
        ' This first NewTbMon is replaced by a fresh recordset at the start of every month pass of
        ' the count loop. Only those reopened copies are ever searched.
        NewTbMon = DbDispo.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)

        'INIZIO MOD TIPI CAMERE INDIVIDUALI 20031021
        DbTipiCam = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "TipiCamere.mdb")
        ' TipiCamere is searched by hotel and Sigla to read Quantita, the total number of rooms of
        ' a type. That total seeds Libere when a month's count record is created. The table is
        ' opened whatever PC is, so it is closed after the Select.
        TbTipiCam = DbTipiCam.OpenRecordset("TipiCamere", DAO.RecordsetTypeEnum.dbOpenDynaset)
        Select Case PC
            'MULTIPROPERTY CONTROLLARE LE CHIAVI AMC-AMT 20040329
            Case "P"
                ' The four booking databases are opened only in this branch. They are closed at
                ' Chiusura, which is also where every error exit below jumps to.
                DbSchedaP = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Scheda_Prenotazione.mdb")
                DbClientiP = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "ListaClienti_Prenotazione.mdb")
                DbCameraP = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Camere_Prenotazione.mdb")
                DbRifAllotP = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "RifAllot_Prenotazione.mdb")
                ' Each SELECT keeps only the rows of booking Codice, so later FindFirst calls just
                ' narrow these small sets by hotel or room. Codice is a Long, so it goes into the
                ' SQL text as a bare number.
                TbSchedaP = DbSchedaP.OpenRecordset("SELECT * FROM Scheda_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
                TbClientiP = DbClientiP.OpenRecordset("SELECT * FROM ListaClienti_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
                TbCameraP = DbCameraP.OpenRecordset("SELECT * FROM Camere_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
                TbRifAllotP = DbRifAllotP.OpenRecordset("SELECT * FROM RifAllot_Prenotazione WHERE NumeroPrenotazione = " & Codice, DAO.RecordsetTypeEnum.dbOpenDynaset)
                'MULTIPROPERTY LEGENDA IN PRENOTAZIONE 20040316
                'INIZIO MODIFICA PER ANNULAMENTO AGENZIA E DITTA 05/12/2003
                DbLegenda = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Colori.mdb")
                ' The legend table is opened without a filter. Colours are then picked from it
                ' with FindFirst on Tipo, Utente and Codice.
                TbLegenda = DbLegenda.OpenRecordset("Colori", DAO.RecordsetTypeEnum.dbOpenDynaset)
                DbDitte = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") & "Allotments.mdb")
                ' Two recordsets on Riserva keep separate current records. TbRiservaP is searched
                ' for this booking's own day rows when it is type R. TbRiservaSc is searched for
                ' the day rows of the allotment that a D booking draws from.
                TbRiservaP = DbDitte.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
                TbRiservaSc = DbDitte.OpenRecordset("Riserva", DAO.RecordsetTypeEnum.dbOpenDynaset)
                'FINE MODIFICA PER ANNULAMENTO AGENZIA E DITTA 05/12/2003

                tmpcodice = Space$(5 - Len(Trim(Str(Codice)))) & Trim(Str(Codice))

                'INIZIO GESTIONE DELLE CAMERE 20031030
                TbSchedaP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice)
                If Not TbSchedaP.NoMatch Then
                    ' TipoPren holds the booking type letter at this point. The Select below may
                    ' rewrite it for drawing, and the count section later reuses the same variable
                    ' for the room type sigla.
                    TipoPren = TbSchedaP.Fields("TipoPrenotazione").Value
                    ' CercaTipoColore derives a colour type from the booking's Commento. An empty
                    ' trimmed result means the comment gives none, which decides the legend choice
                    ' below.
                    RifTipoColore = Trim$(CercaTipoColore(TbSchedaP.Fields("Commento").Value))
                    ' A company booking with no colour type in its comment uses the legend row "D"
                    ' plus the company code. A colour type from the comment overrides that and
                    ' uses legend code 6. With neither, " " and 0 select the default legend row.
                    If TbSchedaP.Fields("CodiceDitta").Value > 0 Then
                        CodiceLegenda = TbSchedaP.Fields("CodiceDitta").Value
                        If RifTipoColore = "" Then
                            'DITTE 20040315
                            UtenteLegenda = "D"
                        Else
                            UtenteLegenda = RifTipoColore
                            'DITTE 20040315 e 20050401
                            CodiceLegenda = 6
                        End If
                    Else
                        If RifTipoColore > "" Then
                            UtenteLegenda = RifTipoColore
                            'DITTE 20040315 e 20050401
                            CodiceLegenda = 6
                        Else
                            UtenteLegenda = " "
                            CodiceLegenda = 0
                        End If
                    End If
                    ' The default "CONFE" is overwritten in every named case. Only the Case Else
                    ' keeps it, and that path never looks up a colour.
                    Tipo_col = "CONFE"
                    ' Sets the day letter and legend type: D is drawn as C and O as P. An unknown
                    ' type becomes Z, which leaves the grid untouched but still goes through the
                    ' count update below.
                    Select Case TipoPren
                        Case "C"
                            Tipo_col = "CONFE"
                        Case "T"
                            Tipo_col = "ATCAP"
                        Case "D"
                            TipoPren = "C"
                            Tipo_col = "CONFE"
                        Case "O"
                            TipoPren = "P"
                            Tipo_col = "OPZIO"
                        Case "R"
                            Tipo_col = "ALLOT"
                        Case Else
                            TipoPren = "Z"
                            ColRosso = 255
                            ColVerde = 255
                            ColBlu = 255
                    End Select
                    If TipoPren <> "Z" Then
                        ' Exact legend row first, then the default row for the type. If neither
                        ' exists, the colours stay 0 and the days are written as "000".
                        TbLegenda.FindFirst("Tipo = '" & Tipo_col & "' and Utente = '" & Replace(UtenteLegenda, "'", "''") & "' and Codice = " & CodiceLegenda)
                        If Not TbLegenda.NoMatch Then
                            ColRosso = TbLegenda.Fields("Rosso").Value
                            ColVerde = TbLegenda.Fields("Verde").Value
                            ColBlu = TbLegenda.Fields("Blu").Value
                        Else
                            ' The fallback row uses a blank Utente with Codice 0. That is the same
                            ' pair chosen for a booking that has neither a company nor a colour
                            ' type.
                            TbLegenda.FindFirst("Tipo = '" & Tipo_col & "' and Utente = ' ' and Codice = 0")
                            If Not TbLegenda.NoMatch Then
                                ColRosso = TbLegenda.Fields("Rosso").Value
                                ColVerde = TbLegenda.Fields("Verde").Value
                                ColBlu = TbLegenda.Fields("Blu").Value
                            End If
                        End If
                        'FINE MODIFICA PER ANNULAMENTO AGENZIA E DITTA 05/12/2003

                        TbCameraP.FindFirst("NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                        ' Rooms with no persons are skipped, both in the grid and in the counts.
                        While Not TbCameraP.NoMatch
                            'MULTIPROPERTY CONTROLLARE LE CHIAVI AMC-AMT 20040329
                            TbClientiP.FindFirst("NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroCamera = '" & Replace(TbCameraP.Fields("NumeroCamera").Value & "", "'", "''") & "'")
                            ' The display name comes from this room's client row when there is
                            ' one, and otherwise from the booking's own NomeCliente. It is always
                            ' prefixed with a single blank.
                            If Not TbClientiP.NoMatch Then
                                TmpCliente = " " & Trim$(TbClientiP.Fields("NomeCliente").Value)
                            Else
                                TmpCliente = " " & Trim$(TbSchedaP.Fields("NomeCliente").Value)
                            End If
                            ' A "1" in ActivePwd shows the company and a "2" shows the agency
                            ' instead of the guest. The agency is checked last, so it wins when
                            ' both apply.
                            If InStr(ActivePwd, "1") > 0 Then
                                ' A blank company name leaves the guest name in place, so the
                                ' switch happens only when there is something to show.
                                If Trim$(TbSchedaP.Fields("Ditta").Value) > "" Then
                                    TmpCliente = " " & Trim$(TbSchedaP.Fields("Ditta").Value)
                                End If
                            End If
                            If InStr(ActivePwd, "2") > 0 Then
                                If Trim$(TbSchedaP.Fields("Agenzia").Value) > "" Then
                                    TmpCliente = " " & Trim$(TbSchedaP.Fields("Agenzia").Value)
                                End If
                            End If
                            ' The name scrolls across the days 3 characters at a time, starting at
                            ' a leading space. Example: " ROSSI" shows " RO" on the first day and
                            ' "SSI" on the second, then starts again.
                            InizioClie = 1
                            ' Both dates are read as yyyymmdd strings. The Mid$ offsets below
                            ' therefore take the day from characters 7-8, the month from 5-6 and
                            ' the year from 1-4.
                            InizArrivo = TbCameraP.Fields("DataArrivo").Value
                            FineArrivo = TbCameraP.Fields("DataPartenza").Value
                            ' Dates are stored as yyyymmdd and checked as dd/mm/yyyy. A 0 result
                            ' shows the booking number and stops the whole routine.
                            If ControllaData(Mid$(InizArrivo, 7, 2) & "/" & Mid$(InizArrivo, 5, 2) & "/" & Mid$(InizArrivo, 1, 4)) = 0 Or ControllaData(Mid$(FineArrivo, 7, 2) & "/" & Mid$(FineArrivo, 5, 2) & "/" & Mid$(FineArrivo, 1, 4)) = 0 Then
                                ' Leaving through Chiusura does not undo month records already
                                ' written for this room or earlier rooms. The count section is not
                                ' reached for any room.
                                IntApp = MsgBox("Errore riscontrato nella Prenotazione n. " & TbCameraP.Fields("NumeroPrenotazione").Value, , "Errore")
                                GoTo Chiusura
                            End If
                            ' ControllaDate receives arrival and departure together. A 0 result is
                            ' handled exactly like a bad single date: message, then exit.
                            If ControllaDate(Mid$(InizArrivo, 7, 2) & "/" & Mid$(InizArrivo, 5, 2) & "/" & Mid$(InizArrivo, 1, 4), Mid$(FineArrivo, 7, 2) & "/" & Mid$(FineArrivo, 5, 2) & "/" & Mid$(FineArrivo, 1, 4)) = 0 Then
                                IntApp = MsgBox("Errore riscontrato nella Prenotazione n. " & TbCameraP.Fields("NumeroPrenotazione").Value, , "Errore")
                                GoTo Chiusura
                            End If
                            ' Both dates have passed the checks above, so each part is converted
                            ' with CInt. The day comes from the last two characters, the month
                            ' from characters 5-6 and the year from the first four.
                            InizioGG = CInt(Right$(InizArrivo, 2))
                            InizioMM = CInt(Mid$(InizArrivo, 5, 2))
                            InizioAA = CInt(Left$(InizArrivo, 4))
                            FineGG = CInt(Right$(FineArrivo, 2))
                            FineMM = CInt(Mid$(FineArrivo, 5, 2))
                            FineAA = CInt(Left$(FineArrivo, 4))
                            ' Each pass handles one month record of this room. The loop stops when
                            ' the start date reaches the departure date, so a stay whose arrival
                            ' equals its departure writes nothing.
                            Do While InizioAA <> FineAA Or InizioMM <> FineMM Or InizioGG <> FineGG
                                ' The AMC key is the year, the two-digit month and the trimmed
                                ' room number. For example, room 101 in March gives "yyyy03101". A
                                ' new recordset is opened on every month pass.
                                TbMonitor = DbDispo.OpenRecordset("Select * From Monitor Where NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and AMC = '" & InizioAA & Format$(InizioMM, "00") & Replace(Trim$(TbCameraP.Fields("NumeroCamera").Value), "'", "''") & "'", DAO.RecordsetTypeEnum.dbOpenDynaset)
                                ' MODIFICA GENERALIZZATA 20040405
                                TbMonitor.Requery()
                                ' The SELECT already filters on the same key. FindFirst only makes
                                ' the row current, so NoMatch tells whether this month's row
                                ' exists.
                                TbMonitor.FindFirst("NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and AMC = '" & InizioAA & Format$(InizioMM, "00") & Replace(Trim$(TbCameraP.Fields("NumeroCamera").Value), "'", "''") & "'")
                                If Not TbMonitor.NoMatch Then
                                    ' The record for this room and month exists, so it is edited
                                    ' in place.
                                    TbMonitor.Edit()
                                Else
                                    ' A missing month row is first created blank for the whole
                                    ' month. Days outside this stay therefore remain blank.
                                    TbMonitor.AddNew()
                                    TbMonitor.Fields("NumeroHotel").Value = TbSchedaP.Fields("NumeroHotel").Value
                                    ' The stored AMC uses the plain trimmed room number. The
                                    ' search strings double any single quote only because they
                                    ' build SQL literals.
                                    TbMonitor.Fields("AMC").Value = InizioAA & Format$(InizioMM, "00") & Trim$(TbCameraP.Fields("NumeroCamera").Value)
                                    ' Each month record has 31 day slots whatever the month's
                                    ' length: Uso 1 character, Codice 5 characters (31 x 5 = 155),
                                    ' and Cliente, Red, Green and Blue 3 characters each (31 x 3 =
                                    ' 93).
                                    TbMonitor.Fields("Uso").Value = Space$(31)
                                    TbMonitor.Fields("Codice").Value = Space$(155)
                                    TbMonitor.Fields("Cliente").Value = Space$(93)
                                    TbMonitor.Fields("Red").Value = Space$(93)
                                    TbMonitor.Fields("Green").Value = Space$(93)
                                    TbMonitor.Fields("Blue").Value = Space$(93)
                                    ' After Update of an added record, DAO leaves the current
                                    ' record where it was before AddNew. The new row must be found
                                    ' again before Edit.
                                    TbMonitor.Update(1)
                                    ' MODIFICA 20040316

                                    TbMonitor.FindFirst("NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and AMC = '" & InizioAA & Format$(InizioMM, "00") & Replace(Trim$(TbCameraP.Fields("NumeroCamera").Value), "'", "''") & "'")
                                    ' Edit on the row just found opens the buffer that the Update
                                    ' at the end of this pass commits.
                                    TbMonitor.Edit()
                                End If
                                ' The six fields are copied into strings, changed day by day in
                                ' memory, and written back together once per month.
                                LTA = TbMonitor.Fields("Uso").Value
                                LTCODE = TbMonitor.Fields("Codice").Value
                                LTCLI = TbMonitor.Fields("Cliente").Value
                                LTCOL = TbMonitor.Fields("Red").Value
                                LTGREEN = TbMonitor.Fields("Green").Value
                                LTBLUE = TbMonitor.Fields("Blue").Value
                                ' If the stay ends in this month, the days run up to the night
                                ' before departure. Otherwise they run to the end of the month and
                                ' the next pass moves on to day 1 of the following month.
                                If InizioAA = FineAA And InizioMM = FineMM Then
                                    ' The departure day is excluded. Example: arrival day 5 and
                                    ' departure day 8 write days 5, 6 and 7.
                                    For Punt = InizioGG To FineGG - 1
                                        ' A cancellation resets each day slot. Codice goes back to
                                        ' "00000", while Uso, Cliente and the three colour fields
                                        ' go back to blanks.
                                        If FlagCA = 0 Then
                                            ' The prefix covers the days before Punt and the
                                            ' suffix the days after it, so the field keeps its
                                            ' length. Example: at Punt 10, Codice keeps 45
                                            ' characters, inserts 5, and keeps the last 105.
                                            LTA = Left$(LTA, Punt - 1) & " " & Right$(LTA, 31 - Punt)
                                            LTCODE = Left$(LTCODE, (Punt - 1) * 5) & "00000" & Right$(LTCODE, (31 - Punt) * 5)
                                            LTCLI = Left$(LTCLI, (Punt - 1) * 3) & "   " & Right$(LTCLI, (31 - Punt) * 3)
                                            LTCOL = Left$(LTCOL, (Punt - 1) * 3) & "   " & Right$(LTCOL, (31 - Punt) * 3)
                                            LTGREEN = Left$(LTGREEN, (Punt - 1) * 3) & "   " & Right$(LTGREEN, (31 - Punt) * 3)
                                            LTBLUE = Left$(LTBLUE, (Punt - 1) * 3) & "   " & Right$(LTBLUE, (31 - Punt) * 3)
                                        Else
                                            ' The day's Uso letter is the mapped booking type. So
                                            ' days of a D booking show C, and days of an O booking
                                            ' show P.
                                            LTA = Left$(LTA, Punt - 1) & TipoPren & Right$(LTA, 31 - Punt)
                                            LTCODE = Left$(LTCODE, (Punt - 1) * 5) & tmpcodice & Right$(LTCODE, (31 - Punt) * 5)
                                            ' Takes the next 3 characters of the display name for
                                            ' this day. InizioClie is not reset between month
                                            ' records, so the name keeps scrolling across a month
                                            ' boundary.
                                            LTCLI = Left$(LTCLI, (Punt - 1) * 3) & Mid$(TmpCliente, InizioClie, 3) & Right$(LTCLI, (31 - Punt) * 3)
                                            ' Each colour channel is written as three digits, for
                                            ' example 7 becomes "007". Cliente, Red, Green and
                                            ' Blue keep matching 3-character slots.
                                            LTCOL = Left$(LTCOL, (Punt - 1) * 3) & Format$(ColRosso, "000") & Right$(LTCOL, (31 - Punt) * 3)
                                            LTGREEN = Left$(LTGREEN, (Punt - 1) * 3) & Format$(ColVerde, "000") & Right$(LTGREEN, (31 - Punt) * 3)
                                            LTBLUE = Left$(LTBLUE, (Punt - 1) * 3) & Format$(ColBlu, "000") & Right$(LTBLUE, (31 - Punt) * 3)
                                        End If
                                        ' The pointer moves forward for cleared days as well,
                                        ' although only written days use the name.
                                        InizioClie = InizioClie + 3
                                        ' Wraps once the pointer passes the end of the name. For
                                        ' example, after " ROSSI" (6 characters) a pointer of 7
                                        ' goes back to 1.
                                        If InizioClie > Len(TmpCliente) Then
                                            InizioClie = 1
                                        End If
                                    Next
                                    ' Setting the start day to the departure day ends the Do loop
                                    ' for this room.
                                    InizioGG = FineGG
                                Else
                                    ' Bisestile's result for InizioAA is added to 28 to set
                                    ' February in the shared GiorniMese table. This must happen
                                    ' before GiorniMese is used as the loop bound below.
                                    GiorniMese(2) = 28 + Bisestile(InizioAA)
                                    ' A month that is not the last of the stay is filled through
                                    ' its real last day from GiorniMese, not through all 31 slots
                                    ' of the record.
                                    For Punt = InizioGG To GiorniMese(InizioMM)
                                        ' These are the same clearing and writing rules as the
                                        ' final-month loop, applied up to the month's end.
                                        If FlagCA = 0 Then
                                            LTA = Left$(LTA, Punt - 1) & " " & Right$(LTA, 31 - Punt)
                                            LTCODE = Left$(LTCODE, (Punt - 1) * 5) & "00000" & Right$(LTCODE, (31 - Punt) * 5)
                                            LTCLI = Left$(LTCLI, (Punt - 1) * 3) & "   " & Right$(LTCLI, (31 - Punt) * 3)
                                            LTCOL = Left$(LTCOL, (Punt - 1) * 3) & "   " & Right$(LTCOL, (31 - Punt) * 3)
                                            LTGREEN = Left$(LTGREEN, (Punt - 1) * 3) & "   " & Right$(LTGREEN, (31 - Punt) * 3)
                                            LTBLUE = Left$(LTBLUE, (Punt - 1) * 3) & "   " & Right$(LTBLUE, (31 - Punt) * 3)
                                        Else
                                            LTA = Left$(LTA, Punt - 1) & TipoPren & Right$(LTA, 31 - Punt)
                                            LTCODE = Left$(LTCODE, (Punt - 1) * 5) & tmpcodice & Right$(LTCODE, (31 - Punt) * 5)
                                            LTCLI = Left$(LTCLI, (Punt - 1) * 3) & Mid$(TmpCliente, InizioClie, 3) & Right$(LTCLI, (31 - Punt) * 3)
                                            LTCOL = Left$(LTCOL, (Punt - 1) * 3) & Format$(ColRosso, "000") & Right$(LTCOL, (31 - Punt) * 3)
                                            LTGREEN = Left$(LTGREEN, (Punt - 1) * 3) & Format$(ColVerde, "000") & Right$(LTGREEN, (31 - Punt) * 3)
                                            LTBLUE = Left$(LTBLUE, (Punt - 1) * 3) & Format$(ColBlu, "000") & Right$(LTBLUE, (31 - Punt) * 3)
                                        End If
                                        InizioClie = InizioClie + 3
                                        If InizioClie > Len(TmpCliente) Then
                                            InizioClie = 1
                                        End If
                                    Next
                                    ' Moves to the first day of the next month and rolls the year
                                    ' after December.
                                    InizioGG = 1
                                    ' The Do condition is checked again with the new month. Passes
                                    ' continue until the departure month is reached.
                                    InizioMM = InizioMM + 1
                                    If InizioMM > 12 Then
                                        InizioMM = 1
                                        InizioAA = InizioAA + 1
                                    End If
                                End If
                                ' All six fields go back in a single Update per month pass.
                                TbMonitor.Fields("Uso").Value = LTA
                                TbMonitor.Fields("Codice").Value = LTCODE
                                TbMonitor.Fields("Cliente").Value = LTCLI
                                TbMonitor.Fields("Red").Value = LTCOL
                                TbMonitor.Fields("Green").Value = LTGREEN
                                TbMonitor.Fields("Blue").Value = LTBLUE
                                ' Update(1) commits the edit. The next pass opens a new recordset
                                ' for the following month.
                                TbMonitor.Update(1)
                            Loop
                            ' FindNext carries on from the current room with the same criteria, so
                            ' each room with persons is visited once.
                            TbCameraP.FindNext("NumeroHotel = " & TbSchedaP.Fields("NumeroHotel").Value & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                        End While
                    End If

                    ' TipoPrenotazione keeps the unmapped booking type. TipoPren has been rewritten (D
                    ' to C, O to P, unknown to Z), so the counts below branch on C, D, O and R
                    ' from this copy. Any other type, T included, changes only Libere.
                    TipoPrenotazione = TbSchedaP.Fields("TipoPrenotazione").Value
                    ' The count pass walks the same rooms again using HotelRif. The booking row
                    ' was found with HotelRif, so this matches the hotel number the grid pass
                    ' used.
                    TbCameraP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                    While Not TbCameraP.NoMatch
                        ' By default the allotment room type equals the booked type. That keeps
                        ' every TbMon branch below inactive.
                        TipoCameraCambio = TbCameraP.Fields("TipoCamera").Value
                        ' NumeroHotel is the key for every DisponibilitàTipi and TipiCamere lookup
                        ' for this room.
                        NumeroHotel = TbCameraP.Fields("NumeroHotel").Value
                        ' Only room rows of type D take their counted room type from the allotment
                        ' reference, when one exists.
                        If TbCameraP.Fields("TipoPrenotazione").Value = "D" Then
                            'MODIFICA 20040316
                            TbRifAllotP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbCameraP.Fields("NumeroPrenotazione").Value & " and NumeroCamera = '" & Replace(Trim$(TbCameraP.Fields("NumeroCamera").Value), "'", "''") & "'")
                            'MODIFICA MULTIPROPERTY 20040408
                            If Not TbRifAllotP.NoMatch Then
                                ' A room row of type D can change the allotment type even in a
                                ' booking of another type. In that case the allotment type's month
                                ' record is still loaded or created and rewritten, but only a D
                                ' booking changes its values.
                                TipoCameraCambio = Trim$(TbRifAllotP.Fields("TipoCameraAll").Value)
                            End If
                        End If
                        ' For type R, counting starts at DataScadenza when it is filled in, valid
                        ' and later than arrival. Days before that date keep their counts. The
                        ' string comparison is valid only because both dates are yyyymmdd.
                        If TipoPrenotazione = "R" And TbSchedaP.Fields("DataScadenza").Value > "" And TbSchedaP.Fields("DataScadenza").Value > TbCameraP.Fields("DataArrivo").Value And ControllaData(Mid$(TbSchedaP.Fields("DataScadenza").Value, 7, 2) & "/" & Mid$(TbSchedaP.Fields("DataScadenza").Value, 5, 2) & "/" & Mid$(TbSchedaP.Fields("DataScadenza").Value, 1, 4)) = 1 Then
                            InizArrivo = TbSchedaP.Fields("DataScadenza").Value
                        Else
                            InizArrivo = TbCameraP.Fields("DataArrivo").Value
                        End If

                        FineArrivo = TbCameraP.Fields("DataPartenza").Value
                        If ControllaData(Mid$(InizArrivo, 7, 2) & "/" & Mid$(InizArrivo, 5, 2) & "/" & Mid$(InizArrivo, 1, 4)) = 0 Or ControllaData(Mid$(FineArrivo, 7, 2) & "/" & Mid$(FineArrivo, 5, 2) & "/" & Mid$(FineArrivo, 1, 4)) = 0 Then
                            ' For type R a bad date does not stop the routine; the room is counted
                            ' with whatever dates were read.
                            If TipoPrenotazione <> "R" Then
                                IntApp = MsgBox("Errore riscontrato nella Prenotazione n. " & TbCameraP.Fields("NumeroPrenotazione").Value, , "Errore")
                                GoTo Chiusura
                            End If
                        End If
                        If ControllaDate(Mid$(InizArrivo, 7, 2) & "/" & Mid$(InizArrivo, 5, 2) & "/" & Mid$(InizArrivo, 1, 4), Mid$(FineArrivo, 7, 2) & "/" & Mid$(FineArrivo, 5, 2) & "/" & Mid$(FineArrivo, 1, 4)) = 0 Then
                            If TipoPrenotazione <> "R" Then
                                IntApp = MsgBox("Errore riscontrato nella Prenotazione n. " & TbCameraP.Fields("NumeroPrenotazione").Value, , "Errore")
                                GoTo Chiusura
                            End If
                        End If
                        ' Val returns 0 for text it cannot read instead of raising an error. This
                        ' matters for R rows, which carry on with dates that failed the checks.
                        InizioGG = Val(Right$(InizArrivo, 2))
                        InizioMM = Val(Mid$(InizArrivo, 5, 2))
                        InizioAA = Val(Left$(InizArrivo, 4))
                        FineGG = Val(Right$(FineArrivo, 2))
                        FineMM = Val(Mid$(FineArrivo, 5, 2))
                        FineAA = Val(Left$(FineArrivo, 4))


                        ' 20040610
                        FineGG = FineGG - 1
                        ' FineGG now names the last night. A departure on day 1 steps back to the
                        ' last day of the previous month, and a departure in the first days of
                        ' January steps back into December of the previous year.
                        If FineGG = 0 Then
                            FineMM = FineMM - 1
                            If FineMM = 0 Then
                                FineMM = 12
                                FineAA = FineAA - 1
                            End If
                            ' February's length is set here so that GiorniMese(FineMM) is right
                            ' when the last night falls in February.
                            If (Bisestile(FineAA) And FineMM = 2) Then
                                GiorniMese(2) = 29
                            Else
                                GiorniMese(2) = 28
                            End If
                            FineGG = GiorniMese(FineMM)
                        End If


                        'MODIFICA TIPI CAMERE INDIVIDUALI 20030924
                        tmpinizgg = InizioGG
                        ' The start date is saved because the month loop moves InizioGG, InizioMM
                        ' and InizioAA forward. It is restored after the loop.
                        tmpinizmm = InizioMM
                        tmpinizaa = InizioAA

                        ' Looks up the booked room type for this hotel. CamereP is read from this
                        ' record just below.
                        TbTipiCam.FindFirst("NumeroHotel = " & NumeroHotel & " and Sigla = '" & Replace(Trim$(TbCameraP.Fields("TipoCamera").Value), "'", "''") & "'")
                        ' From here TipoPren holds the room type sigla, not the booking type
                        ' letter.
                        TipoPren = Trim$(TbCameraP.Fields("TipoCamera").Value)
                        ' CameraPRen starts as the room row's quantity. For an R booking it may be
                        ' replaced day by day with figures from Riserva.
                        CameraPRen = TbCameraP.Fields("QuantitàCamere").Value
                        ' The type's total room count is used only to seed Libere in records
                        ' created below, for example 12 gives "   12" on all 31 days.
                        CamereP = TbTipiCam.Fields("Quantita").Value
                        ' Runs while the start date is on or before the last night, one month
                        ' record per pass.
                        Do While (InizioAA < FineAA Or (InizioAA = FineAA And InizioMM < FineMM) Or (InizioAA = FineAA And InizioMM = FineMM And InizioGG < FineGG) Or (InizioAA = FineAA And InizioMM = FineMM And InizioGG = FineGG))
                            'INIZIO MODIFICA TIPI CAMERE INDIVIDUALI 20031021
                            ChiaveTP_DispTp = Trim$(Str$(InizioAA))
                            ' Builds the yyyymm prefix of the AMT key, with a leading zero for
                            ' months below 10. The room type sigla is appended at each lookup.
                            If InizioMM < 10 Then
                                ChiaveTP_DispTp = ChiaveTP_DispTp & "0" & Trim$(Str$(InizioMM))
                            Else
                                ChiaveTP_DispTp = ChiaveTP_DispTp & Trim$(Str$(InizioMM))
                            End If
                            ' A D room can use an allotment room type that differs from the booked
                            ' type. In that case the allotment type's record is loaded or created
                            ' in TbMon, and its Allotment count takes the allotment change. When
                            ' the two types match, the same change goes to TpLTI2 on the booked
                            ' type's record.
                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                ' Searches TbMon for the allotment type's record for this month.
                                TbMon.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & ChiaveTP_DispTp & Replace(TipoCameraCambio, "'", "''") & "'")
                                If TbMon.NoMatch Then
                                    TbTipiCam.FindFirst("NumeroHotel = " & NumeroHotel & " and Sigla = '" & Replace(Trim$(TipoCameraCambio), "'", "''") & "'")
                                    ' The allotment type's own total seeds Libere on its new
                                    ' record, separately from CamereP.
                                    CamereAll = TbTipiCam.Fields("Quantita").Value
                                    TbMon.AddNew()
                                    TbMon.Fields("NumeroHotel").Value = NumeroHotel
                                    TbMon.Fields("AMT").Value = ChiaveTP_DispTp & TipoCameraCambio
                                    '20040325 eliminata l'azzermaento delleù camere libere
                                    LibereTp = Space$(155)
                                    ' Each count column is 155 characters, five per day for 31
                                    ' days, whatever the month's real length.
                                    OccupateTp = Space$(155)
                                    ConfermateTP = Space$(155)
                                    OpzionateTP = Space$(155)
                                    AllotTP = Space$(155)
                                    For Punt = 1 To 31
                                        ' On a new record, every day starts with the full room
                                        ' count in Libere and "    0" in the other four columns.
                                        LibereTp = Left$(LibereTp, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(CamereAll)))) & Trim$(Str$(CamereAll)) & Right$(LibereTp, (31 - Punt) * 5)
                                        OccupateTp = Left$(OccupateTp, (Punt - 1) * 5) & "    0" & Right$(OccupateTp, (31 - Punt) * 5)
                                        ConfermateTP = Left$(ConfermateTP, (Punt - 1) * 5) & "    0" & Right$(ConfermateTP, (31 - Punt) * 5)
                                        OpzionateTP = Left$(OpzionateTP, (Punt - 1) * 5) & "    0" & Right$(OpzionateTP, (31 - Punt) * 5)
                                        AllotTP = Left$(AllotTP, (Punt - 1) * 5) & "    0" & Right$(AllotTP, (31 - Punt) * 5)
                                    Next
                                    TbMon.Fields("Libere").Value = LibereTp
                                    TbMon.Fields("Occupate").Value = OccupateTp
                                    TbMon.Fields("Confermate").Value = ConfermateTP
                                    TbMon.Fields("Opzionate").Value = OpzionateTP
                                    TbMon.Fields("Allotment").Value = AllotTP
                                    ' The strings already hold the new record's values, so the
                                    ' code works on them. The row is found again only for the
                                    ' write-back at the end of the pass.
                                    TbMon.Update(1)
                                Else
                                    ' For an existing record, all five columns are copied so that
                                    ' the day arithmetic below works on strings.
                                    LibereTp = TbMon.Fields("Libere").Value
                                    OccupateTp = TbMon.Fields("Occupate").Value
                                    ConfermateTP = TbMon.Fields("Confermate").Value
                                    OpzionateTP = TbMon.Fields("Opzionate").Value
                                    AllotTP = TbMon.Fields("Allotment").Value
                                End If
                            End If
                            ' Reopened for every month so that a row added in an earlier month is
                            ' visible to FindFirst.
                            NewTbMon = DbDispo.OpenRecordset("DisponibilitàTipi", DAO.RecordsetTypeEnum.dbOpenDynaset)
                            ' Finds the booked room type's record for this month, using the key
                            ' prefix and TipoPren, which now holds the room sigla.
                            NewTbMon.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & ChiaveTP_DispTp & Replace(TipoPren, "'", "''") & "'")
                            ' A missing booked-type record is created and seeded before any day is
                            ' read. The day arithmetic therefore always starts from full
                            ' 155-character strings.
                            If NewTbMon.NoMatch Then
                                NewTbMon.AddNew()
                                NewTbMon.Fields("NumeroHotel").Value = NumeroHotel
                                NewTbMon.Fields("AMT").Value = ChiaveTP_DispTp & TipoPren
                                '20040325 eliminata l'azzermaento delleù camere libere
                                TpLTC = Space$(155)
                                TpLTC1 = Space$(155)
                                TpLTI1 = Space$(155)
                                TpLTC2 = Space$(155)
                                TpLTI2 = Space$(155)
                                For Punt = 1 To 31
                                    ' This is the same seeding as for the allotment type's record,
                                    ' with CamereP as the full count.
                                    TpLTC = Left$(TpLTC, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(CamereP)))) & Trim$(Str$(CamereP)) & Right$(TpLTC, (31 - Punt) * 5)
                                    TpLTI1 = Left$(TpLTI1, (Punt - 1) * 5) & "    0" & Right$(TpLTI1, (31 - Punt) * 5)
                                    TpLTC1 = Left$(TpLTC1, (Punt - 1) * 5) & "    0" & Right$(TpLTC1, (31 - Punt) * 5)
                                    TpLTC2 = Left$(TpLTC2, (Punt - 1) * 5) & "    0" & Right$(TpLTC2, (31 - Punt) * 5)
                                    TpLTI2 = Left$(TpLTI2, (Punt - 1) * 5) & "    0" & Right$(TpLTI2, (31 - Punt) * 5)
                                Next
                                NewTbMon.Fields("Libere").Value = TpLTC
                                NewTbMon.Fields("Occupate").Value = TpLTI1
                                NewTbMon.Fields("Confermate").Value = TpLTC1
                                NewTbMon.Fields("Opzionate").Value = TpLTC2
                                NewTbMon.Fields("Allotment").Value = TpLTI2
                                NewTbMon.Update(1)
                            Else
                                ' An existing booked-type record is copied into the five strings
                                ' that the day loops change.
                                TpLTC = NewTbMon.Fields("Libere").Value
                                TpLTI1 = NewTbMon.Fields("Occupate").Value
                                TpLTC1 = NewTbMon.Fields("Confermate").Value
                                TpLTC2 = NewTbMon.Fields("Opzionate").Value
                                TpLTI2 = NewTbMon.Fields("Allotment").Value
                            End If
                            'FINE MODIFICA TIPI CAMERE INDIVIDUALI 20031021
                            If InizioAA = FineAA And InizioMM = FineMM Then
                                ' In the final month the loop includes FineGG, because FineGG
                                ' already names the last night and not the departure day.
                                For Punt = InizioGG To FineGG
                                    ' Builds a yyyymmdd day key for the Riserva lookups, for
                                    ' example "20240307".
                                    DataGiorno = InizioAA
                                    If InizioMM < 10 Then
                                        DataGiorno = DataGiorno & "0" & Trim$(Str$(InizioMM))
                                    Else
                                        DataGiorno = DataGiorno & Trim$(Str$(InizioMM))
                                    End If
                                    If Punt < 10 Then
                                        DataGiorno = DataGiorno & "0" & Trim$(Str$(Punt))
                                    Else
                                        DataGiorno = DataGiorno & Trim$(Str$(Punt))
                                    End If
                                    ' Only an R booking reads day figures from Riserva. Every
                                    ' other type uses the room row's CameraPRen for every day.
                                    If TipoPrenotazione = "R" Then
                                        '20050319
                                        TbRiservaP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & DataGiorno & "' and TipoCamere = '" & Replace(TipoPren, "'", "''") & "'")
                                        ' If no Riserva row matches the day, CameraPRen and
                                        ' TotCameraPRen keep their last values. Before the first
                                        ' match, TotCameraPRen is 0.
                                        If Not TbRiservaP.NoMatch Then
                                            ' Negative unused-room counts are treated as 0.
                                            CameraPRen = IIf(TbRiservaP.Fields("CamereNonUtilizzate").Value > 0, TbRiservaP.Fields("CamereNonUtilizzate").Value, 0)
                                            ' TotCameraPRen is not reset between rooms. A later
                                            ' room of an R booking can therefore start from the
                                            ' previous room's last matched value.
                                            TotCameraPRen = TbRiservaP.Fields("TotaleCamere").Value
                                        End If
                                    End If
                                    ' Each count is a 5-character right-aligned number. Day Punt
                                    ' starts at 1 + (Punt - 1) x 5, so day 3 starts at position
                                    ' 11.
                                    InizioMMP = Val(Mid$(TpLTC, 1 + ((Punt - 1) * 5), 5))
                                    ' A D room normally changes nothing here, because its rooms
                                    ' were already taken out of Libere by the allotment. Libere
                                    ' changes only for days whose Riserva row is marked expired or
                                    ' is missing.
                                    If TipoPrenotazione = "D" Then
                                    ElseIf TipoPrenotazione = "R" Then
                                        ' For R, Libere moves by TotaleCamere while the Allotment
                                        ' column moves by CamereNonUtilizzate.
                                        If FlagCA = 1 Then
                                            ' Example for R with FlagCA 1: Libere of 20 and
                                            ' TotaleCamere of 5 give 15 for that day. FlagCA 0
                                            ' gives 25.
                                            InizioMMP = InizioMMP + (-TotCameraPRen)
                                        Else
                                            InizioMMP = InizioMMP + TotCameraPRen
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            ' Example for C with FlagCA 1: 10 free rooms and a
                                            ' room row of 2 leave 8. FlagCA 0 on the same figures
                                            ' gives 12.
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        Else
                                            InizioMMP = InizioMMP + CameraPRen
                                        End If
                                    End If
                                    If TipoPrenotazione = "D" Then
                                        ' This looks up the allotment that the D booking draws
                                        ' from (CodiceAllotment), not this booking.
                                        TbRiservaSc.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                        If Not TbRiservaSc.NoMatch Then
                                            ' Only an expired allotment day moves the rooms in
                                            ' Libere directly. A non-expired day leaves Libere
                                            ' unchanged.
                                            If TbRiservaSc.Fields("Scaduto").Value = "S" Then
                                                If FlagCA = 1 Then
                                                    InizioMMP = InizioMMP + (-CameraPRen)
                                                Else
                                                    InizioMMP = InizioMMP + CameraPRen
                                                End If
                                            End If
                                        Else
                                            ' A day with no row for the allotment is treated like
                                            ' an expired day.
                                            If FlagCA = 1 Then
                                                InizioMMP = InizioMMP + (-CameraPRen)
                                            Else
                                                InizioMMP = InizioMMP + CameraPRen
                                            End If
                                        End If
                                    End If
                                    ' Written back right-aligned, so a count must fit in 5
                                    ' characters including any minus sign.
                                    TpLTC = Left$(TpLTC, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC, (31 - Punt) * 5)
                                    ' Confermate moves opposite to Libere. Booking 2 rooms with
                                    ' FlagCA 1 turns Libere 10 into 8 and Confermate 0 into 2.
                                    If TipoPrenotazione = "C" Then
                                        InizioMMP = Val(Mid$(TpLTC1, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC1 = Left$(TpLTC1, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC1, (31 - Punt) * 5)
                                    ElseIf TipoPrenotazione = "D" Then
                                        ' A D booking also counts its rooms as confirmed, on the
                                        ' booked room type's record.
                                        InizioMMP = Val(Mid$(TpLTC1, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC1 = Left$(TpLTC1, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC1, (31 - Punt) * 5)
                                        ' The allotment count moves against Confermate, so rooms
                                        ' confirmed from an allotment leave it. Only non-expired
                                        ' days change it. Together with the Libere rule above,
                                        ' each day's rooms are counted in either Libere or
                                        ' Allotment, never both.
                                        If AggLibere <> "S" Then
                                            ' The allotment count is on the allotment type's
                                            ' record when the two types differ, and otherwise on
                                            ' the booked type's record.
                                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                                InizioMMP = Val(Mid$(AllotTP, 1 + ((Punt - 1) * 5), 5))
                                            Else
                                                InizioMMP = Val(Mid$(TpLTI2, 1 + ((Punt - 1) * 5), 5))
                                            End If
                                            'FINE MODIFICA AGGIORNAMENTO LIBERE ALLOTMENT 20040706
                                            TbRiservaSc.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                            ' A day with no allotment row leaves the Allotment
                                            ' count unchanged, because Libere already took the
                                            ' change above.
                                            If Not TbRiservaSc.NoMatch Then
                                                ' Expired days skip this change because their rooms
                                                ' were already moved in Libere above.
                                                If TbRiservaSc.Fields("Scaduto").Value <> "S" Then
                                                    If FlagCA = 1 Then
                                                        InizioMMP = InizioMMP + (-CameraPRen)
                                                    Else
                                                        InizioMMP = InizioMMP + CameraPRen
                                                    End If
                                                End If
                                            End If
                                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                                AllotTP = Left$(AllotTP, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(AllotTP, (31 - Punt) * 5)
                                            Else
                                                TpLTI2 = Left$(TpLTI2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTI2, (31 - Punt) * 5)
                                            End If
                                        End If
                                    ElseIf TipoPrenotazione = "O" Then
                                        ' An O booking moves Opzionate the same way a C booking
                                        ' moves Confermate.
                                        InizioMMP = Val(Mid$(TpLTC2, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC2 = Left$(TpLTC2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC2, (31 - Punt) * 5)
                                    ElseIf TipoPrenotazione = "R" Then
                                        ' An R booking adds its unused rooms to the Allotment
                                        ' column when FlagCA is 1 and removes them otherwise. For
                                        ' example, Allotment 0 and 3 unused rooms give 3.
                                        InizioMMP = Val(Mid$(TpLTI2, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTI2 = Left$(TpLTI2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTI2, (31 - Punt) * 5)
                                    End If
                                Next
                                ' Moving past the last night stops the month loop, and the
                                ' cross-month branch below is skipped because the month is already
                                ' the final one.
                                InizioGG = FineGG + 1
                            End If
                            ' Runs for every month before the final one, from InizioGG to the
                            ' month's end. It applies the same day rules as the final-month loop.
                            If (InizioAA = FineAA And InizioMM < FineMM) Or InizioAA < FineAA Then
                                ' February's length is set for the year being counted before the
                                ' loop uses GiorniMese.
                                If (Bisestile(InizioAA) And InizioMM = 2) Then
                                    GiorniMese(2) = 29
                                Else
                                    GiorniMese(2) = 28
                                End If
                                ' The loop stops at the month's real last day, so the slots after
                                ' it are left as they are.
                                For Punt = InizioGG To GiorniMese(InizioMM)
                                    DataGiorno = InizioAA
                                    If InizioMM < 10 Then
                                        DataGiorno = DataGiorno & "0" & Trim$(Str$(InizioMM))
                                    Else
                                        DataGiorno = DataGiorno & Trim$(Str$(InizioMM))
                                    End If
                                    If Punt < 10 Then
                                        DataGiorno = DataGiorno & "0" & Trim$(Str$(Punt))
                                    Else
                                        DataGiorno = DataGiorno & Trim$(Str$(Punt))
                                    End If
                                    'MODIFICA 20040316
                                    If TipoPrenotazione = "R" Then
                                        '20050319
                                        TbRiservaP.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("NumeroPrenotazione").Value & " and DataAllotments = '" & DataGiorno & "' and TipoCamere = '" & Replace(TipoPren, "'", "''") & "'")
                                        ' This is the same Riserva lookup as in the final month. A
                                        ' missing day keeps the last matched figures.
                                        If Not TbRiservaP.NoMatch Then
                                            CameraPRen = IIf(TbRiservaP.Fields("CamereNonUtilizzate").Value > 0, TbRiservaP.Fields("CamereNonUtilizzate").Value, 0)
                                            TotCameraPRen = TbRiservaP.Fields("TotaleCamere").Value
                                        End If
                                    End If
                                    ' Reads the day's Libere count from its 5-character slot, as
                                    ' in the final-month loop.
                                    InizioMMP = Val(Mid$(TpLTC, 1 + ((Punt - 1) * 5), 5))
                                    If TipoPrenotazione = "D" Then
                                    ElseIf TipoPrenotazione = "R" Then
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + (-TotCameraPRen)
                                        Else
                                            InizioMMP = InizioMMP + TotCameraPRen
                                        End If
                                    Else
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        Else
                                            InizioMMP = InizioMMP + CameraPRen
                                        End If
                                    End If
                                    If TipoPrenotazione = "D" Then
                                        'MODIFICA 20040316
                                        TbRiservaSc.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                        If Not TbRiservaSc.NoMatch Then
                                            If TbRiservaSc.Fields("Scaduto").Value = "S" Then
                                                If FlagCA = 1 Then
                                                    InizioMMP = InizioMMP + (-CameraPRen)
                                                Else
                                                    InizioMMP = InizioMMP + CameraPRen
                                                End If
                                            End If
                                        Else
                                            If FlagCA = 1 Then
                                                InizioMMP = InizioMMP + (-CameraPRen)
                                            Else
                                                InizioMMP = InizioMMP + CameraPRen
                                            End If

                                        End If
                                    End If
                                    TpLTC = Left$(TpLTC, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC, (31 - Punt) * 5)
                                    ' The column updates here mirror the final-month loop: C
                                    ' changes Confermate, D changes Confermate and Allotment, O
                                    ' changes Opzionate and R changes Allotment.
                                    If TipoPrenotazione = "C" Then
                                        InizioMMP = Val(Mid$(TpLTC1, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC1 = Left$(TpLTC1, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC1, (31 - Punt) * 5)
                                    ElseIf TipoPrenotazione = "D" Then
                                        InizioMMP = Val(Mid$(TpLTC1, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC1 = Left$(TpLTC1, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC1, (31 - Punt) * 5)
                                        If AggLibere <> "S" Then
                                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                                InizioMMP = Val(Mid$(AllotTP, 1 + ((Punt - 1) * 5), 5))
                                            Else
                                                InizioMMP = Val(Mid$(TpLTI2, 1 + ((Punt - 1) * 5), 5))
                                            End If
                                            'MODIFICA 20040316
                                            TbRiservaSc.FindFirst("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & TbSchedaP.Fields("CodiceAllotment").Value & " and DataAllotments = '" & DataGiorno & "'")
                                            ' Only a non-expired allotment day moves the Allotment
                                            ' count, which matches the final-month loop.
                                            If Not TbRiservaSc.NoMatch Then
                                                If TbRiservaSc.Fields("Scaduto").Value <> "S" Then
                                                    If FlagCA = 1 Then
                                                        InizioMMP = InizioMMP + (-CameraPRen)
                                                    Else
                                                        InizioMMP = InizioMMP + CameraPRen
                                                    End If
                                                End If
                                            End If
                                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                                AllotTP = Left$(AllotTP, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(AllotTP, (31 - Punt) * 5)
                                            Else
                                                TpLTI2 = Left$(TpLTI2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTI2, (31 - Punt) * 5)
                                            End If
                                        End If
                                    ElseIf TipoPrenotazione = "O" Then

                                        InizioMMP = Val(Mid$(TpLTC2, 1 + ((Punt - 1) * 5), 5))

                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTC2 = Left$(TpLTC2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTC2, (31 - Punt) * 5)
                                    ElseIf TipoPrenotazione = "R" Then
                                        InizioMMP = Val(Mid$(TpLTI2, 1 + ((Punt - 1) * 5), 5))
                                        If FlagCA = 1 Then
                                            InizioMMP = InizioMMP + CameraPRen
                                        Else
                                            InizioMMP = InizioMMP + (-CameraPRen)
                                        End If
                                        TpLTI2 = Left$(TpLTI2, (Punt - 1) * 5) & Space$(5 - Len(Trim$(Str$(InizioMMP)))) & Trim$(Str$(InizioMMP)) & Right$(TpLTI2, (31 - Punt) * 5)
                                    End If
                                Next
                                ' Moves to day 1 of the next month, rolling the year after
                                ' December.
                                InizioGG = 1
                                ' The new month is counted on the next pass, which builds a new
                                ' AMT key for it.
                                InizioMM = InizioMM + 1
                                If InizioMM > 12 Then
                                    InizioMM = 1
                                    InizioAA = InizioAA + 1
                                End If
                            End If
                            ' Found again because the current record may be a row added above, and
                            ' after AddNew and Update DAO does not leave it current. Only Libere,
                            ' Confermate, Opzionate and Allotment are written back; Occupate on an
                            ' existing record is never changed.
                            NewTbMon.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & ChiaveTP_DispTp & Replace(TipoPren, "'", "''") & "'")
                            ' ChiaveTP_DispTp was built before the month moved forward, so the
                            ' write-back goes to the month just counted.
                            If Not NewTbMon.NoMatch Then
                                NewTbMon.Edit()
                                NewTbMon.Fields("Libere").Value = TpLTC
                                NewTbMon.Fields("Confermate").Value = TpLTC1
                                NewTbMon.Fields("Opzionate").Value = TpLTC2
                                NewTbMon.Fields("Allotment").Value = TpLTI2
                                NewTbMon.Update(1)
                            End If
                            ' The allotment type's record is written only when it differs from the
                            ' booked type. Otherwise its changes are already in TpLTI2.
                            If Trim$(TipoPren) <> Trim$(TipoCameraCambio) Then
                                TbMon.FindFirst("NumeroHotel = " & NumeroHotel & " and AMT = '" & ChiaveTP_DispTp & Replace(TipoCameraCambio, "'", "''") & "'")
                                ' If the allotment type's record is not found at this point,
                                ' nothing is written for it on this pass.
                                If Not TbMon.NoMatch Then
                                    TbMon.Edit()
                                    TbMon.Fields("Libere").Value = LibereTp
                                    TbMon.Fields("Confermate").Value = ConfermateTP
                                    TbMon.Fields("Opzionate").Value = OpzionateTP
                                    TbMon.Fields("Allotment").Value = AllotTP
                                    TbMon.Update(1)
                                End If
                            End If
                        Loop
                        ' Restores the start date saved before the month loop. The next room reads
                        ' its own dates anyway.
                        InizioGG = tmpinizgg
                        InizioMM = tmpinizmm
                        InizioAA = tmpinizaa
                        'FINE MODIFICA TIPI CAMERE INDIVIDUALI 20030924

                        TbCameraP.FindNext("NumeroHotel = " & HotelRif & " and NumeroPrenotazione = " & Codice & " and NumeroPersone > 0")
                    End While
                End If
                ' These databases are opened only in the "P" branch, so they are closed inside it.
Chiusura:
                ' Reached after a normal pass, from every error exit, and when the booking row was
                ' not found. In each case these databases were opened in this branch and are
                ' closed here.
                DbDitte.Close()
                DbSchedaP.Close()
                DbCameraP.Close()
                DbLegenda.Close()
                DbRifAllotP.Close()
                DbClientiP.Close()
        End Select
        ' These two databases are opened before the Select, so they are closed for every PC value.
        DbTipiCam.Close()
        DbDispo.Close()
    End Sub

End Module
