' The offline databases, read and written through the Access engine stand-in.
<TestFixture()>
Public Class OfflineDataTests
    ''' <summary>
    ''' The program's database folder, read from the window's configuration in MakeDatabases; every
    ''' database file the tests touch is this folder, a backslash and the file name.
    ''' </summary>
    Private archivi As String

    ' A database file of the test's own, in the program's database folder.
    Private Sub Run(file As String, sql As String, ParamArray values As Object())
        ' A new connection for each statement, closed at the end of the Using, so each call stands
        ' alone and no connection is left open on the files the program reads.
        Using connection As New Data.Odbc.OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};Dbq=" + archivi + "\" + file + ";")
            connection.Open()
            Dim command As New Data.Odbc.OdbcCommand(sql, connection)
            For Each value As Object In values
                ' ODBC parameters go by position, not by name, so every value can be named "p":
                ' each ? in sql takes the next value in order, e.g. the five values of a customer
                ' row fill the five ? after its literal id.
                command.Parameters.AddWithValue("p", value)
            Next
            ' The count of changed rows is not looked at; a statement the driver refuses throws,
            ' which fails the setup or the test.
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs before each test, so each test starts from the same rows; because every file is emptied
    ''' again, the welrevia tables two tests create in archivio.mdb don't collide.
    ''' </summary>
    <SetUp()>
    Public Sub MakeDatabases()
        Dim w As QuaroTia.Form1 = Window()
        ' The database folder is read only after the program's setup has run on the window.
        w.initQuaroTiaSetup()
        archivi = w.configEyesCard.dbpath
        ' an empty file is an empty database to the stand-in, which creates none
        For Each file As String In {"CloudOfflineDb.mdb", "archivio.mdb", "software2bsmart.mdb"}
            ' Writing zero bytes also empties any file a previous test left with tables in it.
            IO.File.WriteAllBytes(archivi + "\" + file, {})
        Next
        ' The schema is found two folders above the test directory, under src; if it is missing
        ' the read throws and every test of the fixture fails in setup.
        Dim schema As String = IO.File.ReadAllText(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "src", "CloudOfflineDb.sql"))
        For Each statement As String In schema.Split(";"c)
            ' Text before the first CREATE of a piece is dropped, and a piece without CREATE, such
            ' as what follows the last semicolon, is skipped; the search is case-sensitive.
            If statement.Contains("CREATE") Then Run("CloudOfflineDb.mdb", statement.Substring(statement.IndexOf("CREATE")))
        Next
        ' Two customers, with the birth dates stored year-month-day.
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_anagrafiche VALUES (1, ?, ?, ?, ?, ?)", "Mario", "Rossi", "1980-05-17", "Roma", "00100")
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_anagrafiche VALUES (2, ?, ?, ?, ?, ?)", "Anna", "Bianchi", "1975-12-01", "Milano", "20100")
        ' Two cards; the card2anagrafiche rows tie card 1 to customer 1 and card 2 to customer 2,
        ' which the card detail test relies on.
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_card VALUES (1, ?, 50)", "000123")
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_card VALUES (2, ?, 70)", "000456")
        Run("CloudOfflineDb.mdb", "INSERT INTO card2anagrafiche VALUES (1, 1, 1)")
        Run("CloudOfflineDb.mdb", "INSERT INTO card2anagrafiche VALUES (2, 2, 2)")
        ' One gift card with a log row of its own, and a log row for another card number that the
        ' log test must not see.
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_gift_card VALUES (1, ?, ?, 1, 100, ?)", "000900", "2026-11-02 09:05:07", "regalo")
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_gift_card_logs VALUES (1, ?, ?, ?, 100, 100)", "000900", "2026-11-02 09:05:07", "emissione")
        Run("CloudOfflineDb.mdb", "INSERT INTO mms_slampdesk_gift_card_logs VALUES (2, ?, ?, ?, 40, 40)", "000901", "2026-11-03 10:00:00", "emissione")
    End Sub

    <Test()>
    Public Sub TheArchiveGoesToThePageRowByRowWithTheBirthDateAsTheShopWritesIt()
        ' The mark keeps WaitFor to what the page got from this call alone.
        Dim from As Integer = Seen()
        Window().ReadOfflineDB("archivio/all", "")
        Dim page As String = WaitFor("script: AttivaTabella()", from)
        ' A birth date stored year-month-day reaches the page as day/month/year in dataformattata,
        ' after nome and cognome in the row's JSON.
        StringAssert.Contains("""nome"":""Mario"",""cognome"":""Rossi"",""dataformattata"":""17/05/1980""", page)
        StringAssert.Contains("""dataformattata"":""01/12/1975""", page)
        ' The rows come before the call that activates the table.
        Assert.Less(page.IndexOf("Bianchi"), page.IndexOf("AttivaTabella"))
    End Sub

    <Test()>
    Public Sub GiftCardsShowTheirCustomerAndTheLogOnlyTheCardAsked()
        Dim from As Integer = Seen()
        Window().ReadOfflineDB("giftcard/all", "")
        ' The issue date is shown as day/month/year with the time, and anagrafica is nome and
        ' cognome joined by a space.
        StringAssert.Contains("""data_emissione"":""02/11/2026 09:05:07"",""anagrafica"":""Mario Rossi""", WaitFor("script: AttivaTabella()", from))

        ' A new mark, so the first listing's AttivaTabella doesn't satisfy this wait.
        from = Seen()
        Window().ReadOfflineDB("giftcard/log", "000900")
        Dim page As String = WaitFor("script: AttivaTabella()", from)
        StringAssert.Contains("""operazione_desc"":""emissione""", page)
        ' The date of the other card's log row; its absence shows the log is filtered by the card
        ' number asked.
        StringAssert.DoesNotContain("03/11/2026", page)
    End Sub

    <Test()>
    Public Sub ACardsDetailShowsOnlyItsCustomer()
        Dim from As Integer = Seen()
        Window().ReadOfflineDB("card/det", "000456")
        Dim page As String = WaitFor("script: AttivaTabella()", from)
        StringAssert.Contains("""nome"":""Anna""", page)
        ' The other customer's first name is absent: only the customer linked to this card is
        ' listed.
        StringAssert.DoesNotContain("Mario", page)
    End Sub

    ' The page's query reads, and changes nothing.
    <Test()>
    Public Sub AQueryOfThePageGoesToItsCallback()
        ' A DELETE sent as the page's query; the SELECT that follows still finding both cards
        ' shows it changed nothing.
        Window().GetFromOfflineDB("DELETE FROM mms_slampdesk_card", "riga")
        Dim from As Integer = Seen()
        Window().GetFromOfflineDB("SELECT idcard, punti FROM mms_slampdesk_card ORDER BY punti DESC", "riga")
        ' Waits for the card with fewer points, which comes last in descending order.
        Dim page As String = WaitFor("""idcard"":""000123""", from)
        ' Each row reaches the callback as an escaped JSON string; the card with 70 points is sent
        ' before the one with 50.
        Assert.Less(page.IndexOf("script: riga(""{\""idcard\"":\""000456\"""), page.IndexOf("000123"))
    End Sub

    ' The portal's statements for the owner's code change the offline database.
    <Test()>
    Public Sub ThePortalsUpdatesAreRunOnTheOfflineDatabase()
        Dim w As QuaroTia.Form1 = Window()
        w.initIsLogged("42")
        w.SetSoftwareCardFromPage(New With {.idgruppo = "3", .idutente = "42", .ragsoc = "Ottica Rossi"})
        ' What the tests' portal returns for webservice.php: entries joined by ||, each with a
        ' kind prefix, here two statements around a count.
        PortalUpdates = "SQL::INSERT INTO mms_slampdesk_card (id, idcard, punti) VALUES (3, '000777', 9)||CONTA::mms_slampdesk_card||SQL::UPDATE mms_slampdesk_card SET punti = 60 WHERE idcard = '000123'"
        Try
            ' The Finally empties the portal's answer and goes back to the login page even if the
            ' request throws, so later tests see neither.
            w.RequestUpdateDBOffline()
        Finally
            PortalUpdates = ""
            w.InitLoginPage()
        End Try
        ' The test expects this message in the log; the rows checked below show the statements ran
        ' anyway.
        StringAssert.Contains("Errore nella compressione del db", w.Memo.Text)

        Dim from As Integer = Seen()
        w.ReadOfflineDB("familycard/all", "")
        Dim page As String = WaitFor("script: AttivaTabella()", from)
        ' The inserted card and the updated points both show in the family card listing.
        StringAssert.Contains("""idcard"":""000777"",""punti"":""9""", page)
        StringAssert.Contains("""idcard"":""000123"",""punti"":""60""", page)
    End Sub

    ' The rows of welrevia with an idcard, in the card number's order, then importFinish; a row
    ' with a blank idcard, which Access's CDbl refuses, is left out.
    <Test()>
    Public Sub TheImportSendsEachCustomerWithACardThenFinishes()
        ' archivio.mdb is emptied by the setup, so the table is made anew in each test.
        Run("archivio.mdb", "CREATE TABLE welrevia (idcard TEXT, nome TEXT, cognome TEXT, datanascita TEXT)")
        Run("archivio.mdb", "INSERT INTO welrevia VALUES (?, ?, ?, ?)", "10", "Luca", "Verdi", "1990-02-03")
        Run("archivio.mdb", "INSERT INTO welrevia VALUES (?, ?, ?, ?)", "9", "Sara", "Neri", "1991-04-05")
        Run("archivio.mdb", "INSERT INTO welrevia VALUES (?, ?, ?, ?)", " ", "Paolo", "Blu", "1992-06-07")
        Dim from As Integer = Seen()
        Window().StartImportDB()
        ' Up to 20 seconds, as the import sends its rows one at a time.
        Dim page As String = WaitFor("script: importFinish()", from, 20)
        ' Here the date keeps the form it has in the table, unlike the archive listing.
        StringAssert.Contains("""dataformattata"":""1991-04-05""", page)
        ' Card "9" comes before card "10": the order is by number, where text order would put "10"
        ' first.
        Assert.Less(page.IndexOf("Sara"), page.IndexOf("Luca"))
        StringAssert.DoesNotContain("Paolo", page)
    End Sub

    <Test()>
    Public Sub StoppingTheImportEndsItAfterTheCurrentRow()
        Run("archivio.mdb", "CREATE TABLE welrevia (idcard TEXT, nome TEXT, cognome TEXT, datanascita TEXT)")
        For i As Integer = 1 To 5
            Run("archivio.mdb", "INSERT INTO welrevia VALUES (?, ?, ?, ?)", i.ToString(), "Cliente" + i.ToString(), "X", "1990-01-01")
        Next
        Dim from As Integer = Seen()
        Window().StartImportDB()
        ' The stop is asked only once the first row is out, so it lands while the import runs.
        WaitFor("Cliente1", from)
        Window().StopImportDB()
        Dim page As String = WaitFor("script: importFinish()", from)
        ' Some rows after the first may still come, but not the fourth.
        StringAssert.DoesNotContain("Cliente4", page)
    End Sub

    ' The page's query reads, and changes nothing.
    <Test()>
    Public Sub InnerDataSetGivesTheRowsOfSoftware2Bsmart()
        Run("software2bsmart.mdb", "CREATE TABLE negozi (codice INTEGER, nome TEXT)")
        ' A name holding double quotes, which the expected JSON below shows without them.
        Run("software2bsmart.mdb", "INSERT INTO negozi VALUES (7, ?)", "Ottica ""Centro""")
        ' A DELETE through InnerDataSet; the row is still found afterwards.
        Window().InnerDataSet("riga", "DELETE FROM negozi")
        Dim from As Integer = Seen()
        Window().InnerDataSet("riga", "SELECT codice, nome FROM negozi")
        StringAssert.Contains("""codice"":""7"",""nome"":""Ottica Centro""", WaitFor("Ottica", from))
    End Sub

    <Test()>
    Public Sub AMissingDatabaseIsLoggedAndNotMade()
        Dim w As QuaroTia.Form1 = Window()
        IO.File.Delete(archivi + "\software2bsmart.mdb")
        ' Only what is logged after this point is checked.
        Dim logged As Integer = w.Memo.TextLength
        w.InnerDataSet("riga", "SELECT 1")
        StringAssert.Contains("ReadSoftware2Bsmart : ", w.Memo.Text.Substring(logged))
        ' The call must not create the file it was missing.
        Assert.IsFalse(IO.File.Exists(archivi + "\software2bsmart.mdb"))
    End Sub
End Class
