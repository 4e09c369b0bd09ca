' Tests through QuaroTia's own window (Form1's default instance, shown as the program shows it),
' with the stand-ins of stubs/: the browser engine prints navigations and scripts on standard
' output, which the tests read; the card reader works on the folder QUAROTIA_CARDS.
Public Module Program
    ''' <summary>
    ''' Everything written to Console.Out once Seen has redirected it; tests take its length as a
    ''' mark with Seen and search after the mark with WaitFor.
    ''' </summary>
    Public ReadOnly Output As New StringWriter()
    ''' <summary>
    ''' The program's setup folder, removed on the first Window call so each run starts from a
    ''' config holding only the portal address.
    ''' </summary>
    Public ReadOnly Setup As String = Path.Combine(Windows.Forms.Application.StartupPath, "setup")
    ''' <summary>
    ''' The card reader's folder; the card and reader files the tests write go here, and
    ''' Path.Combine throws if the variable is unset.
    ''' </summary>
    Public ReadOnly Cards As String = Environment.GetEnvironmentVariable("QUAROTIA_CARDS")
    ''' <summary>
    ''' Written into the config as the portal address before the window is made, and used by
    ''' StartPortal for the listener.
    ''' </summary>
    Public ReadOnly PortalPort As Integer = 8651
    ''' <summary>
    ''' Output behind a lock, so writes from different threads never mix within a line.
    ''' </summary>
    Private ReadOnly capture As TextWriter = TextWriter.Synchronized(Output)
    ''' <summary>
    ''' The one window of the run, made by the first Window call and shared by every fixture.
    ''' </summary>
    Private shown As QuaroTia.Form1
    ''' <summary>
    ''' The listener now running; StartPortal replaces it with a new one after StopPortal has closed
    ''' it.
    ''' </summary>
    Private portal As Net.HttpListener
    ' What the tests' portal answers to webservice.php.
    Public PortalUpdates As String = ""

    ' The program's window, started once with the portal pointed at the tests' own portal.
    Public Function Window() As QuaroTia.Form1
        ' as under the program's message loop
        If Not TypeOf Threading.SynchronizationContext.Current Is Windows.Forms.WindowsFormsSynchronizationContext Then
            ' SynchronizationContext.Current belongs to the thread, so it is checked on every
            ' call, not only the first; with it, work the window posts back runs here when
            ' DoEvents pumps messages.
            Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext())
        End If
        If shown Is Nothing Then
            If Directory.Exists(Setup) Then Directory.Delete(Setup, True)
            ' Written before the form exists, so the window reads the tests' portal as its server.
            QuaroTia.functions.WriteConfigFile("[SERVER-CLOUD]", "http://127.0.0.1:" + PortalPort.ToString() + "/", Path.Combine(Setup, "config.txt"))
            ' The portal is up before the window, so its first requests are answered.
            StartPortal()
            ' Redirects the console before the window exists, so its first navigations are
            ' captured too.
            Seen()
            ' The default instance of Form1, the same object the program's own code reaches
            ' through My.Forms.
            shown = Global.QuaroTia.My.MyProject.Forms.Form1
            ' Shown on the test thread, whose messages run only inside WaitUntil and Pause.
            shown.Show()
        End If
        ' the page calls only from a loaded page
        WaitUntil(Function() shown.WebBrowser1.Document IsNot Nothing, "a loaded page")
        Return shown
    End Function

    Public Sub Close()
        If shown IsNot Nothing Then shown.Close()
    End Sub

    ' A portal that answers every page but app-check.htm with the mark of the portal's pages.
    Public Sub StartPortal()
        ' A new listener on each start, since a closed HttpListener can't be started again.
        portal = New Net.HttpListener()
        portal.Prefixes.Add("http://127.0.0.1:" + PortalPort.ToString() + "/")
        portal.Start()
        ' Requests are answered on pool threads; each Answer asks for the next request.
        portal.BeginGetContext(AddressOf Answer, portal)
    End Sub

    Public Sub StopPortal()
        ' Closing ends the pending request with an exception inside Answer, which is caught there,
        ' and nothing asks for another, so the chain of answers stops.
        portal.Close()
    End Sub

    Private Sub Answer(result As IAsyncResult)
        ' The listener comes from the call's state, not from the portal field, so a call finishing
        ' after a restart still ends the closed listener's chain.
        Dim listener As Net.HttpListener = CType(result.AsyncState, Net.HttpListener)
        Try
            Dim context As Net.HttpListenerContext = listener.EndGetContext(result)
            ' Asked for at once, so the next request can be taken while this one is written.
            listener.BeginGetContext(AddressOf Answer, listener)
            ' Every path but the two below gets the mark, whatever the method, query or body.
            Dim page As String = "<div class=""mycontainer"">OK</div>"
            ' An empty PortalUpdates is sent as an empty body.
            If context.Request.Url.AbsolutePath = "/webservice.php" Then page = PortalUpdates
            ' app-check.htm gets "OK" without the mark, which the connection test uses to switch
            ' the window offline.
            If context.Request.Url.AbsolutePath = "/app-check.htm" Then page = "OK"
            Dim body As Byte() = Text.Encoding.UTF8.GetBytes(page)
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    ' A mark in what the page got (the engine stand-in's standard output, which the tests read).
    Public Function Seen() As Integer
        ' Pointed back at capture if Console.Out was replaced; WaitUntil calls this on each turn
        ' for that.
        If Console.Out IsNot capture Then Console.SetOut(capture)
        ' The mark is a character offset into Output.
        Return Output.ToString().Length
    End Function

    ' What the page got since the mark, waiting (with the window's events running) until it holds text.
    Public Function WaitFor(text As String, from As Integer, Optional seconds As Integer = 10) As String
        ' An ordinal search from the mark, so text printed before the mark never matches.
        WaitUntil(Function() Output.ToString().IndexOf(text, from, StringComparison.Ordinal) >= 0, text, seconds)
        ' Everything since the mark, including what came after the text found.
        Return Output.ToString().Substring(from)
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 10)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            ' The failure message holds all the output and the window's log, not just what
            ' followed the mark.
            If DateTime.Now > limit Then Assert.Fail("waited in vain for " + what + "; the page got: " + Output.ToString() + vbLf + "the log: " + shown.Memo.Text)
            ' The test thread is the window's thread, so its events, timers and posted work run
            ' only here.
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
            ' Keeps the console pointed at capture between checks.
            Seen()
        End While
    End Sub

    ''' <summary>
    ''' A fixed wait with the window's events running, for when there is no output to wait for.
    ''' </summary>
    Public Sub Pause(seconds As Double)
        Dim limit As DateTime = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < limit
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    ' A card in the reader's file: type 3 (1K) or 6 (256 bytes), with its PIN as hex.
    Public Sub InsertCard(reader As String, type As Integer, pinHex As String)
        ' Type 3 gives 1024 bytes; any other type gives 256.
        Dim size As Integer = If(type = 3, 1024, 256)
        ' A card file holds TYPE, PIN and MEMORY lines; memory is two hex digits per byte, all FF,
        ' so 1024 bytes are 2048 characters.
        File.WriteAllText(Path.Combine(Cards, reader + ".card"), "TYPE=" + type.ToString() + vbLf + "PIN=" + pinHex + vbLf + "MEMORY=" + New String("F"c, size * 2) + vbLf)
    End Sub

    Public Function CardMemory(reader As String) As String
        For Each line As String In File.ReadAllLines(Path.Combine(Cards, reader + ".card"))
            If line.StartsWith("MEMORY=") Then
                ' The hex after "MEMORY=", which is seven characters.
                Dim hex As String = line.Substring(7)
                Dim text As New Text.StringBuilder()
                For i As Integer = 0 To hex.Length - 2 Step 2
                    ' Each hex pair becomes one character with that code, e.g. "FF" becomes
                    ' U+00FF, so a character's index in the result is the byte's offset on the
                    ' card, as the tests' Substring calls need.
                    text.Append(ChrW(Convert.ToInt32(hex.Substring(i, 2), 16)))
                Next
                Return text.ToString()
            End If
        Next
        ' A file with no MEMORY line reads as empty.
        Return ""
    End Function

    Public Sub RemoveCard(reader As String)
        ' Deleting the file is taking the card out of the reader.
        File.Delete(Path.Combine(Cards, reader + ".card"))
    End Sub
End Module

' The page's {nome: ..., valore: ...} object.
Public Class Impostazioni
    ''' <summary>
    ''' saveImpostazioni gets this object; the test gives nome and valore as lists split at "|".
    ''' </summary>
    Public nome As String
    Public valore As String
