Imports DAO

Partial Module SH_IB_routine

    ''' <summary>
    ''' Reads a comma-separated export, stores up to 31 daily values per room slot, and sends the
    ''' XML request, saving both the request and the response.
    ''' </summary>
    Sub ModifyInventory(ByVal FName As String)

        'PUSH AVAILABILITY AND RATES

        Dim StartingDate As String = ""
        Dim CurrentDate As String = ""
        Dim ProgressiveCode As Integer
        Dim ProgressiveDay As Integer
        Dim ProgressiveRoom As Integer

        Dim MyF As Integer

        'La struttura dati sostiene fino a 50 camere per la stessa tipologia di dato - 31 giorni in progressione
        Dim Rooms(50, 2, 31) As String
        Dim TmpSend As String, dtToWeb As String, RoomCodeSH As String
        ' TmpCode(m) holds the room code for slot m, which is the first index of Rooms; index 0 is
        ' never filled.
        Dim TmpCode(50) As String
        Dim i As Integer, j As Integer, k As Integer, m As Integer
        Dim oRs As Recordset
        Dim oCnn As Database
        Dim RecLine As String, SingleRow As String

        'CARICAMENTO CODICI AGENZIA E PASSWORD DA FILE DI SETUP

        If Dir("IMPOSTAZIONI\SH_IB_Setup.txt") > "" Then

            MyF = FreeFile()

            FileOpen(MyF, "IMPOSTAZIONI\SH_IB_Setup.txt", OpenMode.Input)

            ' The setup file must hold the username, password and hotel id on its first three
            ' lines, in this order.
            Ut = LineInput(MyF)
            Pwd = LineInput(MyF)
            Htl = LineInput(MyF)

            FileClose(MyF)

        Else
            MsgBox("File di configurazione non trovato!", MsgBoxStyle.Critical, "Interfaccia TaltaVio") : Exit Sub
        End If

        'COSTRUZIONE DELLA STRINGA DI INVIO DEGLI INVENTARI E DELLE TARIFFE

        TmpSend = "<?xml version=""1.0"" encoding=""utf-8""?>"
        TmpSend += "<setavailabilityrates>"

        TmpSend += "  <idhotel>" + Htl + "</idhotel>"
        TmpSend += "  <username>" + Ut + "</username>"
        TmpSend += "  <password>" + Pwd + "</password>"

        TmpSend += "  <rooms>"

        'INIZIALIZZA I VALORI DELLE STRUTTURE

        For i = 0 To 50
            TmpCode(i) = ""
            For j = 0 To 2
                For k = 0 To 31
                    Rooms(i, j, k) = ""
                Next
            Next
        Next

        'APRE IL FILE DI MOVIMENTO E CARICA LE STRUTTURE

        MyF = FreeFile()

        FileOpen(MyF, FName, OpenMode.Input)

        Do While Not EOF(MyF)
            RecLine = LineInput(MyF)
            j = 1 : ProgressiveRoom = 0 : SingleRow = ""

            ' A field counts only when a comma ends it, so text after the last comma of a line is
            ' not stored.
            Do While j <= Len(RecLine)

                If Mid(RecLine, j, 1) = "," Then

                    ProgressiveRoom = ProgressiveRoom + 1

                    'VALORE CAMPO 1: CODICE ROOMTYPE
                    'VALORE CAMPO 2: DATA

                    If ProgressiveRoom = 1 Then

                        ' StartingDate is overwritten on every line, so the date of the last line
                        ' read gates the push and anchors the dates of every room.
                        StartingDate = SingleRow
                        CurrentDate = SingleRow

                        'VALORE CAMPO 3: CODICE CAMERA BOOKED (LIVELLO PRINCIPALE)

                    ElseIf ProgressiveRoom = 2 Then

                        ' The database is opened and closed again for every line's room code
                        ' lookup.
                        oCnn = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "SH_IB_BASE.mdb")

                        oRs = oCnn.OpenRecordset("Rooms", RecordsetTypeEnum.dbOpenDynaset)

                        'Scandisce il data-set delle camere
                        'ATTENZIONE: LA GESTIONE CORRENTE PREVEDE LA CODIFICA DELLE CAMERE A LIVELLO PRINCIPALE, CHE DEVONO OBBLIGATORIAMENTE
                        'ESISTERE PER LA GENERAZIONE DEI TIPI E RATE PLAN, MENTRE LE TIPOLOGIE SECONDARIE E DERIVATE SONO FACOLTATIVE

                        oRs.FindFirst("RoomCodeSH = '" + Replace(SingleRow, "'", "''") + "' and RoomLevel = 1")

                        If Not oRs.NoMatch Then
                            ' Codes that are missing or not at level 1 become "0".
                            RoomCodeSH = oRs.Fields!RoomCode.Value
                        Else
                            RoomCodeSH = "0"
                        End If

                        ' 51 means no slot yet; if all 50 slots hold other codes, it stays 51 and
                        ' this line's day values are skipped.
                        oCnn.Close() : ProgressiveCode = 51

                        'AGGIORNAMENTO DEL PROGRESSIVO DI CAMERA SECONDO LA SEQUENZA DI CLASSIFICAZIONE PRIMARIA
                        'SCANDISCE L'ARRAY DEI CODICI CAMERE PER LA CONDIVISIONE CON IB, PER VERIFICARE SE SUSSISTE
                        'UNA CODIFICA GIA' PRESENTE, OPPURE SE E' NECESSARIO SCHERMARE UNO NUOVO TRA QUELLI DISPONIBILI

                        m = 1

                        ' Slots 1 to 50 are searched in order: the first empty slot takes a new
                        ' code, a matching slot is reused, and m = 51 ends the search.
                        Do While m <= 50

                            'caso 1: codice non ancora aggiunto, si deve creare un nuovo tipo camera

                            If TmpCode(m) = "" Then

                                TmpCode(m) = RoomCodeSH : ProgressiveCode = m : m = 51

                                'caso 2: il codice e' gia' presente e gestito in IB agli indici specificati in "ProgressiveCode"

                            ElseIf TmpCode(m) = RoomCodeSH Then

                                ProgressiveCode = m : m = 51

                                'caso 3: la ricerca non e' esaustiva ed e' necessario che si proceda

                            Else
                                m = m + 1

                            End If

                        Loop

                        'VALORE CAMPO 4: QUANTITA' CAMERE E PREZZO

                    ElseIf ProgressiveRoom = 3 Then

                        If SingleRow = "Avail" Then
                            ' Any other label leaves ProgressiveDay as it was on the previous
                            ' line.
                            ProgressiveDay = 1
                        ElseIf SingleRow = "Price" Then
                            ProgressiveDay = 2
                        End If

                        'CARICA IL VALORE SPECIFICO DEL GIORNO

                    Else

                        'CARICA IL NUMERO DI CAMERE SU 31 GG INDIPENDENTEMENTE DALL'ESISTENZA O MENO DEL TIPO CAMERA SU IB. IL CONTROLLO VIENE ESEGUITO NEL
                        'MOMENTO DELL'INVIO VERSO TALTAVIO

                        If ProgressiveCode < 51 Then

                            ' Only fields 4 to 34 are kept, so the counter minus 3 gives days 1 to
                            ' 31; a negative count is stored as 0.
                            If ProgressiveRoom <= 34 Then

                                'CORREZIONE EL TIPO RECORD

                                If Val(SingleRow) < 0 Then SingleRow = "0"

                                Rooms(ProgressiveCode, ProgressiveDay, ProgressiveRoom - 3) = SingleRow

                                CurrentDate = Format(DateAdd("d", 1, CurrentDate), "dd/MM/yyyy")

                            End If

                        End If

                    End If

                    SingleRow = ""
                    j = j + 1

                Else
                    SingleRow = SingleRow + Mid(RecLine, j, 1)
                    j = j + 1

                End If

            Loop

        Loop

        'PUSH DEL BLOCCO MODIFICHE TRAMITE SETAVAILABILITYRATES PER RENDERLE EFFETTIVE

        If Mid(StartingDate, 7, 4) + Mid(StartingDate, 4, 2) + Mid(StartingDate, 1, 2) >= Format(Year(Now), "0000") + Format(Month(Now), "00") + Format(Now.Day, "00") Then

            'PUSH DEL BLOCCO MODIFICHE
            For j = 1 To 50
                ' This runs only when StartingDate, read as dd/MM/yyyy and compared as yyyyMMdd,
                ' is today or later: 05/03/2025 becomes 20250305.
                If TmpCode(j) > "" Then
                    For k = 1 To 31
                        ' Days with no stored value produce no room element, and only the
                        ' availability values are sent.
                        If Rooms(j, 1, k) > "" Then
                            ' Day k falls k - 1 days after StartingDate: k = 3 from 05/03/2025
                            ' gives 20250307.
                            dtToWeb = Format(DateAdd("d", k - 1, StartingDate), "yyyyMMdd")
                            TmpSend += "    <room>"
                            TmpSend += "      <roomid>" + TmpCode(j) + "</roomid>"
                            TmpSend += "      <from>" + dtToWeb + "</from>"
                            TmpSend += "      <to>" + dtToWeb + "</to>"
                            TmpSend += "      <availability>" + Rooms(j, 1, k) + "</availability>"
                            TmpSend += "    </room>"
                        End If

                    Next
                End If
            Next

        End If

        'CHIUDE IL FILE IN INGRESSO

        FileClose(MyF)

        'PUSH DEGLI INVENTARI E DEI PREZZI

        TmpSend += "  </rooms>"

        'CHIUSURA ROOTER
        TmpSend += "</setavailabilityrates>"

        'STAMPA DEL FILE XML DI ESPORTAZIONE ROOMAVAIL

        MyF = FreeFile()

        ' The file name has a timestamp down to the second, so two runs in the same second write
        ' the same file.
        FileOpen(MyF, Application.StartupPath + "\EXPORT\" + "PostDispo_" + Format(Year(Now), "0000") + Format(Month(Now), "00") + Format(Date.Today.Day, "00") + Format(Hour(Now), "00") + Format(Minute(Now), "00") + Format(Second(Now), "00") + ".xml", OpenMode.Output)
        ' Only the saved copy hides the password; the request that is sent still holds it.
        Print(MyF, Replace(TmpSend, "<password>" + Pwd + "</password>", "<password>*****</password>"))
        FileClose(MyF)

        'INVIO RICHIESTA
        BrasaNorDT.TextBox1.Text = TmpSend

        RecLine = SendPostRequest(If(Environ("TALTAVIO") > "", Environ("TALTAVIO"), "https://api.taltavio.net/v1/") & "SetAvailabilityRates.cfm", TmpSend)

        BrasaNorDT.TextBox2.Text = RecLine

        'STAMPA DEL FILE XML DI RISPOSTA

        MyF = FreeFile()

        FileOpen(MyF, Application.StartupPath + "\EXPORT\" + "PostDispoResponse_" + Format(Year(Now), "0000") + Format(Month(Now), "00") + Format(Date.Today.Day, "00") + Format(Hour(Now), "00") + Format(Minute(Now), "00") + Format(Second(Now), "00") + ".xml", OpenMode.Output)
        Print(MyF, RecLine)
        FileClose(MyF)


    End Sub

    ''' <summary>
    ''' Looks up the Italian text in Testo1 and returns the column for SHLingua; a null column gives
    ''' " ".
    ''' </summary>
    Function TM(ByRef Testo As String) As String

        Dim oCnn As Database, oRs As Recordset

        ' Without a matching row, or for a language code not listed, the input is returned
        ' unchanged.
        TM = Testo

        oCnn = DAODBEngine_definst.Workspaces(0).OpenDatabase(Environ("SHDATI") + "Multilingua.mdb")

        'Multilingua è una tabella a Singolo Record

        oRs = oCnn.OpenRecordset("Multilingua", RecordsetTypeEnum.dbOpenDynaset)

        oRs.FindFirst("Testo1 = '" + Sistema(Testo, 0) + "'")

        If Not oRs.NoMatch Then

            Select Case SHLingua
                Case "I"
                    If IsDBNull(oRs.Fields("Testo1").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo1").Value
                    End If
                Case "UK"
                    If IsDBNull(oRs.Fields("Testo2").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo2").Value
                    End If
                Case "D"
                    If IsDBNull(oRs.Fields("Testo3").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo3").Value
                    End If
                Case "F"
                    If IsDBNull(oRs.Fields("Testo4").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo4").Value
                    End If
                Case "E"
                    If IsDBNull(oRs.Fields("Testo5").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo5").Value
                    End If
                Case "HR"
                    If IsDBNull(oRs.Fields("Testo6").Value) Then
                        TM = " "
                    Else
                        TM = oRs.Fields("Testo6").Value
                    End If
            End Select

        ElseIf SHLingua = "I" Then

            ' Only in Italian is a missing text added, with " " for every other language.
            oRs.AddNew()
            oRs.Fields("NumeroHotel").Value = 1
            oRs.Fields("Testo1").Value = Testo
            oRs.Fields("Testo2").Value = " "
            oRs.Fields("Testo3").Value = " "
            oRs.Fields("Testo4").Value = " "
            oRs.Fields("Testo5").Value = " "
            oRs.Fields("Testo6").Value = " "
            oRs.Update()

        End If

        oCnn.Close()

    End Function

End Module
