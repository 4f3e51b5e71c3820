' The parts the whole program rests on: making the databases, the booking counter and translated text.
Public Class StartTests
    Inherits DataTest

    <Fact>
    Public Sub CreazioneDatabase1MakesTablesAndAddsAMissingField()
        ' A header in brackets names the database, and each line after it gives a table, a field
        ' and two numbers.
        File.WriteAllText("Prova.DBT", "[Prova.MDB]" & vbCrLf & "Tabella,Codice,4,0," & vbCrLf & "Tabella,Nome,10,20," & vbCrLf)
        CreazioneDatabase1("Prova")
        Add("Prova", "Tabella", "Codice", "7", "Nome", "Rossi")

        ' A second run on the existing database keeps the row and adds the new field.
        File.AppendAllText("Prova.DBT", "Tabella,Note,10,50," & vbCrLf)
        CreazioneDatabase1("Prova")

        Dim Rs As Recordset = Open("Prova", "Tabella")
        Assert.Equal(1, Rs.RecordCount)
        ' The "7" written into Codice comes back as the number 7.
        Assert.Equal(7, Rs.Fields("Codice").Value)
        Assert.Equal("Rossi", Rs.Fields("Nome").Value)
        Rs.Edit()
        Rs.Fields("Note").Value = "nuovo campo"
        Rs.Update()
        Assert.Equal("nuovo campo", Open("Prova", "Tabella").Fields("Note").Value)
    End Sub

    <Fact>
    Public Sub CreazioneDatabase1ShowsADatabaseItCannotMake()
        File.WriteAllText("Prova.DBT", "[Prova.MDB]" & vbCrLf & "Tabella,Codice,4,0," & vbCrLf)
        ' Pointing SHDATI at a folder that does not exist gives a single message naming the
        ' database.
        Environment.SetEnvironmentVariable("SHDATI", Folder & "/manca/")
        Dim Messages As List(Of String) = Answering(Sub() CreazioneDatabase1("Prova"))
        Assert.Contains("Prova.MDB", Messages.Single())
    End Sub

    <Fact>
    Public Sub NumPrenoCountsOnTheHotelRowAndGivesOneWithoutIt()
        MakeDatabases()
        ' With no hotel row, the result is 1 and no row is created. Once a row exists, each call
        ' adds one and returns the new count, so the stored value ends at 2.
        Assert.Equal(1, NumPreno())
        Assert.Equal(0, Open("Contatori", "Contatori").RecordCount)

        Add("Contatori", "Contatori", "NumeroHotel", 1, "PrenotazioniHotel", 0)
        Assert.Equal(1, NumPreno())
        Assert.Equal(2, NumPreno())
        Assert.Equal(2, Open("Contatori", "Contatori").Fields("PrenotazioniHotel").Value)
    End Sub

    <Fact>
    Public Sub TMGivesTheColumnOfTheLanguageAndAddsAMissingItalianText()
        MakeDatabases()
        Add("Multilingua", "Multilingua", "NumeroHotel", 1, "Testo1", "Errore", "Testo2", "Error", "Testo3", "Fehler")
        Try
            ' SHLingua picks the column, Testo2 for UK and Testo3 for D, and the match ignores
            ' case. An unknown text comes back unchanged and is stored only under "I", with " " in
            ' Testo2.
            SHLingua = "UK"
            Assert.Equal("Error", TM("Errore"))
            SHLingua = "D"
            Assert.Equal("Fehler", TM("errore"))
            Assert.Equal("Nuovo testo", TM("Nuovo testo"))
            Assert.Equal(1, Open("Multilingua", "Multilingua").RecordCount)
        Finally
            SHLingua = "I"
        End Try

        Assert.Equal("Nuovo testo", TM("Nuovo testo"))
        Dim Rs As Recordset = Open("Multilingua", "Multilingua")
        Rs.FindFirst("Testo1 = 'Nuovo testo'")
        Assert.False(Rs.NoMatch)
        Assert.Equal(" ", Rs.Fields("Testo2").Value)
        Assert.Equal(2, Rs.RecordCount)
    End Sub
End Class