End Class

<TestFixture()>
Public Class SetupAndSettingsTests

    <Test()>
    Public Sub FirstRunWritesTheSetupAndTheDatabaseFolderThenGetDatabasePathAnswersThePage()
        Dim w As QuaroTia.Form1 = Window()
        ' Without config.txt, getDatabasePath acts as on a first run.
        File.Delete(Path.Combine(Setup, "config.txt"))
        Dim from As Integer = Seen()
        w.getDatabasePath()

        Dim config As String = Path.Combine(Setup, "config.txt")
        Dim archivi As String = Windows.Forms.Application.StartupPath + "\archivi"
        Assert.AreEqual("1", QuaroTia.functions.ReadConfigFile("[FISRT]", config))
        Assert.AreEqual(archivi, QuaroTia.functions.ReadConfigFile("[DATABASE-PATH]", config))
        Assert.AreEqual(archivi, w.configEyesCard.dbpath)
        ' The folder is created as well as written into the config.
        Assert.IsTrue(Directory.Exists(Path.Combine(Windows.Forms.Application.StartupPath, "archivi")))
        StringAssert.Contains("script: setDatabasePath(", WaitFor("setDatabasePath", from))
    End Sub

    <Test()>
    Public Sub WriteConfigAndSaveImpostazioniStoreEachEntryOnce()
        Dim w As QuaroTia.Form1 = Window()
        Dim config As String = Path.Combine(Setup, "config.txt")
        w.writeConfig("[COLORE]", "blu")
        ' Names and values are paired in order at "|": A takes 1 and B takes 2; the next call
        ' gives A 3.
        w.saveImpostazioni(New Impostazioni With {.nome = "A|B", .valore = "1|2"})
        w.saveImpostazioni(New Impostazioni With {.nome = "A", .valore = "3"})

        Assert.AreEqual("blu", QuaroTia.functions.ReadConfigFile("[COLORE]", config))
        Assert.AreEqual("3", QuaroTia.functions.ReadConfigFile("[A]", config))
        Assert.AreEqual("2", QuaroTia.functions.ReadConfigFile("[B]", config))
        ' The second value for A replaced the line; no second line was added.
        Assert.AreEqual(1, File.ReadAllLines(config).Count(Function(l) l.StartsWith("[A]=")))
    End Sub

    <Test()>
    Public Sub AMissingTagOrFileReadsEmpty()
        ' A missing tag and a missing file both read as empty.
        Assert.AreEqual("", QuaroTia.functions.ReadConfigFile("[NESSUNO]", Path.Combine(Setup, "config.txt")))
        Assert.AreEqual("", QuaroTia.functions.ReadConfigFile("[PATH]", Path.Combine(Setup, "nessuno.txt")))
    End Sub

    <Test()>
    Public Sub TheLogPanelShownFromThePageStaysShownAfterSetup()
        Dim w As QuaroTia.Form1 = Window()
        w.showHideLogWindow(True)
        ' Hidden behind the page's back; setup shows it again because the page asked for it.
        w.PanelLog.Visible = False
        w.initQuaroTiaSetup()
        Assert.IsTrue(w.PanelLog.Visible)
        w.showHideLogWindow(False)
        w.initQuaroTiaSetup()
        Assert.IsFalse(w.PanelLog.Visible)
    End Sub

    ' The default browser gets a web page, and the shell no program in its place.
    <Test()>
    Public Sub OnlyAWebPageGoesToTheDefaultBrowser()
        ' A shell script made executable, so the test needs a Unix-like system.
        Dim program As String = Path.Combine(Cards, "programma.sh")
        File.WriteAllText(program, "#!/bin/sh" + vbLf + "touch " + program + ".ran" + vbLf)
        Process.Start("chmod", "+x " + program).WaitForExit()
        Window().openDefaultWebBrowser(program)
        Pause(1)
        ' No marker file: the script was not run.
        Assert.IsFalse(File.Exists(program + ".ran"))
    End Sub
