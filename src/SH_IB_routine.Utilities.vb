Partial Module SH_IB_routine
'-----------------------------------------------------------------------------------------------------------------------
Public Function ParamGenerali(ByVal Indice As String) As String
    ' Each line of the hotel's parameter file is read as comma-separated fields: field 2 is the
    ' key matched against Indice, and the line's first character is the value returned. For
    ' example, the line "S,STAMPA," with Indice "STAMPA" gives "S".
    Dim handle As Integer
    Dim DatoLetto As String
    Dim uscita As Integer
    uscita = 0
    DatoLetto = ""
    If Dir("IMPOSTAZIONI\" & HotelRif & "Parametri.txt") > "" Then
        handle = FreeFile
        FileOpen(handle, "IMPOSTAZIONI\" & HotelRif & "Parametri.txt", OpenMode.Input)
        ' The loop stops at the first matching line, so DatoLetto still holds that line when the
        ' loop ends. If no line matches, uscita stays 0 and the result is "N". A missing file also
        ' gives "N".
        Do While Not EOF(handle) And uscita = 0
            DatoLetto = LineInput(handle)
            If TagliaTesto(DatoLetto, 2) = Indice Then
                uscita = 1
            End If
        Loop
        FileClose(handle)
        ParamGenerali = If(uscita = 1, Left(DatoLetto, 1), "N")
    Else
        ParamGenerali = "N"
    End If
End Function
Public Function Bisestile(ByVal Anno As Integer) As Integer
    Dim DivisioneIntera As Integer
    Dim Resto As Integer
    ' Int(Anno / 4) times 4 subtracted from Anno leaves the remainder of Anno divided by 4.
    DivisioneIntera = Int(Anno / 4)
    Resto = Anno - (DivisioneIntera * 4)
    ' Gregorian rule: 2024 gives 1, 1900 gives 0 (divisible by 100 but not 400), and 2000 gives 1.
    ' The result is 1 or 0, which callers test as a Boolean.
    If Resto = 0 And (Anno Mod 100 <> 0 Or Anno Mod 400 = 0) Then
        Bisestile = 1
    Else
        Bisestile = 0
    End If
End Function
Public Function ControllaData(ByVal DataRif As String) As Integer
    Dim Giorno As Integer
    Dim Mese As Integer
    Dim Anno As Integer
    DataRif = DataRif.Trim
    ' Only the length and the digit positions are checked (day 1-2, month 4-5, year 7-10), so any
    ' separator is accepted. For example, "31.12.2023" is valid.
    If Len(DataRif) <> 10 Then
        ControllaData = 0
        Exit Function
    End If
    Giorno = Val(Left(DataRif, 2))
    Mese = Val(Mid(DataRif, 4, 2))
    Anno = Val(Right(DataRif, 4))
    If Anno < 1900 Or Mese < 1 Or Mese > 12 Then
        ControllaData = 0
        Exit Function
    End If
    ' GiorniMese is shared module state, and its February entry is rewritten on every call before
    ' it is read. For example, "29/02/2023" finds 28 days and returns 0.
    If Bisestile(Anno) Then
        GiorniMese(2) = 29
    Else
        GiorniMese(2) = 28
    End If
    If Giorno < 1 Or Giorno > GiorniMese(Mese) Then
        ControllaData = 0
        Exit Function
    End If
    ControllaData = 1
End Function

'-----------------------------------------------------------------------------------------------------------------------
Public Function CercaTipoColore(ByVal Testo As String) As String
    Dim p As Integer
    Dim stringa As String
    stringa = ""
    p = 1
    ' The search stops at the last character, so a "*" there leaves p past the end after the
    ' increment. The inner loop then adds nothing and the result is "".
    Do While p < Len(Testo) And Mid(Testo, p, 1) <> "*"
        p = p + 1
    Loop
    If Mid(Testo, p, 1) = "*" Then
        p = p + 1
        Do While p <= Len(Testo) And Mid(Testo, p, 1) <> "*"
            stringa = stringa & Mid(Testo, p, 1)
            p = p + 1
        Loop
        ' Reaching the end without a closing "*" discards the collected text. For example, "AB *X1
        ' * C" gives "X1", while "AB *X1" gives "".
        If p > Len(Testo) Then
            stringa = ""
        End If
    End If
    CercaTipoColore = stringa.Trim
End Function


Public Function ControllaDate(ByVal DataRif1 As String, ByVal DataRif2 As String) As Integer
    Dim Giorno1 As Integer
    Dim Mese1 As Integer
    Dim Anno1 As Integer
    Dim Giorno2 As Integer
    Dim Mese2 As Integer
    Dim Anno2 As Integer
    ' Both dates are read as dd?mm?yyyy from their first 10 characters, so any trailing time part
    ' is ignored.
    DataRif1 = Left(DataRif1, 10)
    DataRif2 = Left(DataRif2, 10)
    Giorno1 = Val(Left(DataRif1, 2))
    Mese1 = Val(Mid(DataRif1, 4, 2))
    Anno1 = Val(Right(DataRif1, 4))
    Giorno2 = Val(Left(DataRif2, 2))
    Mese2 = Val(Mid(DataRif2, 4, 2))
    Anno2 = Val(Right(DataRif2, 4))
    ' And binds tighter than Or, so the comparison runs year, then month, then day. The result is
    ' 0 only when the first date is later. Equal dates give 1.
    If Anno1 > Anno2 Or Anno1 = Anno2 And Mese1 > Mese2 Or Anno1 = Anno2 And Mese1 = Mese2 And Giorno1 > Giorno2 Then
        ControllaDate = 0
    Else
        ControllaDate = 1
    End If
End Function
Public Function CreaStringa(ByVal I As Integer, ByVal T As String) As String
    Dim a As String
    Dim J As Integer
    a = ""
    For J = 1 To I
        a = a & T
    Next
    CreaStringa = a
End Function
Public Function Sistema(ByVal Testo As Object, ByRef Tipo As Short) As String
    'Tipo = 0 SOLO TESTO CON TECNICA DEL DOPPIO APICE
    'Tipo = 1 SOLO NUMERO INTERO
    'Tipo = 2 SOLO NUMERO CON VIRGOLA
    'Tipo = 3 SOLO NUMERO CON PUNTO
    'Tipo = 4 SOLO TESTO
    Dim CarattereCorrente As String
    Dim NumeroCarattere As Short
    Dim Stringa As Object
    Stringa = ""
    ' A DBNull input becomes a single space. After the loop this yields " " for Tipo 0 and "0" for
    ' the other cases.
    If IsDBNull(Testo) Then
        Testo = " "
    Else
        Testo = Trim(Testo)
    End If

    For NumeroCarattere = 1 To Len(Testo)

        CarattereCorrente = Mid(Testo, NumeroCarattere, 1)

        ' Tipo is only read here, never changed, even though it is passed ByRef. Values outside 0
        ' to 4 drop every character, so the result is "0".
        Select Case Tipo
            Case 0
                If CarattereCorrente = "'" Then
                    Stringa = Stringa & "´"
                Else
                    Stringa = Stringa & CarattereCorrente
                End If

            Case 1
                Select Case CarattereCorrente
                    Case "0" To "9", ",", "-"
                        Stringa = Stringa & CarattereCorrente

                    Case "."
                        Stringa = Stringa & CarattereCorrente

                    Case Else
                        Stringa = Stringa & ""
                End Select

            Case 2
                Select Case CarattereCorrente
                    Case "0" To "9", "-"
                        Stringa = Stringa & CarattereCorrente

                    Case ","
                        Stringa = Stringa & CarattereCorrente

                    Case "."
                        ' Only a dot in the third-from-last position is treated as the decimal
                        ' mark. For example, "12.50" (length 5, dot at 3) becomes "12,50", while
                        ' other dots are kept as they are.
                        If NumeroCarattere = Len(Testo) - 2 Then
                            Stringa = Stringa & ","
                        Else
                            Stringa = Stringa & "."
                        End If

                    Case Else
                        Stringa = Stringa & ""
                End Select

            Case 3
                Select Case CarattereCorrente
                    Case "0" To "9", "-", ","
                        Stringa = Stringa & CarattereCorrente

                    Case "."
                        Stringa = Stringa & CarattereCorrente

                    Case Else
                        Stringa = Stringa & ""
                End Select

            ' Case 4 keeps only digits and "-", turns "," into ".", and drops every other
            ' character, letters included.
            Case 4
                Select Case CarattereCorrente
                    Case "0" To "9", "-"
                        Stringa = Stringa & CarattereCorrente

                    Case ","
                        Stringa = Stringa & "."

                    Case Else
                End Select

            Case Else
        End Select

    Next

    If Stringa = "" Then
        If Tipo = 0 Then
            Stringa = " "
        Else
            Stringa = "0"
        End If
    End If

    If Tipo = 2 Or Tipo = 3 Then
        ' CDec and FormatNumber follow the current culture's separators, so the text must parse as
        ' a number there. The result always has two decimals, for example "12,50" giving "12,50"
        ' under an Italian culture.
        Stringa = Trim(FormatNumber(CDec(Stringa), 2))
    End If

    Sistema = Stringa

End Function
Public Function Parser(ByVal Testo As String, ByVal Inizio As Integer, ByVal Fine As Integer, ByVal Campo As String) As String
    Dim stringa As String
    Dim Inizio_carattere As Integer
    stringa = " "
    ' A match counts only if Campo starts at or after Inizio and before position Fine. The value
    ' is the text right after Campo, up to the next "<" or the end of Testo.
    Inizio_carattere = InStr(Inizio, Testo, Campo)
    If Inizio_carattere > 0 And Inizio_carattere < Fine Then
        Inizio_carattere = Inizio_carattere + Len(Campo)
        Do While Inizio_carattere <= Len(Testo) And Mid(Testo, Inizio_carattere, 1) <> "<"
            stringa = stringa & Mid(Testo, Inizio_carattere, 1)
            Inizio_carattere = Inizio_carattere + 1
        Loop
    End If
    ' The leading space in stringa is removed by the Trim in Sistema. For example, "<n>ABC</n>"
    ' with Campo "<n>" gives "ABC", and no match gives " ".
    Parser = Sistema(stringa, 0)
End Function

Sub CreazioneDatabase1(ByRef Testo As String)
    On Error GoTo errore

    Dim nf As Integer
    Dim wsp As DAO.Workspace
    Dim db As DAO.Database
    Dim tab As DAO.TableDef
    Dim linea As String
    Dim nomefile As String
    Dim TabDefLetta As String
    Dim pos As Short

    Dim CodiceErrore As Integer

    wsp = DAODBEngine_definst.Workspaces(0)
    nf = FreeFile()
    ' The .DBT file holds lines of the form "[name....]" that select the .MDB database to open or
    ' create, followed by lines of "table,field,type,size,".
    FileOpen(nf, Testo & ".DBT", OpenMode.Input)

    ' The first line is read before the loop, and each pass reads the next one at its end. The
    ' line that sets EOF is therefore handled by the repeated block after the loop.
    linea = LineInput(nf)
    Do While Not EOF(nf)
        ' CodiceErrore is reset so that only an error raised by the table lookup below can mark
        ' the table as missing.
        CodiceErrore = 0
        If Left(linea, 1) = "[" Then
            ' This keeps the text from position 2 up to five characters before "]". For example,
            ' "[ANAG.MDB]" has "]" at 10, which gives length 4 and the name "ANAG".
            linea = Mid(linea, 2, InStr(linea, "]") - 6)
            nomefile = linea
            If db IsNot Nothing Then db.Close()
            If Dir(Environ("SHDATI") & nomefile & ".MDB") > "" Then
                db = wsp.OpenDatabase(Environ("SHDATI") & nomefile & ".MDB")
            Else
                db = wsp.CreateDatabase(Environ("SHDATI") & nomefile & ".MDB", ";LANGID=0x0409;CP=1252;COUNTRY=0")
            End If

            linea = LineInput(nf)
        End If

        pos = 1
        TabDefLetta = TagliaTesto(linea, pos)
        ' When the table does not exist, DAO error 3265 is raised. The handler stores it in
        ' CodiceErrore and resumes at the next line, which selects creating the table with its
        ' first field.
        tab = db.TableDefs(TabDefLetta)

        If CodiceErrore = 3265 Then
            tab = db.CreateTableDef(TabDefLetta)
            With tab

                .Fields.Append(tab.CreateField(TagliaTesto(linea, 2), Val(TagliaTesto(linea, 3)), Val(TagliaTesto(linea, 4))))

            End With
            ' The new table is appended together with its first field, then the database is closed
            ' and reopened from the same path.
            db.TableDefs.Append(tab)

            db.Close()
            db = wsp.OpenDatabase(Environ("SHDATI") & nomefile & ".MDB")
        Else
            With tab

                ' For an existing table only the field is appended. If the field already exists,
                ' error 3191 is skipped by the handler.
                .Fields.Append(tab.CreateField(TagliaTesto(linea, 2), Val(TagliaTesto(linea, 3)), Val(TagliaTesto(linea, 4))))

            End With
        End If

        linea = LineInput(nf)
    Loop

    CodiceErrore = 0
    pos = 1
    TabDefLetta = TagliaTesto(linea, pos)
    tab = db.TableDefs(TabDefLetta)

    If CodiceErrore = 3265 Then
        tab = db.CreateTableDef(TabDefLetta)
        With tab

            .Fields.Append(tab.CreateField(TagliaTesto(linea, 2), Val(TagliaTesto(linea, 3)), Val(TagliaTesto(linea, 4))))

        End With
        db.TableDefs.Append(tab)

        db.Close()
        db = wsp.OpenDatabase(Environ("SHDATI") & nomefile & ".MDB")
    Else
        With tab

            .Fields.Append(tab.CreateField(TagliaTesto(linea, 2), Val(TagliaTesto(linea, 3)), Val(TagliaTesto(linea, 4))))

        End With
    End If

    db.Close()
    FileClose(nf)
    Exit Sub
' Errors 91, 3265 and 3191 resume at the statement after the failing one. Any other error shows
' its message and closes the input file, and the database is left as it is.
errore:
    If Err.Number = 91 Then
        CodiceErrore = 91
        Resume Next
    ElseIf Err.Number = 3265 Then
        CodiceErrore = 3265
        Resume Next
    ElseIf Err.Number = 3191 Then
        ' The field is already there: a database made before is only completed.
        Resume Next
    End If
    MsgBox(Err.Description, MsgBoxStyle.Critical, "Errore")
    FileClose(nf)

End Sub
Public Function TagliaTesto(ByRef Testo As String, ByRef pos As Short) As String
    Dim PosTesto As Integer
    Dim i As Integer
    Dim l As Short
    ' The fields must each end with a comma. Asking for field pos returns the text before the
    ' pos-th comma, or " " if there are fewer commas. For example, "A,B,C," with pos 2 gives "B".
    TagliaTesto = " "
    PosTesto = 0
    For i = 1 To pos
        l = InStr(PosTesto + 1, Testo, ",")
        If l = 0 Then
            TagliaTesto = " "
            Exit Function
        End If
        TagliaTesto = Mid(Testo, PosTesto + 1, l - PosTesto - 1)
        PosTesto = l
    Next
End Function
Public Function SendPostRequest(ByVal url As String, ByVal data As String) As String
    Dim httpWebRequest As System.Net.HttpWebRequest
    Dim httpWebResponse As System.Net.HttpWebResponse

    httpWebRequest = System.Net.WebRequest.Create(url)
    httpWebRequest.Method = "POST"
    httpWebRequest.ContentType = "text/xml"
    ' The declared length is the UTF-8 byte count, which matches what the StreamWriter writes by
    ' default for its stream.
    httpWebRequest.ContentLength = System.Text.Encoding.UTF8.GetByteCount(data)

    Try
        Using streamWriter = New System.IO.StreamWriter(httpWebRequest.GetRequestStream)
            streamWriter.Write(data)
            streamWriter.Flush()
            streamWriter.Close()
        End Using

        httpWebResponse = httpWebRequest.GetResponse()

        Using streamReader = New System.IO.StreamReader(httpWebResponse.GetResponseStream())
            Return streamReader.ReadToEnd()
        End Using

    Catch ex As Exception
        ' On any exception, the exception's message is returned in place of the response body.
        Return ex.Message
    End Try

End Function


Public Function SendGetRequest(ByVal url As String, ByVal ut As String, ByVal pwd As String, ByVal htl As String) As String
    Dim httpWebRequest As System.Net.HttpWebRequest
    Dim httpWebResponse As System.Net.HttpWebResponse
    ' Each value is escaped for the query string, and a Nothing value is sent as an empty string.
    httpWebRequest = System.Net.WebRequest.Create(url & "?username=" & System.Uri.EscapeDataString(If(ut, "")) & "&password=" & System.Uri.EscapeDataString(If(pwd, "")) & "&idhotel=" & System.Uri.EscapeDataString(If(htl, "")))
    httpWebRequest.Method = "GET"
    httpWebRequest.ContentType = "text/xml"
    Try
        httpWebResponse = httpWebRequest.GetResponse()
        Using streamReader = New System.IO.StreamReader(httpWebResponse.GetResponseStream())
            Return streamReader.ReadToEnd()
        End Using
    Catch ex As Exception
        ' Failures return the exception message instead of a response body, just as in
        ' SendPostRequest.
        Return ex.Message
    End Try
End Function
End Module