End Class

<TestFixture()>
Public Class ConnectionTests

    ' The portal gone -> offline page and "No Connection Available"; back -> start.php.
    <Test()>
    Public Sub ThePortalGoingAndComingSwitchesOfflineAndBackOnline()
        Dim w As QuaroTia.Form1 = Window()
        Dim from As Integer = Seen()
        ' Taking the portal away; the window notices it only at its next check.
        StopPortal()
        Try
            ' Up to 15 seconds, for the window's check to come round.
            WaitFor("serveroffline.html", from, 15)
            WaitUntil(Function() w.ToolStripConnectionStatus.Text = "No Connection Available", "the offline state")
        Finally
            ' Restarted in Finally, so later tests have a portal even if a wait fails.
            StartPortal()
        End Try
        from = Seen()
        StringAssert.Contains("navigate: http://127.0.0.1:" + PortalPort.ToString() + "/start.php", WaitFor("start.php", from, 15))
        WaitUntil(Function() w.ToolStripConnectionStatus.Text = "Pronto", "the online state")
    End Sub

    ' A page that can't be loaded, or a page of the portal's host without the mark of its
    ' pages, switches offline; the next check brings the portal back.
    <Test()>
    Public Sub APageThatCantBeLoadedOrWithoutTheMarkSwitchesOfflineAndBackOnline()
        Dim w As QuaroTia.Form1 = Window()
        ' A page that can't be loaded, and the portal's app-check.htm, which comes without the
        ' mark.
        For Each page As String In {"http://127.0.0.1:9/nessuna.php", "http://127.0.0.1:" + PortalPort.ToString() + "/app-check.htm"}
            Dim from As Integer = Seen()
            w.browserNavigate(page)
            WaitFor("serveroffline.html", from)
            Assert.AreEqual("No Connection Available", w.ToolStripConnectionStatus.Text)
            ' Searches from where the offline page appeared, so an earlier start.php doesn't
            ' match.
            WaitFor("start.php", Output.ToString().IndexOf("serveroffline.html", from), 15)
            WaitUntil(Function() w.ToolStripConnectionStatus.Text = "Pronto", "the online state")
        Next
    End Sub
End Class

<TestFixture()>
Public Class CardTests
    ''' <summary>
    ''' The reader's files in the cards folder are this name with .reader and .card.
    ''' </summary>
    Private Const Reader As String = "Lettore1"
    Private Const FamilyPin As String = "5045" ' strPinEyesCard of the program, "PE"

    <SetUp()>
    Public Sub AttachReader()
        Dim w As QuaroTia.Form1 = Window()
        ' An empty .reader file is an attached reader.
        File.WriteAllText(Path.Combine(Cards, Reader + ".reader"), "")
        WaitUntil(Function() w.ToolStripCardReader.Text.StartsWith("CardReader Connected"), "the reader")
        w.setLog("ALL")
    End Sub

    <TearDown()>
    Public Sub TakeOutCard()
        ' A card left in is taken out, with a pause so the window sees it go before the login page
        ' resets the session.
        If File.Exists(Path.Combine(Cards, Reader + ".card")) Then
            RemoveCard(Reader)
            Pause(1)
        End If
        Window().InitLoginPage()
    End Sub

    <Test()>
    Public Sub DetachingAndAttachingTheReaderUpdatesTheStatusBar()
        Dim w As QuaroTia.Form1 = Window()
        ' Deleting the .reader file detaches the reader.
        File.Delete(Path.Combine(Cards, Reader + ".reader"))
        WaitUntil(Function() w.ToolStripCardReader.Text.StartsWith("NO CardReader Connected"), "the reader gone")
        File.WriteAllText(Path.Combine(Cards, Reader + ".reader"), "")
        WaitUntil(Function() w.ToolStripCardReader.Text.StartsWith("CardReader Connected"), "the reader back")
    End Sub

    ' A blank family card asks the page to initialise it; initEyesCard writes it.
    <Test()>
    Public Sub ABlankFamilyCardIsInitialisedAndThenShownWithItsOwnerAndGroup()
        Dim w As QuaroTia.Form1 = Window()
        w.initIsLogged("7")
        w.SetSoftwareCardFromPage(New With {.idgruppo = "3", .idutente = "7", .ragsoc = "Ottica Rossi"})
        Dim from As Integer = Seen()
        InsertCard(Reader, 3, FamilyPin)
        WaitFor("script: jsInitEyesCard()", from)
        ' the reader's ATR is the card's own bytes, not the whole buffer
        Dim polled As New QuaroTia.TReaderObject(Reader, IntPtr.Zero)
        Dim told As Boolean = False
        AddHandler polled.CardStateChanged, Sub() told = True
        polled.Start()
        WaitUntil(Function() told, "the card's state")
        ' Disposed before the check; the ATR read before is still asked for.
        polled.Dispose()
        Assert.AreEqual("A2 13 10 91 ", polled.ATR)

        from = Seen()
        ' The card number is written and sent as six digits: 123 becomes 000123.
        w.initEyesCard(123, 35) ' 35 points: the byte "#" in the card's content
        Dim page As String = WaitFor("check_card.php", from)
        StringAssert.Contains("tipocard=eyes&idgruppo=3&idutente=7&idcard=000123", page)
        Dim memory As String = CardMemory(Reader)
        ' The content parameter ends at the next &, # or whitespace.
        Dim contenuto As String = Text.RegularExpressions.Regex.Match(page, "&contenuto=([^&#\s]*)").Groups(1).Value
        ' What is sent is memory from offset 1 for 1020 characters, undecoded from the URL.
        Assert.AreEqual(memory.Substring(1, 1020), Net.WebUtility.UrlDecode(contenuto))
        Assert.AreEqual("FC", memory.Substring(24, 2))
        Assert.AreEqual(New String(ChrW(3), 1), memory.Substring(28, 1))
        ' Owner 7 is held as three bytes 0, 0, 7; the card number follows at offset 32.
        Assert.AreEqual(New String(ChrW(0), 2) + ChrW(7), memory.Substring(29, 3))
        Assert.AreEqual("000123", memory.Substring(32, 6))
        Assert.AreEqual("C1", memory.Substring(45, 2))

    End Sub

    ' The PIN rule: a card that doesn't take the family PIN is not read.
    <Test()>
    Public Sub AFamilyCardWithAnotherPinIsNotRead()
        Dim w As QuaroTia.Form1 = Window()
        w.initIsLogged("7")
        Dim from As Integer = Seen()
        InsertCard(Reader, 3, "FFFF")
        ' A failed PIN check is logged, and the pause leaves time for an init request that must
        ' not come.
        WaitUntil(Function() w.Memo.Text.Contains("MCardVerifyPIN Failed"), "the failed PIN check")
        Pause(1)
        Assert.IsFalse(Output.ToString().Substring(from).Contains("jsInitEyesCard"))
    End Sub

    ''' <summary>
    ''' Logs in as owner with group 3, as the card tests need for writing.
    ''' </summary>
    Private Sub LogIn(owner As String)
        Window().initIsLogged(owner)
        Window().SetSoftwareCardFromPage(New With {.idgruppo = "3", .idutente = owner, .ragsoc = "Ottica Rossi"})
    End Sub

    ' A family card initialised by the program for owner 7, group 3, card 000123.
    Private Sub InitialisedFamilyCard()
        LogIn("7")
        Dim from As Integer = Seen()
        InsertCard(Reader, 3, FamilyPin)
        WaitFor("script: jsInitEyesCard()", from)
        ' Card 123 with 50 points.
        Window().initEyesCard(123, 50)
        WaitFor("check_card.php", from)
    End Sub

    ' The points go on the card, and the card is shown again.
    <Test()>
    Public Sub UpdatingPointsWritesThemOnTheCard()
        InitialisedFamilyCard()
        Dim from As Integer = Seen()
        Window().updateCard("123", 80)
        WaitFor("check_card.php", from)
        ' The points are written as six digits at offset 50.
        Assert.AreEqual("000080", CardMemory(Reader).Substring(50, 6))
        Window().AttivaRicreaCard()
        Window().updateCard("4567", 90)
        ' After AttivaRicreaCard the card number is rewritten too, at offset 32.
        Assert.AreEqual("004567", CardMemory(Reader).Substring(32, 6))
        Assert.AreEqual("000090", CardMemory(Reader).Substring(50, 6))
    End Sub

    ' A gift card initialised by the program for owner 7, card 000900 of 100; what the page got.
    Private Function InitialisedGiftCard() As String
        LogIn("7")
        Dim from As Integer = Seen()
        InsertCard(Reader, 6, "504743") ' strPinGiftCard, "PGC"
        WaitFor("script: jsInitGiftCard()", from)
        ' Card 900 with a value of 100, written as 000900 and 000100.
        Window().initGiftCard(900, 100)
        Return WaitFor("check_card.php", from)
    End Function

    ' A gift card is initialised, then another owner may not write it.
    <Test()>
    Public Sub AGiftCardIsInitialisedAndAnotherOwnerMayNotWriteIt()
        StringAssert.Contains("tipocard=gift&idutente=7&idcard=000900", InitialisedGiftCard())
        Assert.AreEqual("GiFt", CardMemory(Reader).Substring(24, 4))

        ' Another owner logs in; the write is refused and the value at offset 28 stays 100.
        LogIn("8")
        Dim from As Integer = Seen()
        Window().updateGiftCard("000900", 80)
        WaitFor("script: showAlert(""Non hai i permessi per scrivere sulla card inserita."")", from)
        Assert.AreEqual("000100", CardMemory(Reader).Substring(28, 6))
    End Sub

    ' A blank card made an access card reads back as one, with the values given.
    <Test()>
    Public Sub ABlankCardMadeAnAccessCardIsReadAsOne()
        Dim w As QuaroTia.Form1 = Window()
        InsertCard(Reader, 6, "FFFFFF")
        ' Waits until the log's last line ends in "available", with either line ending.
        WaitUntil(Function() w.Memo.Text.EndsWith("available" + vbLf) OrElse w.Memo.Text.EndsWith("available" + vbCrLf), "the card read")
        w.CreaAccessCard("42", "Rossi & Figli", "3")
        ' Kept, taken out and put back, so the card is read fresh as an inserted card.
        Dim card As String = File.ReadAllText(Path.Combine(Cards, Reader + ".card"))
        RemoveCard(Reader)
        Pause(1)
        Dim from As Integer = Seen()
        File.WriteAllText(Path.Combine(Cards, Reader + ".card"), card)
        ' The name is form-encoded, space as + and & as %26, and is sent followed by at least one
        ' space.
        StringAssert.Contains("action=checkaccesscard&idutente=42&idgruppo=3&ragsoc=Rossi+%26+Figli+", WaitFor("check.php", from))
        Assert.AreEqual("42", w.SoftwareCard.mcIdLicenza)
        Assert.IsTrue(w.SoftwareCard.msPermessi(0).Punti)
    End Sub

    ' CambiaPin with PIN bytes 80-9F (which code page 1252 holds elsewhere than Latin-1).
    <Test()>
    Public Sub CambiaPinChangesTheCardsPin()
        Dim w As QuaroTia.Form1 = Window()
        InsertCard(Reader, 6, "504743")
        Pause(1)
        ' The old PIN must match; the card file then holds the new one.
        w.CambiaPin("504743", "80A0FF")
        StringAssert.Contains("PIN=80A0FF", File.ReadAllText(Path.Combine(Cards, Reader + ".card")))
        w.CambiaPin("80A0FF", "9C41E9")
        StringAssert.Contains("PIN=9C41E9", File.ReadAllText(Path.Combine(Cards, Reader + ".card")))
    End Sub

    ' Logged in: the gift card's reset keeps its id; then made an access card, it
    ' reads as one once out of the session.
    <Test()>
    Public Sub AResetGiftCardMadeAnAccessCardWhileLoggedInIsReadAsOne()
        InitialisedGiftCard()
        ' The reset clears the header and the value, and keeps the owner bytes and the card number
        ' from offset 35.
        Window().resettaGiftCard()
        Dim memory As String = CardMemory(Reader)
        Assert.AreEqual("--", memory.Substring(24, 2))
        Assert.AreEqual("000000", memory.Substring(28, 6))
        Assert.AreEqual(New String(ChrW(0), 2) + ChrW(7) + "000900", memory.Substring(35, 9))
        Assert.AreEqual("C1", memory.Substring(45, 2))

        Window().CreaAccessCardFromGiftCard("43", "Ottica Verdi", "5")
        Dim card As String = File.ReadAllText(Path.Combine(Cards, Reader + ".card"))
        RemoveCard(Reader)
        Pause(1)
        ' Out of the session before the card goes back in, so it is read as an access card.
        Window().InitLoginPage()
        Dim from As Integer = Seen()
        File.WriteAllText(Path.Combine(Cards, Reader + ".card"), card)
        StringAssert.Contains("action=checkaccesscard&idutente=43&idgruppo=5&ragsoc=Ottica+Verdi", WaitFor("check.php", from))
        ' The licence id, 43, comes back through the named callback.
        Window().getIdLicenza("cb")
        WaitFor("script: cb(""43"")", from)
    End Sub

    ' The reset writes the header; SetCardIdUtente rewrites the owner.
    <Test()>
    Public Sub TheResetAndTheNewOwnerAreWrittenOnTheFamilyCard()
        InitialisedFamilyCard()
        LogIn("9")
        Window().SetCardIdUtente("eyes")
        ' The owner bytes now hold the new owner 9.
        Assert.AreEqual(New String(ChrW(0), 2) + ChrW(9), CardMemory(Reader).Substring(29, 3))
        Window().resettaEyesCard()
        Assert.AreEqual("--", CardMemory(Reader).Substring(24, 2))
    End Sub

    ' The card taken out while logged in goes back to start.php, or rinnova.php.
    <Test()>
    Public Sub TakingTheCardOutGoesBackToTheStartOrTheRenewal()
        InitialisedFamilyCard()
        Dim from As Integer = Seen()
        RemoveCard(Reader)
        ' The start page, with its cloudver parameter, after the card leaves while logged in.
        WaitFor("/start.php?cloudver=", from)
        ' With the payment flag set, taking the card out goes to rinnova.php; Finally clears the
        ' flag for later tests.
        Window().initMustPay(True)
        Try
            InsertCard(Reader, 3, FamilyPin)
            Pause(1)
            from = Seen()
            RemoveCard(Reader)
            WaitFor("/rinnova.php?cloudver=", from)
        Finally
            Window().initMustPay(False)
        End Try
    End Sub

    <Test()>
    Public Sub InSilentModeAnInsertedCardIsNotRead()
        LogIn("7")
        Window().modalitaSilente(True, "ALL")
        Try
            Dim from As Integer = Seen()
            InsertCard(Reader, 3, FamilyPin)
            ' Two seconds with events running, in which no init request may come.
            Pause(2)
            StringAssert.DoesNotContain("jsInitEyesCard", Output.ToString().Substring(from))
        Finally
            Window().modalitaSilente(False, "ALL")
        End Try
    End Sub

    ' Offline, a card of this licence shows its page; of another, the alert.
    <Test()>
    Public Sub OfflineOnlyTheLicencesOwnCardsAreShown()
        Dim w As QuaroTia.Form1 = Window()
        InitialisedFamilyCard()
        Dim card As String = File.ReadAllText(Path.Combine(Cards, Reader + ".card"))
        Dim from As Integer = Seen()
        RemoveCard(Reader)
        WaitFor("/start.php?cloudver=", from)
        ' Offline, the card is checked against the licence without the portal.
        StopPortal()
        Try
            WaitUntil(Function() w.ToolStripConnectionStatus.Text = "No Connection Available", "the offline state", 15)
            from = Seen()
            File.WriteAllText(Path.Combine(Cards, Reader + ".card"), card)
            ' A card of the logged-in owner opens the offline card page with its number.
            WaitFor("archivio_card.html?idcard=000123", from)
            RemoveCard(Reader)
            Pause(1)
            ' Another owner: the same card now gets the alert.
            LogIn("8")
            from = Seen()
            File.WriteAllText(Path.Combine(Cards, Reader + ".card"), card)
            WaitFor("script: ErrorAlert(""Non è possibile visualizzare card."")", from)
        Finally
            StartPortal()
        End Try
        ' Back online before the next test.
        WaitUntil(Function() w.ToolStripConnectionStatus.Text = "Pronto", "the online state", 15)
    End Sub

    <Test()>
    Public Sub UpdatingPointsWithNoCardTellsThePage()
        Dim from As Integer = Seen()
        ' No card is in the reader: TearDown took out any card left.
        Window().updateCard("123", 5)
        WaitFor("script: showAlert(""La card non è inserita nel lettore."")", from)
    End Sub
End Class

' The program as its users start it: the page console of the browser stand-in calls it.
<TestFixture()>
Public Class StartTests

    ' Started, it answers the page's calls; closeProgram() ends it.
    <Test()>
    Public Sub ThePageCallsTheStartedProgramAndCloseProgramEndsIt()
        Window()
        ' Written again, as a test deletes config.txt.
        QuaroTia.functions.WriteConfigFile("[SERVER-CLOUD]", "http://127.0.0.1:" + PortalPort.ToString() + "/", Path.Combine(Setup, "config.txt"))
        ' The program itself in a separate process, its console input feeding the page console and
        ' its output read back.
        Dim info As New ProcessStartInfo("mono", "QuaroTia.exe") With {.WorkingDirectory = Windows.Forms.Application.StartupPath, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Dim lines As Text.StringBuilder = New Text.StringBuilder()
        Using program As Process = Process.Start(info)
            ' Lines arrive on another thread, so the buffer is locked both here and where it is
            ' read.
            AddHandler program.OutputDataReceived, Sub(sender, e)
                                                       SyncLock lines
                                                           lines.AppendLine(e.Data)
                                                       End SyncLock
                                                   End Sub
            program.BeginOutputReadLine()
            Try
                Dim seen As Func(Of String, Boolean) = Function(text)
                                                           SyncLock lines
                                                               Return lines.ToString().Contains(text)
                                                           End SyncLock
                                                       End Function
                WaitUntil(Function() seen("/login.php?cloudspace="), "the login page", 20)
                ' the page calls once it has loaded, which may wait for the window to be drawn
                WaitUntil(Function()
                              ' Both calls are sent again on each try, once a second, until the
                              ' callback shows up, as the first ones may be lost before the page
                              ' loads.
                              program.StandardInput.WriteLine("window.external.initIsLogged(""42"")")
                              program.StandardInput.WriteLine("window.external.getIdLicenza(""cb"")")
                              Pause(1)
                              Return seen("script: cb(""42"")")
                          End Function, "the page's callback", 20)
                program.StandardInput.WriteLine("window.external.closeProgram()")
                Assert.IsTrue(program.WaitForExit(10000), "the program still runs")
            Catch ex As AssertionException
                ' Keeps the wait's message up to its first ";" and puts the program's output in
                ' place of the tests' own.
                Assert.Fail(ex.Message.Split(";"c)(0) + "; the program printed: " + lines.ToString())
            Finally
                ' A program that did not end is killed, so it doesn't outlive the test.
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub
End Class
