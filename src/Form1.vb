Imports System.Data.Odbc
Imports System.Security
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports QuaroTia.PCSC


''' <summary>
''' Form1 is the main window and the object that the hosted WebBrowser page reaches through
''' ObjectForScripting, so its public methods are the page's entry points. ComVisible is needed for
''' the page's script to call them. The form reads and writes memory cards through PC/SC and MCard
''' calls and keeps their images in ContenutoCard (1020 characters) and ContenutoAccessCARD (255
''' characters). It queries a local .mdb through ODBC and switches the page's base address between
''' the cloud server and a local offline folder.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(True)> _
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Public Class Form1


    ' INIZIALIZZO LE COSTANTI PER IL DEBUG
    Public Shared debugModeType As String = "ERROR"
    ''' <summary>
    ''' Type code compared with the 4 characters at offset 24 of ContenutoAccessCARD. LeggiGiftCard,
    ''' updateGiftCard and DoCardTest all test it, so changing it makes existing gift cards read as
    ''' uninitialized.
    ''' </summary>
    Public Shared CODICE_GIFT_CARD As String = "GiFt"
    ''' <summary>
    ''' Written as 2 characters at offset 24 of ContenutoCard. LeggiFamilyCard tests only the first
    ''' character of that field (F or E), so a card written with this code is recognized by its
    ''' leading F.
    ''' </summary>
    Public Shared CODICE_EYES_CARD As String = "FC"
    ''' <summary>
    ''' Password placed in every ODBC connection string to CloudOfflineDb.mdb and in both Jet
    ''' strings given to CompactDatabase, so the compacted copy keeps the same password as the file
    ''' it replaces.
    ''' </summary>
    Public Shared DBOfflinePwd As String = "CHANGE_ME"
    Public Shared INVALID_HANDLE_VALUE As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Base for app-check.htm (the reachability test), webservice.php and the logo download.
    ''' Form1_Load replaces it with [SERVER-CLOUD] when that key is set. Page names are appended
    ''' directly, so the value must end with a slash.
    ''' </summary>
    Public Shared SERVER_CLOUD As String = "https://card.optic-portal.example/"
    ''' <summary>
    ''' Local folder that SetModalitaOffline(True) puts into SERVER_URL, so the same relative names
    ''' (start.html, serveroffline.html) resolve to files on disk. The trailing backslash lets names
    ''' be appended directly.
    ''' </summary>
    Public Shared SERVER_OFFLINE As String = System.Windows.Forms.Application.StartupPath + "\offline\"
    ''' <summary>
    ''' Value SERVER_URL takes when online. WebBrowser1_Navigated also compares its host with the
    ''' loaded page's domain to tell whether the portal answered.
    ''' </summary>
    Public Shared SERVER_CLOUD_DOMAIN As String = "https://card.optic-portal.example/"
    ''' <summary>
    ''' Base of every page navigation. It is assigned only by SetModalitaOffline, which Form1_Load
    ''' reaches through the first CallbackNetworkChange before any page is loaded.
    ''' </summary>
    Public Shared SERVER_URL As String = ""

    ''' <summary>
    ''' Sent as the cloudspace query parameter to login.php and check.php. initQuaroTiaSetup
    ''' replaces it with [SPACE-NAME] from setup\config.txt, or with NOBRAND when that key is empty.
    ''' </summary>
    Public Shared EyescCloudSpace As String = "QUAROTIA"

    ' DICHIARO CHE IN PARTENZA DEVO EFFETTUARE UN AGGIORNAMENTO OFFLINE DEL DATABASE 
    Public Shared RichiestoAggiornamentoDBOffline As Boolean = True

    ' DICHIARO CHE IN PARTENZA CI TROVIAMO IN MODALITA' ONLINE
    Public Shared ModalitaOffLine As Boolean = False

    ''' <summary>
    ''' Cleared when a navigation check or the background ping switches the application offline.
    ''' OnWork tests it together with ModalitaOffLine.
    ''' </summary>
    Public Shared primocheck As Boolean = True

    Private Shared localFamilyCard As New familyCardClass

    ''' <summary>
    ''' Replaced by an empty ConfigFile in Form1_Load and filled by initQuaroTiaSetup, which
    ''' getDatabasePath calls. Its dbpath is the folder every ODBC method and the compaction step
    ''' use for CloudOfflineDb.mdb.
    ''' </summary>
    Public configEyesCard As ConfigFile
    ''' <summary>
    ''' Identity of the logged-in user. SetSoftwareCardFromPage, initIsLogged or ReadSoftwareCard
    ''' fill it. mcProprietario and mcGruppo are encoded into cards as owner and group, and
    ''' mcIdLicenza prefixes log lines and decides which cards can be shown offline.
    ''' </summary>
    Public SoftwareCard As MasterCARD
    Public familyCard As familyCardClass

    ''' <summary>
    ''' Set by CardStateChanged. The update and owner-change methods write only when it equals
    ''' "available".
    ''' </summary>
    Public Shared sState As String ' stato card
    ''' <summary>
    ''' StopImportDB clears this flag.
    ''' </summary>
    Public Shared eseguiImportazione As Boolean

    ''' <summary>
    ''' Gates card reading in DoCardTest and every write: each update method calls ConnectCard and
    ''' DoWriteCard only when this is True, otherwise changes stay in memory.
    ''' </summary>
    Public Shared islogged As Boolean 'verifica se è loggato con webservice
    ''' <summary>
    ''' When set, removing a card sends the page to rinnova.php instead of start.php, unless the
    ''' application is offline.
    ''' </summary>
    Public Shared mustPay As Boolean 'verifica se deve rinnovare (rinnova.php)
    ''' <summary>
    ''' When set, the next card read offers initialization instead of display, gift and family
    ''' updates also rewrite the header fields, and removing a card does not navigate.
    ''' </summary>
    Public Shared ricreaCard As Boolean 'verifica se deve ricaricare la card

    ' PER IL CONTROLLO DELLA CONNESSIONE
    Private Event myNetworkAvailabilityChanged As NetworkAvailabilityChangedEventHandler

    ''' <summary>
    ''' Creates the objects the other methods assume exist: the user record, the lock, the PC/SC
    ''' wrapper, the PIN strings and the background ping worker. Form1_Load creates the lock object
    ''' again before any reader is started.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        SoftwareCard = New MasterCARD
        mCriticalSection = New Object
        mPCSCRaw = New PCSC.TPCSC

        ' PIN placeholders of the cards' PIN lengths (2 characters for the 1K card, 3 for the
        ' 256-byte card), as DBOfflinePwd has its placeholder; the blank chips keep the factory PIN.
        strPinEyesCard = "PE"
        strPinGiftCard = "PGC"
        strPinAccessCard = "PAC"
        strPinCard512 = "P52"
        ' Blank-chip PINs built from runs of Chr(255), 2 and 3 characters long. CreaAccessCard
        ' verifies the 3-character one and changes it into strPinAccessCard.
        strPinVuotoChipGrande = StrDup(2, Chr(255))
        strPinVuotoChipPiccolo = StrDup(3, Chr(255))

        ' The worker runs OnWork. Timer1_Tick and WebBrowser1_Navigating start it only when it is
        ' not busy, so at most one reachability check runs at a time.
        bkgPing = New BackgroundWorker
        AddHandler bkgPing.DoWork, AddressOf OnWork
    End Sub

    Public Function writeConfig(ByVal Variabile As String, ByVal Valore As String)


        ' Writes a single key into setup\config.txt for the page; initQuaroTiaSetup and the other
        ' readers of that file see it on their next read.
        functions.WriteConfigFile(Variabile, Valore, Application.StartupPath + "\setup\config.txt")

    End Function

    ' INIZIALIZZO EYESCARD
    Public Sub initQuaroTiaSetup()

        ' Builds configEyesCard from setup\config.txt. On the first run it seeds the keys, copies
        ' .mdb archives from a legacy configuration and may rewrite c:\bsmart.conf. Errors are
        ' only logged, so a failure before the assignment below leaves configEyesCard as it was.
        Try
            LogMessage("initQuaroTiaSetup", Color.Pink, True, True)

            Dim esito As String

            ' Creating the file with [FISRT]=0 makes the read below return "0", which selects the
            ' first-run branch. The key is spelled as the existing files store it.
            If Not (System.IO.File.Exists(Application.StartupPath + "\setup\config.txt")) Then
                functions.WriteConfigFile("[FISRT]", "0", Application.StartupPath + "\setup\config.txt")
            End If

            ' Defaults used when no legacy configuration is found. dbpath and path are read again
            ' from config.txt after the first-run branch anyway.
            Dim tempConfig As New ConfigFile

            tempConfig.path = ""
            tempConfig.dbpath = ""
            tempConfig.dbArchivioExists = False
            tempConfig.dbBsmartExists = False
            tempConfig.contactid = 0
            tempConfig.panellog = False

            Dim panellog As String

            ' esito keeps the value from before the first-run branch writes "1". The
            ' c:\bsmart.conf step further down tests this same value, so that step also runs on
            ' the first run only.
            esito = functions.ReadConfigFile("[FISRT]", Application.StartupPath + "\setup\config.txt")


            ' The "1" marker is written before any migration step, so a failure inside this branch
            ' does not repeat the first-run work on the next start.
            If (esito <> "1") Then
                ' prima configurazione
                functions.WriteConfigFile("[FISRT]", "1", Application.StartupPath + "\setup\config.txt")

                ' The same two keys go into setup\bsmart.conf as well as into config.txt below.
                functions.WriteConfigFile("[DATABASE-PATH]", Application.StartupPath + "\archivi", Application.StartupPath + "\setup\bsmart.conf")
                functions.WriteConfigFile("[PATH]", Application.StartupPath, Application.StartupPath + "\setup\bsmart.conf")

                If Not (IO.Directory.Exists(Application.StartupPath + "\archivi")) Then
                    LogMessage("initQuaroTiaSetup - creo cartella \archivi", Color.Black, True, False)
                    System.IO.Directory.CreateDirectory(Application.StartupPath + "\archivi")
                End If

                functions.WriteConfigFile("[DATABASE-PATH]", Application.StartupPath + "\archivi", Application.StartupPath + "\setup\config.txt")
                functions.WriteConfigFile("[PATH]", Application.StartupPath, Application.StartupPath + "\setup\config.txt")
                functions.WriteConfigFile("[PANEL-LOG]", False, Application.StartupPath + "\setup\config.txt")
                functions.WriteConfigFile("[SPACE-NAME]", EyescCloudSpace, Application.StartupPath + "\setup\config.txt")


                ' in caso di aggiornamento, sposto gli archivi dalla cartella c:\eyescard\*.mdb o c:\eyescard\archivi\*.mdb
                If IO.File.Exists("c:\eyescard\eyescard.conf") Then
                    ' legge il file c:\eyescard\eyescard.conf

                    LogMessage("initQuaroTiaSetup - leggo c:\eyescard\eyescard.conf", Color.Black, True, False)

                    ' ReadConfiguration replaces tempConfig entirely, and its dbpath becomes the
                    ' source folder of the archives copied below.
                    tempConfig = functions.ReadConfiguration("c:\eyescard\eyescard.conf")

                    ' sposta gli archivi in \archivi
                    LogMessage("initQuaroTiaSetup - sposto i database sotto \archivi", Color.Black, True, False)

                    ' An archive found in the legacy folder replaces any existing copy.
                    ' File.Delete does not throw when the target is missing, and Copy runs with
                    ' overwrite False only after the delete has cleared the name.
                    If IO.File.Exists(tempConfig.dbpath + "\archivio.mdb") Then
                        IO.File.Delete(Application.StartupPath + "\archivi\archivio.mdb")
                        If Not (IO.File.Exists(Application.StartupPath + "\archivi\archivio.mdb")) Then
                            IO.File.Copy(tempConfig.dbpath + "\archivio.mdb", Application.StartupPath + "\archivi\archivio.mdb", False)
                        End If

                    End If

                    If IO.File.Exists(tempConfig.dbpath + "\software2bsmart.mdb") Then
                        IO.File.Delete(Application.StartupPath + "\archivi\software2bsmart.mdb")
                        If Not (IO.File.Exists(Application.StartupPath + "\archivi\software2bsmart.mdb")) Then
                            IO.File.Copy(tempConfig.dbpath + "\software2bsmart.mdb", Application.StartupPath + "\archivi\software2bsmart.mdb", False)
                        End If
                    End If

                End If


            End If

            ' The values are read back from config.txt on every run, so a first run and later runs
            ' end in the same state. A path written to config.txt by the bsmart.conf step below is
            ' picked up only on the next call.
            tempConfig.dbpath = functions.ReadConfigFile("[DATABASE-PATH]", Application.StartupPath + "\setup\config.txt")
            tempConfig.path = functions.ReadConfigFile("[PATH]", Application.StartupPath + "\setup\config.txt")
            panellog = functions.ReadConfigFile("[PANEL-LOG]", Application.StartupPath + "\setup\config.txt")

            tempConfig.panellog = False
            ' The comparison ignores case. showHideLogWindow stores a Boolean, which is written as
            ' "True" or "False".
            If (LCase(panellog) = "true") Then tempConfig.panellog = True

            ' CONTROLLO SE ESISTE IL NOME DELLO SPAZIO
            EyescCloudSpace = functions.ReadConfigFile("[SPACE-NAME]", Application.StartupPath + "\setup\config.txt")
            If (EyescCloudSpace = "") Then
                EyescCloudSpace = "NOBRAND"
                functions.WriteConfigFile("[SPACE-NAME]", "NOBRAND", Application.StartupPath + "\setup\config.txt")
            End If

            ' dbArchivioExists depends on archivio.mdb in the configured folder, while
            ' dbBsmartExists stays False.
            tempConfig.dbArchivioExists = IO.File.Exists(tempConfig.dbpath + "\archivio.mdb")
            Me.PanelLog.Visible = tempConfig.panellog

            ' From here on the ODBC methods and the compaction step use this configuration's
            ' dbpath.
            configEyesCard = tempConfig

            ' QUI SE CI SONO DA GESTIRE LA TABELLA CONTATORE E LE IMPOSTAZIONI DI EYESCARD SI PUO' PROVVEDERE
            Try
                ' controlla se è possibile accedere al file di configurazione di bsmart - serve a capire con quale database si lavora

                ' controlla il percorso del database di bsmart

                ' nel caso in cui non si tratti di un aggiornamento da bsmart alla card, effettuo il controllo
                If (esito <> "1") Then
                    If IO.File.Exists("c:\bsmart.conf") Then
                        Dim pathBsmart As String = functions.ReadConfigFile("[DATABASE-PATH]", "c:\bsmart.conf")
                        ' The first character of the configured path is taken as its drive. For
                        ' "D:\dati" it is "d" and for "\\server\archivi" it is "\", and any value
                        ' other than "c" counts as a network or other location. An empty path
                        ' throws here and is handled by the inner catch.
                        Dim isOnServe As String = pathBsmart.Substring(0, 1).ToLower()
                        If (isOnServe <> "c") Then
                            ' navigo su server in locale o server in rete, salvo il percorso di archivi
                            functions.WriteConfigFile("[DATABASE-PATH]", pathBsmart, Application.StartupPath + "\setup\config.txt")

                            ' avviso solo se non ho già avvisato
                            Dim giafatte As String = functions.ReadConfigFile("[ALERT-RETE]", Application.StartupPath + "\setup\config.txt")

                            ' [ALERT-RETE] makes the network-archive message appear once, even
                            ' across later first runs.
                            If (giafatte <> "1") Then
                                functions.WriteConfigFile("[ALERT-RETE]", "1", Application.StartupPath + "\setup\config.txt")
                                MsgBox("E' possibile che si stiano utilizzando gli archivi in rete, si prega di contattare l'assistenza per assicurarsi che il software sia configurato correttamente, grazie.")
                            End If

                        Else
                            ' scrive C:\... negli archiv nello stesso percorso del software
                            functions.WriteConfigFile("[DATABASE-PATH]", Application.StartupPath + "\archivi", "c:\bsmart.conf")
                            ' scrive C:\... negli archiv nello stesso percorso del software
                            functions.WriteConfigFile("[PATH]", Application.StartupPath + "\archivi", "c:\bsmart.conf")
                        End If
                    End If
                End If
            Catch ex As Exception
                ' This inner catch keeps a c:\bsmart.conf failure from reaching the outer handler;
                ' configEyesCard has already been assigned at this point.
                LogMessage("non riesco ad accedere a c:\bsmart.conf: " + ex.Message, Color.Red, True, False)
            End Try

        Catch ex As Exception
            LogMessage("ERROR (initQuaroTiaSetup): " + ex.Message, Color.Red, True, False)
        End Try

    End Sub


    Public Sub showHideLogWindow(ByVal Val As Boolean)

        Try
            LogMessage("showHideLogWindow", Color.Pink, True, True)
            ' Persisting the value lets initQuaroTiaSetup restore the panel's visibility on the
            ' next start.
            Me.PanelLog.Visible = Val
            functions.WriteConfigFile("[PANEL-LOG]", Val, Application.StartupPath + "\setup\config.txt")

        Catch ex As Exception
            LogMessage("showHideLogWindow : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' QUESTA FUNZIONE VIENE CHIAMATA DAL CONTRO DOCUMENTO PER RECUPERARE UNA SERIE DI VALORI PER EFFETTUARE UN UPDATE
    Public Sub GetFromOfflineDB(ByVal query As String, ByVal callBack As String)

        ' The page supplies both the SQL text and the name of its JavaScript callback. Each row
        ' becomes a JSON-like string and goes to the callback in its own InvokeScript call. No
        ' closing call follows the last row, unlike ReadOfflineDB.
        Try

            LogMessage("GetFromOfflineDB", Color.Pink, True, True)

            ' preparo il database, in sola lettura: la pagina legge e non cambia i dati
            Dim OdbcConn As String = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + configEyesCard.dbpath + "\CloudOfflineDb.mdb;Uid=Admin;Pwd=" + DBOfflinePwd + ";ReadOnly=1;"

            LogMessage("GetFromOfflineDB : sql > " + query, Color.Black, True, False)

            Using connection As New OdbcConnection(OdbcConn)

                Dim command As OdbcCommand = New OdbcCommand(query, connection)

                Try

                    connection.Open()

                    ' KeyInfo asks the reader for key information, and GetSchemaTable then lists
                    ' the result's columns in order. Their ColumnName values become the JSON keys.
                    Dim dr As OdbcDataReader = command.ExecuteReader(CommandBehavior.KeyInfo)

                    ' costruisce la colonna

                    Dim schemaTable As DataTable = dr.GetSchemaTable()

                    While dr.Read()
                        ' A row that fails is logged and skipped, and the loop goes on with the
                        ' next row.
                        Try

                            ' For columns id and nome holding 7 and "Rossi", the row becomes
                            ' {"id":"7","nome":"Rossi"," ":" "}. The final dummy pair follows the
                            ' comma left by the last column, so the string stays a closed object.
                            Dim js As String = "{"

                            For Each row As DataRow In schemaTable.Rows
                                js += """" + row("ColumnName") + """:""" + dr.Item(row("ColumnName")).ToString.Trim.Replace("'", "'") + ""","
                            Next

                            js += """ "":"" ""}"

                            LogMessage(callBack + " : " + js, Color.Green, True, False)
                            ' InvokeScript needs a loaded document that defines the callback; a
                            ' missing document throws and lands in the per-row catch.
                            WebBrowser1.Document.InvokeScript(callBack, New Object() {js})

                        Catch ex As Exception
                            LogMessage("GetFromOfflineDB error : " + "dataReader : " + ex.Message, Color.Red, True, False)
                        End Try

                    End While
                    dr.Close()

                Catch ex As Exception
                    ' Failures to open the database or run the query are logged here, so nothing
                    ' reaches the page in that case.
                    LogMessage("connection : " + ex.Message, Color.Red, True, False)
                End Try

            End Using

        Catch ex As Exception
            LogMessage("GetFromOfflineDB : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Public Sub ReadOfflineDB(ByVal qtype As String, ByVal id As String)

        ' qtype picks one of the fixed queries, and only the "giftcard/log" and "card/det" queries
        ' take the id. Rows go to the page's rigaTabella function one at a time, then
        ' AttivaTabella is called once. AttivaTabella also runs when no row matched, so the page
        ' can still build its empty table.
        Try
            LogMessage("ReadOfflineDB", Color.Pink, True, True)

            Dim OdbcConn As String = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + configEyesCard.dbpath + "\CloudOfflineDb.mdb;Uid=Admin;Pwd=" + DBOfflinePwd + ";"
            Dim query As String = ""
            Dim usaParametroId As Boolean = False

            Select Case qtype
                Case "archivio/all"
                    query = "SELECT t1.id, t1.id AS ids , (t1.nome) as nome, (t1.cognome) as cognome, Format(t1.data_nascita, 'dd/mm/yyyy') as dataformattata, t1.citta as citta, t1.cap FROM mms_slampdesk_anagrafiche t1 "
                Case "giftcard/all"
                    query = "SELECT t1.id, t1.idcard, Format(t1.data_emissione, 'dd/mm/yyyy hh:nn:ss') as data_emissione, t2.nome & ' ' & t2.cognome as anagrafica, t2.id as idanag, t1.valore, t1.note FROM mms_slampdesk_gift_card as t1 left join mms_slampdesk_anagrafiche as t2 on t1.idanagrafica=t2.id  "
                Case "giftcard/log"
                    ' The ? is a positional ODBC placeholder filled by the single parameter added
                    ' below, so the parameter's name has no effect.
                    query = "SELECT id, Format(data, 'dd/mm/yyyy hh:nn:ss') as data, operazione_desc, operazione_valore, residuo FROM  mms_slampdesk_gift_card_logs  WHERE idcard=? ORDER BY data DESC"
                    usaParametroId = True
                Case "familycard/all"
                    query = "SELECT t1.id, t1.idcard, t1.punti FROM mms_slampdesk_card as t1 "
                Case "card/det"
                    query = "SELECT t2.id, t2.nome, t2.cognome, Format(t2.data_nascita, 'dd/mm/yyyy') as dataformattata FROM (card2anagrafiche AS t1 LEFT JOIN mms_slampdesk_anagrafiche AS t2 ON t1.idanagrafica = t2.id) INNER JOIN mms_slampdesk_card AS t3 ON t1.idcard = t3.id WHERE t3.idcard=? "
                    usaParametroId = True
                Case Else
                    ' An unknown qtype falls back to a query on a table named tables.
                    query = "select * from tables"
            End Select

            LogMessage("ReadOfflineDB [" + qtype + "] : sql > " + query, Color.Black, True, False)

            Using connection As New OdbcConnection(OdbcConn)

                Dim command As OdbcCommand = New OdbcCommand(query, connection)
                ' Nothing becomes an empty string, so the placeholder still receives a value and
                ' the query matches no card instead of failing on a missing parameter.
                If usaParametroId Then command.Parameters.AddWithValue("idcard", If(id, ""))

                Try

                    connection.Open()

                    Dim dr As OdbcDataReader = command.ExecuteReader(CommandBehavior.KeyInfo)

                    ' costruisce la colonna

                    Dim schemaTable As DataTable = dr.GetSchemaTable()

                    While dr.Read()
                        Try

                            ' Rows whose first column is empty after trimming are not sent to the
                            ' page.
                            If (Trim(dr(0)) <> "") Then
                                Dim js As String = "{"

                                For Each row As DataRow In schemaTable.Rows
                                    js += """" + row("ColumnName") + """:""" + dr.Item(row("ColumnName")).ToString.Trim.Replace("'", "'") + ""","
                                Next

                                js += """ "":"" ""}"

                                LogMessage("Riga : " + js, Color.Green, True, False)
                                WebBrowser1.Document.InvokeScript("rigaTabella", New Object() {js})
                            End If

                        Catch ex As Exception
                            LogMessage("dataReader : " + ex.Message, Color.Red, True, False)
                        End Try

                    End While
                    dr.Close()

                    ' ATTIVA TABELLA
                    LogMessage("AttivaTabella : ", Color.Green, True, False)
                    ' The page is told the rows are complete only after the reader has been
                    ' closed. If the open or the query fails, the catch below skips this call.
                    WebBrowser1.Document.InvokeScript("AttivaTabella", New Object() {})

                Catch ex As Exception
                    LogMessage("connection : " + ex.Message, Color.Red, True, False)
                End Try

            End Using

        Catch ex As Exception
            LogMessage("ReadOfflineDB : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Public Sub DownloadFileContent()

        Dim myWebClient As New System.Net.WebClient
        Dim remoteUri As String = SERVER_CLOUD + "images/LogoOXO.png"
        ' DownloadFileAsync returns at once and no completion handler is attached, so the caller
        ' cannot tell when, or whether, c:\LogoOXO.png was written.
        myWebClient.DownloadFileAsync(New Uri(remoteUri), "c:\LogoOXO.png")

    End Sub
    Public Sub saveImpostazioni(ByVal Val)

        ' Val is a late-bound script object whose nome and valore hold "|"-separated lists paired
        ' by position. nome "A|B" with valore "1|2" writes [A]=1 and [B]=2. When valore has fewer
        ' items, the keys before the missing one are already saved when the index error is logged.
        Try

            LogMessage("saveImpostazioni", Color.Pink, True, True)

            Dim nomi = Val.nome.Split("|")
            Dim valori = Val.valore.Split("|")

            Dim nome As String

            Dim i As Integer = 0
            For Each nome In nomi
                functions.WriteConfigFile("[" + nome + "]", valori(i), Application.StartupPath + "\setup\config.txt")
                i = i + 1
            Next

        Catch ex As Exception
            LogMessage("saveImpostazioni : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' ----------------------------------------------------------------------------+
    ' -------------------------  END GESTIONE CONFIGURAZIONE     ------------------+
    ' ----------------------------------------------------------------------------+



    Public Sub getIdLicenza(ByVal beckFunction As String)
        ' Hands the licence id to the page through the callback the page names.
        WebBrowser1.Document.InvokeScript(beckFunction, New Object() {SoftwareCard.mcIdLicenza})
    End Sub
    Public Sub openTeamViewer()
        Try
            LogMessage("openTeamViewer", Color.Pink, True, True)
            LogMessage(Application.StartupPath + "\tv.exe", Color.Black, True, False)
            ' Starts tv.exe from the program folder. A failure is shown to the page through
            ' ErrorAlert as well as logged.
            Process.Start(Application.StartupPath + "\tv.exe")
        Catch ex As Exception
            WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {ex.Message})
            LogMessage("openTeamViewer : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub
    Public Sub openApplication(ByVal app As String, ByVal path As String)

        Try
            LogMessage("openApplication", Color.Pink, True, True)

            ' path and app are joined without a separator, so path must end with a backslash.
            ' StartupPath has none, so with an empty path app has to start with one.
            If (path = "") Then path = Application.StartupPath

            LogMessage("lancio app  : " + path + " " + app, Color.Black, True, False)
            Process.Start(path + app)

        Catch ex As Exception
            WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {ex.Message})
            LogMessage("openApplication : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Public Sub closeProgram()
        Application.Exit()
    End Sub
    Public Sub setLog(ByVal errorMode As String)
        LogMessage("setLog : " + errorMode, Color.Pink, True, True)
        ' debugModeType controls LogMessage: "ALL" shows every message, "ERROR" shows only red
        ' ones, and any other value shows nothing. Red messages are still posted to the server
        ' while online.
        debugModeType = errorMode

        ' debugModeType = [ERROR|ALL|""]
        If debugModeType = "ALL" Then
            WebBrowser1.IsWebBrowserContextMenuEnabled = True
            WebBrowser1.ScriptErrorsSuppressed = False
        Else
            WebBrowser1.IsWebBrowserContextMenuEnabled = False
            WebBrowser1.ScriptErrorsSuppressed = True
        End If

    End Sub

    Public Sub openDefaultWebBrowser(ByVal page As String)
        LogMessage("openDefaultWebBrowser : " + page, Color.Pink, True, True)
        ' only a web page, not a file or a program the shell would start
        If page.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Or page.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Process.Start(page)
    End Sub

    ''' <summary>
    ''' Read by CardStateChanged when a card is removed, to choose rinnova.php over start.php.
    ''' </summary>
    Public Sub initMustPay(ByVal val As Boolean)
        LogMessage("initMustPay : " + CStr(val), Color.Pink, True, True)
        mustPay = val
    End Sub

    'QUESTA FUNZIONE VIENE CHIAMATA DAL LOGIN PER DICHIARARE LO STATO LOGGATO DELL'OTTICO
    Public Sub initIsLogged(ByVal idutente As String)
        LogMessage("initIsLogged : " + idutente, Color.Pink, True, True)

        ' Clearing ricreaCard here ends any pending initialization. The id becomes the licence id
        ' that prefixes log lines and decides which cards can be shown offline.
        islogged = True
        ricreaCard = False
        Me.SoftwareCard.mcIdLicenza = idutente

    End Sub

    'QUESTA FUNZIONE VIENE CHIAMATA DAL LOGIN PER DICHIARARE LO STATO NON LOGGATO DELL'OTTICO
    Public Sub InitLoginPage()
        LogMessage("InitLoginPage ", Color.Pink, True, True)
        ' With islogged False, DoCardTest skips family cards and treats a 255-byte card as an
        ' access card.
        islogged = False
    End Sub

    'QUESTA FUNZIONE VIENE RICHIAMATA QUANDO SONO IN INPUT CARD, INQUESTO CASO LA CARD NON VIENE LETTA MA INIZIALIZZATA 
    Public Sub AttivaRicreaCard()
        LogMessage("AttivaRicreaCard ", Color.Pink, True, True)
        ' Makes the next card read or update take the initialization path; the update and read
        ' methods clear it again.
        ricreaCard = True
    End Sub

    Public Sub updateGiftCard(ByVal card As String, ByVal valore As Double)

        ' Rewrites the gift card's value field with valore, which replaces the old value rather
        ' than adding to it. The update works from ContenutoAccessCARD as read at insertion, and
        ' requires sState "available". The card is written only while a user is logged in.
        Try
            LogMessage("updateGiftCard ", Color.Pink, True, True)

            Dim newValoreGift As String

            If sState = "available" Then

                ' Gift layout used throughout: the type code is 4 characters at offset 24, the
                ' value 6 digits at 28, the compressed owner 3 characters at 35, the card id 6
                ' digits at 38 and the layout marker "C1" at 45.
                Dim gcode As String = LeggiDatiFromMemory(38, 6, ContenutoAccessCARD)
                Dim gcardcod As String = LeggiDatiFromMemory(45, 2, ContenutoAccessCARD)

                ' The value is written as 6 zero-padded digits, so 25 becomes "000025".
                newValoreGift = String.Format("{0:000000}", valore) ' valore da aggiungere sulla giftcard

                Dim code As String = LeggiDatiFromMemory(24, 4, ContenutoAccessCARD)
                Dim cidutente As String = LeggiDatiFromMemory(35, 3, ContenutoAccessCARD)
                ' idutente is the owner stored on the card. cidutente is then re-encoded from the
                ' current user, for use only when ricreaCard asks for the owner to be restamped.
                Dim idutente As Double = CampoNumeroDeCodificato(DeComprimiCampo(cidutente, 3), 1, 999999, 1)
                cidutente = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)


                LogMessage("iutente: " + idutente.ToString() + "-" + cidutente, Color.Blue, True, False)
                LogMessage("code: " + gcardcod, Color.Blue, True, False)
                LogMessage("newvalore: " + newValoreGift, Color.Blue, True, False)
                LogMessage("icard: " + card, Color.Blue, True, False)

                ' The write goes ahead when the card already carries this card id, or when its
                ' type code is not yet the gift code. A different, already initialized gift card
                ' ends in the "already initialized" alert.
                If (gcode = card.ToString Or code <> CODICE_GIFT_CARD) Then

                    ' The owner decoded from the card is compared as text with the current user's
                    ' owner id. Any difference blocks the write and tells the page.
                    If (SoftwareCard.mcProprietario <> idutente.ToString) Then
                        LogMessage("Accesscard già inizializzata da altra utenza", Color.Black, True, False)
                        WebBrowser1.Document.InvokeScript("showAlert", New Object() {"Non hai i permessi per scrivere sulla card inserita."})
                    Else

                        ' Each ScriviDatiToMemory call returns the changed image, so the result
                        ' has to be stored back before the next call.
                        ContenutoAccessCARD = ScriviDatiToMemory(28, 6, newValoreGift, ContenutoAccessCARD)
                        ContenutoAccessCARD = ScriviDatiToMemory(38, 6, card, ContenutoAccessCARD)
                        ContenutoAccessCARD = ScriviDatiToMemory(45, 2, "C1", ContenutoAccessCARD)

                        ' On a card being initialized, the type code and the current user's owner
                        ' are stamped too, and the request is then consumed.
                        If (ricreaCard = True) Then
                            ContenutoAccessCARD = ScriviDatiToMemory(24, 4, CODICE_GIFT_CARD, ContenutoAccessCARD)
                            ContenutoAccessCARD = ScriviDatiToMemory(35, 3, cidutente, ContenutoAccessCARD)
                            ricreaCard = False
                        End If

                        If islogged = True Then
                            ' ConnectCard opens a fresh MCard session, because DoCardTest
                            ' disconnected and shut the reader down after the card was read.
                            ConnectCard()
                            ' 255 selects the 3-character PIN length in DoWriteCard; the written
                            ' card is then read back into ContenutoAccessCARD.
                            DoWriteCard(ContenutoAccessCARD, 255, strPinGiftCard)
                        End If
                    End If

                Else

                    '__________________EMISSIONE NEW GIFTCARD - blocco
                    LogMessage("Accesscard già inizializzata", Color.Green, True, False)
                    WebBrowser1.Document.InvokeScript("showAlert", New Object() {"Accesscard già inizializzata"})
                    ' Clearing ricreaCard here keeps the refused initialization from carrying over
                    ' to the next card.
                    ricreaCard = False

                End If

            Else

                LogMessage("card non inserita", Color.Black, True, False)
                WebBrowser1.Document.InvokeScript("showAlert", New Object() {"La card non è inserita nel lettore."})

            End If


        Catch ex As Exception
            LogMessage("updateGiftCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Public Sub updateCard(ByVal idCard As String, ByVal valore As Double)
        ' Writes the points field of the 1020-byte card: 6 zero-padded digits at offset 50. With
        ' ricreaCard set it first writes the full header: type code at 24, group at 28, owner at
        ' 29, card id at 32 and "C1" at 45. After a write the card is shown again through
        ' LeggiFamilyCard.
        Try
            LogMessage("updateCard ", Color.Pink, True, True)

            Dim newValorePunti As String
            Dim nuovoidutente As String
            Dim cgruppo As String
            Dim cidcard As String

            If sState = "available" Then
                newValorePunti = String.Format("{0:000000}", valore)
                LogMessage("UpdateCard :" + ricreaCard.ToString(), Color.Green, True, False)
                If (ricreaCard = True) Then

                    ContenutoCard = ScriviDatiToMemory(24, 2, CODICE_EYES_CARD, ContenutoCard)

                    nuovoidutente = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)
                    cgruppo = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcGruppo, 1, 255, 1), 1)
                    ' A non-numeric idCard makes CDbl throw, which is logged by the catch with
                    ' nothing written. "42" becomes "000042".
                    cidcard = String.Format("{0:000000}", CDbl(idCard))


                    ContenutoCard = ScriviDatiToMemory(28, 1, cgruppo, ContenutoCard)
                    ContenutoCard = ScriviDatiToMemory(29, 3, nuovoidutente, ContenutoCard)
                    ContenutoCard = ScriviDatiToMemory(32, 6, cidcard, ContenutoCard)
                    ContenutoCard = ScriviDatiToMemory(45, 2, "C1", ContenutoCard)

                    ContenutoCard = ScriviDatiToMemory(50, 6, newValorePunti, ContenutoCard)

                    If islogged = True Then
                        ConnectCard()
                        DoWriteCard(ContenutoCard, 1020, strPinEyesCard)
                        LeggiFamilyCard()
                    End If
                    ' The request is consumed even when no user is logged in and nothing was
                    ' written to the card.
                    ricreaCard = False
                Else

                    ContenutoCard = ScriviDatiToMemory(50, 6, newValorePunti, ContenutoCard)

                    If islogged = True Then
                        ConnectCard()
                        DoWriteCard(ContenutoCard, 1020, strPinEyesCard)
                        LeggiFamilyCard()
                    End If

                End If
            Else

                LogMessage("card non inserita", Color.Black, True, False)
                WebBrowser1.Document.InvokeScript("showAlert", New Object() {"La card non è inserita nel lettore."})

            End If
        Catch ex As Exception
            LogMessage("updateCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub
    Public Sub updateOffline()

        LogMessage("updateOffline ", Color.Pink, True, True)
        ' TimerUpdateOffline_Tick notices the flag on its next tick and starts
        ' RequestUpdateDBOffline on a separate thread.
        RichiestoAggiornamentoDBOffline = True

    End Sub
    Public Sub setOfflineState(ByVal state As Boolean)
        LogMessage("setOfflineState ", Color.Pink, True, True)
        ' Only the flag changes here. SERVER_URL and the status bar stay as they are, unlike with
        ' SetModalitaOffline.
        ModalitaOffLine = state

    End Sub

    Public Sub azzeraSoftwareCard()
        LogMessage("azzeraSoftwareCard ", Color.Pink, True, True)

        LogMessage("azzero contenuto access card in memory position", Color.Black, True, False)
        ' With 255 spaces, every field read from the image is blank and the type code no longer
        ' matches the gift code.
        ContenutoAccessCARD = Space(255)

    End Sub

    Public Sub browserNavigate(ByVal url As String)
        LogMessage("browserNavigate ", Color.Pink, True, True)
        WebBrowser1.Navigate(url)
    End Sub

    Public Sub BackFromDocument(ByVal retvalue As String)
        LogMessage("BackFromDocument ", Color.Pink, True, True)
        ' The value from the page is only logged.
        LogMessage(retvalue, Color.Green, True, False)

        ' qui devo ricevere la risposta da javascript
    End Sub

    Public Sub InnerDataSet(ByVal mode As String, Optional ByVal sql As String = "")
        LogMessage("InnerDataSet ", Color.Pink, True, True)
        ' The work is done by functions.ReadSoftware2Bsmart on the configured database folder.
        functions.ReadSoftware2Bsmart(configEyesCard.dbpath, mode, sql)

    End Sub


    Public Sub getDatabasePath()

        LogMessage("getDatabasePath ", Color.Pink, True, True)

        ' Each call re-runs the whole setup, including the first-run checks, before the
        ' configuration object is passed to the page's setDatabasePath.
        initQuaroTiaSetup()

        LogMessage("chiamo javascript: setDatabasePath (" + configEyesCard.ToString() + ")", Color.Black, True, False)
        WebBrowser1.Document.InvokeScript("setDatabasePath", New Object() {configEyesCard})

    End Sub
    Public Sub BackToHome(ByVal fromFunction As String)

        LogMessage("BackToHome ", Color.Pink, True, True)
        LogMessage("chiamo javascript: BackToHome (" + fromFunction + ")", Color.Black, True, False)
        WebBrowser1.Document.InvokeScript("BackToHome", New Object() {})

    End Sub


    ' QUI FACCIO IMPORTARE IL DATABASE ESTERNO
    Public Async Function StartImportDB() As Task

        ' Task.Run only moves the call to a pool thread, which Invoke then sends back to the
        ' window's thread. The Await completes once StartImport has returned there.
        LogMessage("StartImportDB ", Color.Pink, True, True)
        ' the import sends its rows to this window's page, so it runs on the window's thread
        Await Task.Run(Sub() Invoke(New MethodInvoker(AddressOf StartImport)))

    End Function

    Public Sub StopImportDB()
        LogMessage("StopImportDB ", Color.Pink, True, True)
        ' Only the flag is cleared here; no running work is interrupted by this method.
        eseguiImportazione = False
    End Sub

    Public Sub setIsLogged()
        LogMessage("setIsLogged ", Color.Pink, True, True)
        ' Unlike initIsLogged, this leaves ricreaCard and the licence id untouched.
        islogged = True
    End Sub

    ' SERVE A GESTIRE IL CAMBIO DI CONNESSIONE 
    Private Sub CallbackNetworkChange(ByVal sender As Object, ByVal e As NetworkAvailabilityEventArgs)
        ' NetworkChange raises it on another thread: the status bar and the browser on the window's thread
        If InvokeRequired Then
            ' BeginInvoke re-enters this handler on the window's thread and returns at once, so
            ' the system's notifying thread is not held.
            BeginInvoke(New NetworkAvailabilityChangedEventHandler(AddressOf CallbackNetworkChange), sender, e)
            Exit Sub
        End If

        Try

            LogMessage("CallbackNetworkChange ", Color.Pink, True, True)

            LogMessage("params : " + e.IsAvailable.ToString(), Color.Black, True, False)

            ' Online: SERVER_URL is set first, then the login page is loaded with the space name,
            ' the program version and a fresh GUID, so each address is new to the browser's cache.
            ' The logged address carries a second GUID and differs from the one loaded.
            If (e.IsAvailable) Then
                SetModalitaOffline(False)

                Dim link As String = SERVER_URL + "login.php"
                Me.WebBrowser1.Navigate(link + "?cloudspace=" + EyescCloudSpace + "&cloudver=" + Application.ProductVersion + "&refreshToken=" + System.Guid.NewGuid.ToString())
                Me.LogMessage(link + "?cloudspace=" + EyescCloudSpace + "&cloudver=" + Application.ProductVersion + "&refreshToken=" + System.Guid.NewGuid.ToString(), Color.Black, True, False)
            Else
                ' Offline: SERVER_URL now points at the local folder, so serveroffline.html is
                ' loaded from disk.
                SetModalitaOffline(True)

                Dim link As String = SERVER_URL + "serveroffline.html"
                Me.WebBrowser1.Navigate(link)
                Me.LogMessage(link, Color.Black, True, False)
            End If

            ' With no reader present the footer turns orange, replacing the color
            ' SetModalitaOffline has just set.
            If (Me.mReaderList.Count < 1) Then
                Me.StatusFooter.BackColor = Color.Orange
            End If

            ' The saved color is what the card-state handlers restore after a card is removed.
            Me.oldColor = Me.StatusFooter.BackColor

        Catch ex As Exception
            LogMessage("updateCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Public Function SetModalitaOffline(ByVal modal As Boolean)
        ' from the 5-second check's worker: on the window's thread, before the caller goes on
        If InvokeRequired Then Return Invoke(New Func(Of Boolean, Object)(AddressOf SetModalitaOffline), modal)
        Try

            ' Online points SERVER_URL at the cloud domain with a blue footer; offline points it
            ' at the local folder with a red footer and a "No Connection Available" text.
            If modal = False Then
                ' _________ ONLINE
                SERVER_URL = SERVER_CLOUD_DOMAIN
                ModalitaOffLine = False
                ToolStripConnectionStatus.Text = "Pronto"
                Me.StatusFooter.BackColor = Color.FromArgb(0, 122, 204)
            Else
                ' _________ OFFLINE                
                SERVER_URL = SERVER_OFFLINE
                ModalitaOffLine = True
                ToolStripConnectionStatus.Text = "No Connection Available"
                Me.StatusFooter.BackColor = Color.Red
            End If

        Catch ex As Exception
            LogMessage("SetModalitaOffline : " + ex.Message, Color.Red, True, False)
        End Try

    End Function

    ' ----

    Private Function MCardErrToStr(ByVal Err As Long) As String
        ' Maps MCard status codes to their symbolic names, with "unknown error" for any other
        ' code. The hexadecimal value is always appended, so 0 gives "MCARD_S_SUCCESS (0x0)". A
        ' negative code prints as 16 hex digits, because Err is a Long.
        Select Case Err
            Case 0
                MCardErrToStr = "MCARD_S_SUCCESS"
            Case -1609562111
                MCardErrToStr = "MCARD_E_INTERNAL_ERROR"
            Case -1609562110
                MCardErrToStr = "MCARD_E_NOT_IMPLEMENTED"
            Case -1609562109
                MCardErrToStr = "MCARD_E_NOT_INITIALIZED"
            Case -1609562108
                MCardErrToStr = "MCARD_E_INCOMPATIBLE_READER"
            Case -1609562107
                MCardErrToStr = "MCARD_E_UNKNOWN_CARD"
            Case -1609562095
                MCardErrToStr = "MCARD_E_BUFFER_TOO_SMALL"
            Case -1609562094
                MCardErrToStr = "MCARD_E_INVALID_PARAMETER"
            Case -1609562079
                MCardErrToStr = "MCARD_E_PROTO_MISMATCH"
            Case -1609562078
                MCardErrToStr = "MCARD_E_PROTOCOL_ERROR"
            Case -1609562077
                MCardErrToStr = "MCARD_E_CHAL_RESP_FAILED"
            Case -1609562076
                MCardErrToStr = "MCARD_E_INVALID_MEMORY_RANGE"
            Case -1609562063
                MCardErrToStr = "MCARD_E_INVALID_MEMORY_ZONE_ID"
            Case -1609562062
                MCardErrToStr = "MCARD_E_INVALID_PIN_ID"
            Case -1609562061
                MCardErrToStr = "MCARD_E_INVALID_CHAL_RESP_ID"
            Case -1609562010
                MCardErrToStr = "MCARD_W_NOT_ALL_DATA_READ"
            Case -1609562009
                MCardErrToStr = "MCARD_W_NOT_ALL_DATA_WRITTEN"
            Case -1609561994
                MCardErrToStr = "MCARD_W_PIN_VERIFY_NEEDED"
            Case -1609561993
                MCardErrToStr = "MCARD_W_PIN_VERIFY_FAILED"
            Case -1609561992
                MCardErrToStr = "MCARD_W_NO_PIN_ATTEMPTS_LEFT"
            Case -1609561991
                MCardErrToStr = "MCARD_W_NO_UNITS_TO_DECREMENT"
            Case Else
                MCardErrToStr = "unknown error"
        End Select

        MCardErrToStr = MCardErrToStr & " (0x" & Hex(Err) & ")"
    End Function

    'reader check =>  This method initializes the SmartCard system by calling SCardEstablishContext
    Private Sub InitPCSC()
        ' Opens a user-scope PC/SC context into mPCSCDeviceContext. GetPCSCReaderList, every
        ' TReaderObject and MCardInitialize use that context, so Form1_Load calls this before
        ' building the reader list.
        Try

            LogMessage("InitPCSC ", Color.Pink, True, True)

            Dim Res As UInt32

            'Initialize the PC/SC system and retrieve a connection handle
            Res = PCSC.TPCSC.SCardEstablishContext(CUInt(PCSC.TPCSC.TScope.scUser), IntPtr.Zero, IntPtr.Zero, mPCSCDeviceContext)
            LogResult("SCardEstablishContext", Res)

        Catch ex As Exception
            LogMessage("InitPCSC : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' EVENTO CHE SCATTA QUANDO inserisco o tolgo una smart card 
    Private Sub CardStateChanged(ByVal Sender As Object, ByVal e As System.EventArgs)

        ' Runs when a reader reports a card change. The shared lock keeps it from overlapping with
        ' resetLettore and ReaderListChanged. An inserted card is read and dispatched through
        ' DoMCardTest. A removed card resets the reader and, for a logged-in user, brings the page
        ' back to its start page.
        Try

            LogMessage("CardStateChanged ", Color.Pink, True, True)

            Dim ReaderObject As TReaderObject
            SyncLock mCriticalSection

                ReaderObject = CType(Sender, TReaderObject)
                ' Exit Sub inside SyncLock still releases the lock.
                If (ReaderObject Is Nothing) Then Exit Sub

                Select Case ReaderObject.CardState
                    Case PCSC.TPCSC.TCardState.csExclusive
                        sState = "exclusive"
                        Me.StatusFooter.BackColor = oldColor
                    Case PCSC.TPCSC.TCardState.csShared
                        sState = "shared"
                        Me.StatusFooter.BackColor = oldColor
                    ' A card reported as bad takes the same path as an available one, so a read is
                    ' still attempted.
                    Case PCSC.TPCSC.TCardState.csAvailable, PCSC.TPCSC.TCardState.csBadCard
                        sState = "available"

                        Try

                            ' The footer color is saved before it turns green, so removing the
                            ' card can restore it.
                            oldColor = Me.StatusFooter.BackColor
                            Me.StatusFooter.BackColor = System.Drawing.Color.Green

                            IsinProcess = True

                            ' With no reader selected, the handler leaves here and the status text
                            ' below is not refreshed.
                            If Me.ReaderListBox.SelectedIndex < 0 Then
                                Exit Sub
                            End If

                            DoMCardTest()

                        Finally
                        End Try

                    Case PCSC.TPCSC.TCardState.csNoCard
                        ToolStripSmartCardTypeText = ""
                        sState = "no card"
                        Me.StatusFooter.BackColor = oldColor
                        ' resetLettore takes the same lock this handler holds; the lock is
                        ' re-entrant on the same thread, so this does not block.
                        resetLettore()
                        LogMessage("no card - ricreaCard : " + ricreaCard.ToString(), Color.Black, True, False)
                        If islogged Then

                            ' The start page: rinnova.php when a renewal is due, and the local
                            ' start.html whenever offline, which wins over the renewal page.
                            Dim windowUrl As String = SERVER_URL + "start.php"

                            If (mustPay) Then windowUrl = SERVER_URL + "rinnova.php"


                            If (ModalitaOffLine) Then
                                windowUrl = SERVER_URL + "start.html"
                            End If

                            ' ObjectForScripting is set again so the next page's script can call
                            ' this form.
                            WebBrowser1.ObjectForScripting = Me

                            ' While an initialization is pending the page stays where it is, so
                            ' the initialization flow is not interrupted by the removal.
                            If Not (ricreaCard) Then
                                Me.WebBrowser1.Navigate(windowUrl + "?cloudver=" + Application.ProductVersion + "&refreshToken=" + System.Guid.NewGuid.ToString())
                            End If

                        End If
                    Case Else
                        ToolStripSmartCardTypeText = ""
                        sState = "unknown"
                        resetLettore()
                End Select

                ToolStripCardReader.Text = ToolStripCardReaderText + " " + ToolStripSmartCardTypeText
                ReaderListBox.Refresh()

                LogMessage("Card state changed in " + ReaderObject.ReaderName + " to " + sState, Color.Black, True, False)

            End SyncLock
        Catch ex As Exception
            LogMessage("CardStateChanged : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    ' RESETTO IL LETTORE DI CARD
    Private Sub resetLettore()

        ' Closes the MCard connection and shuts its context down, then pumps messages twice and
        ' waits 500 ms for the reader to return to normal mode. The results of the two calls are
        ' stored but not checked.
        Try
            LogMessage("resetLettore ", Color.Pink, True, True)

            SyncLock mCriticalSection
                lReturn = MCardDisconnect(hMCard, 0)
                lReturn = MCardShutdown(mMCardContext)

                LogMessage("Please wait for the reader to switch into normal mode (reset)...", Color.Blue, True, False)

                Application.DoEvents()
                Application.DoEvents()
                Thread.Sleep(500)

                LogMessage("Normal Mode restored successfully", Color.Blue, True, False)
                EndMemoryCardProcess()

                Me.StatusFooter.BackColor = oldColor

            End SyncLock

        Catch ex As Exception
            LogMessage("resetLettore : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Private Sub UpdatePCSCReaderList()
        ' Brings mReaderList in line with the readers PC/SC reports now. Vanished readers are
        ' removed and disposed, new ones get a started TReaderObject with CardStateChanged
        ' attached. The footer text and color then reflect the reader count and network state.
        Try

            LogMessage("UpdatePCSCReaderList ", Color.Pink, True, True)

            Dim i As Integer
            Dim rl As ArrayList
            Dim RdrObj As TReaderObject
            Dim rpres As Boolean
            Dim readerName As String
            Dim curReader As TReaderObject

            rl = New ArrayList

            'Get list of all readers
            GetPCSCReaderList(rl)

            'Remove from existing readers, the readers that are gone
            For i = mReaderList.Count - 1 To 0 Step -1
                ' The loop runs backwards so that removing an entry does not shift the entries not
                ' yet visited.
                curReader = CType(mReaderList(i), TReaderObject)
                If Not rl.Contains(curReader.ReaderName) Then
                    LogMessage("Card reader removed: " + curReader.ReaderName, Color.Maroon, True, False)
                    mReaderList.Remove(curReader)
                    If curReader IsNot Nothing Then curReader.Dispose()
                End If
            Next

            ' add any new readers
            For Each readerName In rl
                rpres = False
                For Each RdrObj In mReaderList
                    ' Names are compared one by one, so a reader already in the list is never
                    ' added twice.
                    If RdrObj.ReaderName = readerName Then
                        rpres = True
                    End If
                Next
                If Not rpres Then
                    ' a new reader was found
                    RdrObj = New TReaderObject(readerName, mPCSCDeviceContext)
                    AddHandler RdrObj.CardStateChanged, AddressOf CardStateChanged
                    mReaderList.Add(RdrObj)
                    LogMessage("New card reader found: " + RdrObj.ReaderName, Color.Maroon, True, False)
                    RdrObj.Start()
                End If
            Next


            ' se il numero dei lettori e zero allora la lista a discesa e invisibile
            ' se il numero è maggiore, non cambio nulla e mantengo quello precedente 

            If (mReaderList.Count > 0) Then
                Me.ToolStripCardReaderText = "CardReader Connected"
                Me.StatusFooter.BackColor = Color.FromArgb(0, 122, 204)
            Else
                Me.ToolStripCardReaderText = "NO CardReader Connected"

                Me.StatusFooter.BackColor = Color.Orange
            End If

            ' Without network the footer turns red, overriding the reader color set just above.
            If Not My.Computer.Network.IsAvailable Then
                Me.StatusFooter.BackColor = Color.Red
            End If

            Me.ToolStripCardReader.Text = Me.ToolStripCardReaderText + " " + Me.ToolStripSmartCardTypeText
            ' The final color is saved as the one later card events restore.
            oldColor = Me.StatusFooter.BackColor

        Catch ex As Exception
            LogMessage("UpdatePCSCReaderList : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' riconosce errori del reader di card
    Public Sub LogResult(FunctionName As String, ErrorCode As UInteger)

        ' Code 0 is logged green. Codes above SCARD_ERROR_BASE get their PC/SC symbol and are
        ' logged red, so they reach the server while online. Anything else is logged black under
        ' the label "SCardTransmit", whatever FunctionName was, and black lines are hidden in
        ' "ERROR" mode.
        SyncLock mCriticalSection

            If ErrorCode = 0 Then
                LogMessage(FunctionName + " succeeded.", Color.Green, True, False)
            ElseIf ErrorCode > PCSC.TPCSC.SCARD_ERROR_BASE Then
                Me.LogMessage(String.Format(FunctionName + " failed with PC/SC error code 0x{0:X8} (" & mPCSCRaw.ScErrToSymbol(ErrorCode) & ").", ErrorCode), Color.Red, True, False)
            Else
                LogMessage("SCardTransmit failed with Windows error code " + ErrorCode.ToString(), Color.Black, True, False)
            End If

        End SyncLock
    End Sub

    ' Recupera l'elenco dei lettori
    Private Sub GetPCSCReaderList(ByVal ReaderList As ArrayList)

        ' Fills ReaderList with the reader names PC/SC reports. The list is cleared first, so a
        ' failure leaves it empty.
        Try

            LogMessage("GetPCSCReaderList ", Color.Pink, True, True)

            Dim Res As UInt32
            Dim ReadersSize As UInt32
            Dim pcReaders As Byte()
            Dim allReadersString As System.Text.StringBuilder
            Dim i As Integer

            ReadersSize = 0
            ReaderList.Clear()

            ' The first call passes no buffer and only receives the size in bytes that the list of
            ' names needs.
            Res = PCSC.TPCSC.SCardListReaders(mPCSCDeviceContext, Nothing, Nothing, ReadersSize)

            If Res = 0 Then
                'Pin an array to hold data
                ReDim pcReaders(ReadersSize - 1)
                Res = PCSC.TPCSC.SCardListReaders(mPCSCDeviceContext, Nothing, pcReaders, ReadersSize)
                If Res = 0 Then
                    LogResult("SCardListReaders", Res)
                    'Covert the result of SCardListReaders to a list of strings
                    allReadersString = New System.Text.StringBuilder("")
                    ' The buffer holds NUL-terminated names followed by one more NUL, and the loop
                    ' stops before that last byte. For "A\0B\0\0" with size 5, i runs from 0 to 3
                    ' and yields "A" and then "B".
                    For i = 0 To ReadersSize - 2
                        If pcReaders(i) <> 0 Then
                            ' Convert.ToChar maps each byte to the character with the same code.
                            allReadersString.Append(Convert.ToChar(pcReaders(i)))
                        Else
                            ReaderList.Add(allReadersString.ToString())
                            allReadersString.Length = 0
                        End If
                    Next
                End If
            Else
                ' PC/SC also reports an error when no reader is attached, so that case is logged
                ' red and the list stays empty.
                LogMessage(String.Format("SCardListReaders failed with error code 0x{0:X8} ", Res) & "(" & mPCSCRaw.ScErrToSymbol(Res) & ").", Color.Red, True, False)
            End If


        Catch ex As Exception
            LogMessage("GetPCSCReaderList : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    'Handle changes to the list of connected readers
    Private Sub ReaderListChanged(ByVal Sender As Object, ByVal e As System.EventArgs)
        ' Reacts to the reader-list thread when readers appear or vanish. It rebuilds mReaderList
        ' under the shared lock and rebinds the list box, whose selected item is the reader that
        ' DoMCardTest and ConnectCard use.
        Try
            LogMessage("ReaderListChanged ", Color.Pink, True, True)
            SyncLock mCriticalSection
                LogMessage("Reader list changed", Color.Maroon, True, False)
                ' The data source is unbound while mReaderList changes, then bound again to the
                ' updated list.
                ReaderListBox.DataSource = Nothing
                UpdatePCSCReaderList()
                ReaderListBox.DataSource = mReaderList

                ' When nothing or the first entry is selected and the list is not empty, the first
                ' reader becomes selected.
                If ReaderListBox.SelectedIndex < 1 Then
                    If ReaderListBox.Items.Count > 0 Then
                        ReaderListBox.SelectedIndex = 0
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            LogMessage("ReaderListChanged : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Private Sub Form1_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Disposes the reader objects, then stops the reader-list thread and releases the PC/SC
        ' context. SCardCancel wakes any call still blocked on the context before it is released.
        Try
            LogMessage("Form1_FormClosed ", Color.Pink, True, True)

            Dim RdrObj As TReaderObject

            For Each RdrObj In mReaderList
                If RdrObj IsNot Nothing Then RdrObj.Dispose()
            Next

            mReaderList.Clear()

            If mPCSCDeviceContext <> IntPtr.Zero Then
                mReaderListThread.Terminated = True
                'Terminate reader list thread
                mReaderListThreadThread.Abort()
                mReaderListThreadThread.Join()

                PCSC.TPCSC.SCardCancel(mPCSCDeviceContext)
                PCSC.TPCSC.SCardReleaseContext(mPCSCDeviceContext)
            End If
        Catch ex As Exception
            LogMessage("Form1_FormClosed : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    'apre e chiude l'area di log
    Private Sub PanelLog_Click(sender As Object, e As System.EventArgs) Handles PanelLog.Click

        Try
            LogMessage("PanelLog_Click ", Color.Pink, True, True)

            ' Any height above 20 collapses the panel to 20; otherwise it opens to 175.
            If (PanelLog.Height > 20) Then
                PanelLog.Height = 20
            Else
                PanelLog.Height = 175
            End If
        Catch ex As Exception
            LogMessage("PanelLog_Click : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Private Sub ReaderListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReaderListBox.SelectedIndexChanged
        ReaderListBox.Refresh()
    End Sub

    Private Sub EndMemoryCardProcess()
        ' IsinProcess is set when a card becomes available and cleared here when the card work
        ' ends or fails.
        IsinProcess = False
    End Sub

    Private Sub DoMCardTest()

        Dim CardType As Long

        ' Starts the MCard session on the selected reader and hands over to DoConnectToMemCard and
        ' DoCardTest. The caller has already checked that a reader is selected.
        Try
            LogMessage("DoMCardTest ", Color.Pink, True, True)

            Dim ReaderObject As TReaderObject = CType((Me.ReaderListBox.Items(Me.ReaderListBox.SelectedIndex)), TReaderObject)

            Dim readerName As String = ReaderObject.ReaderName
            lReturn = MCardInitialize(mPCSCDeviceContext, readerName, mMCardContext, CardType)

            If lReturn <> 0 Then

                LogMessage("MCardInitialize Failed", Color.Red, True, False)

                ' After a failed initialize the context is shut down, so the next insertion starts
                ' from a clean state.
                lReturn = MCardShutdown(mMCardContext)
                If lReturn <> 0 Then
                    LogMessage("MCardShutdown Failed (The reader is probably already in MCard mode, please unplug-replug it)", Color.Red, True, False)
                Else
                    LogResult("MCardShutdown", lReturn)
                End If

                EndMemoryCardProcess()

                Exit Sub

            End If

            LogResult("MCardInitialize", lReturn)

            DoConnectToMemCard()


        Catch ex As Exception
            LogMessage("DoMCardTest : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' CONNECT CARD SERVE PER TOGLIERE IL BLOCCO DI MCARD CHE SI INCONTRAVA SUUN SINGOLO CLICK SENZA SEGUENTE PRESA DELLA CARD
    Private Sub ConnectCard()
        Dim CardType As Long

        ' Opens an MCard session on the selected reader and connects hMCard without reading the
        ' card. Write paths call it because DoCardTest shut the session down after reading.
        ' Items(-1) throws when no reader is selected, and that error is only logged.
        Try
            LogMessage("ConnectCard ", Color.Pink, True, True)

            Dim ReaderObject As TReaderObject = CType((Me.ReaderListBox.Items(Me.ReaderListBox.SelectedIndex)), TReaderObject)

            Dim readerName As String = ReaderObject.ReaderName
            lReturn = MCardInitialize(mPCSCDeviceContext, readerName, mMCardContext, CardType)

            If lReturn <> 0 Then

                LogMessage("MCardInitialize Failed", Color.Red, True, False)

                lReturn = MCardShutdown(mMCardContext)
                If lReturn <> 0 Then
                    LogMessage("MCardShutdown Failed (The reader is probably already in MCard mode, please unplug-replug it)", Color.Red, True, False)
                Else
                    LogResult("MCardShutdown", lReturn)
                End If

                EndMemoryCardProcess()
                Exit Sub
            End If

            LogResult("MCardInitialize", lReturn)
            ' hMCard is replaced by this connect, and DoPinTest, DoReadCard, DoWriteCard and
            ' ScriviDatiToCard all use it.
            lReturn = MCardConnect(mMCardContext, 1, 0, hMCard)
            If lReturn <> 0 Then
                LogMessage("MCardConnect Failed", Color.Red, True, False)
                Me.StatusFooter.BackColor = Color.Red
                EndMemoryCardProcess()
                Exit Sub
            End If
            LogResult("MCardConnect", lReturn)

        Catch ex As Exception
            LogMessage("ConnectCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub


    Private Sub DoConnectToMemCard()

        ' Connects hMCard on the context opened by DoMCardTest. On failure it turns the footer red
        ' and stops before the card is read.
        Try
            LogMessage("DoConnectToMemCard ", Color.Pink, True, True)

            'Connect to memory smart card
            lReturn = MCardConnect(mMCardContext, 1, 0, hMCard)

            If lReturn <> 0 Then
                LogMessage("MCardConnect Failed", Color.Red, True, False)
                Me.StatusFooter.BackColor = Color.Red

                EndMemoryCardProcess()
                Exit Sub
            End If

            LogResult("MCardConnect", lReturn)

            DoCardTest()
        Catch ex As Exception
            LogMessage("DoConnectToMemCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Private Sub DoCardTest()

        'describes type of card.
        Const MCARD_TYPE_MEMORY_SLE4432 As Long = 3
        Const MCARD_TYPE_MEMORY_SLE5542 As Long = 6

        Dim cardType As Long
        Dim i As Int32
        Dim tl As String
        Dim csc As String

        ' Reads the chip type and dispatches on it. Type 3 is handled as the 1020-byte family card
        ' with a 2-character PIN. Type 6 is the 255-byte card with a 3-character PIN, and it is a
        ' gift card or an access card depending on the login state. Any other type is not read.
        ' The session is then disconnected and shut down.
        Try
            LogMessage("DoCardTest ", Color.Pink, True, True)

            lReturn = MCardGetAttribLong(hMCard, 0, cardType)
            If lReturn <> 0 Then
                LogMessage("MCardGetAttribLong Failed", Color.Red, True, False)
                Me.StatusFooter.BackColor = Color.Red
                EndMemoryCardProcess()
                Exit Sub
            End If
            LogResult("MCardGetAttribLong", lReturn)

            i = 1


            tl = ""

            Me.BringToFront()
            Me.Activate()

            Select Case cardType
                Case MCARD_TYPE_MEMORY_SLE4432
                    ToolStripSmartCardTypeText = "FamilyCard"

                    ' With silent mode on, nothing is read; the status text is still updated and
                    ' the session is shut down below.
                    If cambioPinAction Then ' se selezionata modalità silenziosaesco

                    ElseIf (islogged) Then
                        ' solo se sono loggato (selezionato ottico), posso procedere con la lettura della card e dei dati
                        If (Me.DoPinTest(strPinEyesCard, 2)) Then

                            ' leggi card non da access ma da eyescard
                            DoReadCard(1020)
                            ' DoReadCard(1020) has just refreshed ContenutoCard, which
                            ' LeggiFamilyCard decodes.
                            Me.LeggiFamilyCard()
                        End If
                    End If

                Case MCARD_TYPE_MEMORY_SLE5542

                    If cambioPinAction Then ' se selezionata modalità sielnziosaesco

                    Else

                        ' The first read fills ContenutoAccessCARD so the type code at offset 24
                        ' can choose the branch; the card is read again after the PIN check.
                        DoReadCard(255)
                        csc = LeggiDatiFromMemory(24, 4, ContenutoAccessCARD)
                        LogMessage("Found " + csc, Color.Red, True, True)

                        ' With no user logged in, only a card whose type code is not the gift code
                        ' is treated as an access card; a gift card is ignored.
                        If Not (islogged) Then
                            ' __________ MOSTRO GIFT CARD
                            If (csc <> CODICE_GIFT_CARD) Then
                                LogMessage("Found AccessCard", Color.Red, True, True)

                                If (Me.DoPinTest(strPinAccessCard, 3)) Then
                                    ToolStripSmartCardTypeText = "AccesscCard"
                                    DoReadCard(255)
                                    Me.ReadSoftwareCard()
                                End If

                            End If

                        Else
                            ' __________ MOSTRO GIFT CARD
                            If (Me.DoPinTest(strPinGiftCard, 3)) Then
                                ToolStripSmartCardTypeText = "GiftCard"

                                DoReadCard(255)
                                Me.LeggiGiftCard()

                            End If
                        End If

                    End If
            End Select

            ' The reader label is refreshed after every branch, including silent mode.
            ToolStripCardReader.Text = ToolStripCardReaderText + " " + ToolStripSmartCardTypeText

            'Disconnect from SLE44x2 memory smart card
            'MCard signals now the smart card into MCard mode
            lReturn = MCardDisconnect(hMCard, 0)
            If lReturn <> 0 Then
                LogMessage("MCardDisconnect Failed" + MCardErrToStr(lReturn), Color.Red, True, False)
                EndMemoryCardProcess()
                Exit Sub
            End If
            LogResult("MCardDisconnect", lReturn)

            'Release the platform
            'MCard waits for any SCardConnect in SCARD_SHARE_EXCLUSIVE mode into the platform by other application
            'Here the SCardConnect will be with SCARD_SHARE_SHARED mode
            'The engine will switch the smart card into normal mode and will stop working in MCard mode
            'The smart card will accept normal commands later.
            lReturn = MCardShutdown(mMCardContext)
            If lReturn <> 0 Then
                LogMessage("MCardShutdown Failed (The reader is probably already in MCard mode, please unplug-replug it)" + MCardErrToStr(lReturn), Color.Red, True, False)
                EndMemoryCardProcess()
                Exit Sub
            End If
            LogResult("MCardShutdown", lReturn)

            LogMessage("Please wait for the reader to switch into normal mode (reset)...", Color.Blue, True, False)

            ' Reached after a clean shutdown, ending the card work that CardStateChanged started.
            EndMemoryCardProcess()

        Catch ex As Exception
            LogMessage("DoCardTest : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub


    Private Sub LeggiFamilyCard()

        ' Decides what the page shows for the family card in ContenutoCard, and does nothing while
        ' an initialization is pending. A card whose code starts with F or E either goes to
        ' convert_card.php (no "C1" marker, online only) or to check_card.php, or to a local page
        ' offline. Any other code is treated as blank and triggers initialization on the page.
        Try
            LogMessage("LeggiFamilyCard ", Color.Pink, True, True)

            Dim param As String = ""
            Dim contentCard As String = ""

            Dim code As String = LeggiDatiFromMemory(24, 4, ContenutoCard)

            If (ricreaCard = False) Then

                If (code.Substring(0, 1) = "F" Or code.Substring(0, 1) = "E") Then

                    ' The first two characters of the code name the file, so code "FC" reads
                    ' oldcard\SmartCardFCRead.txt.
                    Dim oldcard As String = System.Windows.Forms.Application.StartupPath + "\oldcard\SmartCard" + code.Substring(0, 2) + "Read.txt"
                    Dim cvalore1 As String
                    Dim cidutente1 As String
                    Dim valore As Double

                    ' card rinnovata con spazio smart primo modello
                    Dim spazioAccessPacket As String = LeggiDatiFromMemory(45, 2, ContenutoCard)

                    If (spazioAccessPacket <> "C1") Then
                        If (ModalitaOffLine = True) Then
                            ' solo in modalità online e da admin si può convertire una card vecchia
                            WebBrowser1.ObjectForScripting = Me
                            WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile convertire una card in modalità offline"})
                        Else
                            ' The old layout keeps a compressed 3-character value at 32 and a
                            ' 2-character owner at 29 (range up to 9999), unlike the 3-character
                            ' owner of the "C1" layout.
                            cvalore1 = LeggiDatiFromMemory(32, 3, ContenutoCard)
                            valore = CampoNumeroDeCodificato(DeComprimiCampo(cvalore1, 3), 1, 999999, 1)

                            cidutente1 = LeggiDatiFromMemory(29, 2, ContenutoCard)
                            Dim idutente = CampoNumeroDeCodificato(DeComprimiCampo(cidutente1, 2), 1, 9999, 1)

                            contentCard = ReadOldCardFromFile(ContenutoCard, oldcard)

                            param = "tipocard=eyes" + _
                                        "&oldcard=" + code.Substring(0, 2) + _
                                        "&idutente=" + idutente.ToString() + _
                                        "&valore=" + Trim(valore.ToString()) + _
                                        "&contenuto=" + contentCard

                            ' Encoding.ASCII turns characters outside ASCII into "?", so the form
                            ' body only carries ASCII text.
                            Dim postDatabyte() As Byte = Encoding.ASCII.GetBytes(param)
                            Dim link As String = SERVER_URL + "convert_card.php"
                            WebBrowser1.ObjectForScripting = Me
                            ' Passing post data to Navigate sends a POST with the given content
                            ' type, and the GUID keeps the browser from reusing a cached response.
                            Me.WebBrowser1.Navigate(link + "?refreshToken=" + System.Guid.NewGuid.ToString(), "_self", postDatabyte, "Content-Type: application/x-www-form-urlencoded")

                        End If
                    Else

                        ' funzionalità complete, controlla se ha la licenza per leggere e scrivere su questa card
                        ' se la ha la può leggere e vedere compreso il saldo casse
                        ' se non la ha appare il checkup generico        

                        Dim cidutente As String
                        Dim idutente As Double

                        ' "C1" layout: group as 1 compressed character at 28 (range 1 to 255),
                        ' owner as 3 at 29 (range 1 to 999999) and card id as 6 digits at 32.
                        Dim idgruppo = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(28, 1, ContenutoCard), 1), 1, 255, 1)
                        cidutente = LeggiDatiFromMemory(29, 3, ContenutoCard)
                        idutente = CampoNumeroDeCodificato(DeComprimiCampo(cidutente, 3), 1, 999999, 1)

                        Dim idcard As String = LeggiDatiFromMemory(32, 6, ContenutoCard)
                        Dim link As String = SERVER_URL + "check_card.php"

                        param = "?refreshToken=" + System.Guid.NewGuid.ToString() + _
                                    "&tipocard=eyes" + _
                                    "&idgruppo=" + idgruppo.ToString() + _
                                    "&idutente=" + idutente.ToString() + _
                                    "&idcard=" + idcard + _
                                    "&contenuto=" + System.Net.WebUtility.UrlEncode(ContenutoCard)

                        ' Offline, only a card whose owner matches the logged-in licence opens the
                        ' local archivio_card.html; pageback tells that page where to return.
                        If (ModalitaOffLine) Then
                            If (SoftwareCard.mcIdLicenza = idutente) Then
                                link = SERVER_URL + "archivio_card.html"
                                param = "?idcard=" + idcard + "&pageback=familycard"
                            Else
                                WebBrowser1.ObjectForScripting = Me
                                WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile visualizzare card."})
                                Exit Sub
                            End If
                        End If

                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Navigate(link + param)

                        LogMessage(link + param, Color.Black, True, False)
                    End If
                Else
                    ' A card without an F or E code is treated as blank. The page's jsInitEyesCard
                    ' starts initialization, which is refused offline.
                    If Not ModalitaOffLine Then
                        ' init card
                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Document.InvokeScript("jsInitEyesCard")
                    Else
                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile inizializzare una card in modalità offline"})
                    End If
                End If
            End If
        Catch ex As Exception
            LogMessage("LeggiFamilyCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' QUESTA FUNZIONE ESEGUE I CALCOLI PER LE NUOVE CARDS E POI CHIAMA LE PROSSIME FUNZIONI PER CARICARE SU DB - SU CARD - VISUALIZZARE I DATI
    Public Sub initEyesCard(ByVal idCard As Double, ByVal punti As Integer)

        ' Initializes a blank family card: type code, group, owner, card id and "C1" marker, plus
        ' the starting points compressed to 3 characters at offset 50. It then writes, re-reads
        ' and shows the card. The image now carries the family code, so LeggiFamilyCard takes the
        ' display path.
        Try
            LogMessage("initEyesCard ", Color.Pink, True, True)

            ContenutoCard = ScriviDatiToMemory(24, 2, CODICE_EYES_CARD, ContenutoCard)

            Dim punti1 As String
            Dim cgruppo As String
            Dim cidcard As String


            Dim cidutente As String = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)
            cgruppo = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcGruppo, 1, 255, 1), 1)

            punti1 = ComprimiCampo(CampoNumeroCodificato(punti, 1, 999999, 1), 3)

            ' A card id of 42 is written as "000042".
            cidcard = String.Format("{0:000000}", idCard)


            ContenutoCard = ScriviDatiToMemory(28, 1, cgruppo, ContenutoCard)
            ContenutoCard = ScriviDatiToMemory(29, 3, cidutente, ContenutoCard)
            ContenutoCard = ScriviDatiToMemory(32, 6, cidcard, ContenutoCard)
            ContenutoCard = ScriviDatiToMemory(45, 2, "C1", ContenutoCard)


            ContenutoCard = ScriviDatiToMemory(50, 3, punti1, ContenutoCard)

            If islogged = True Then
                ConnectCard()
                DoWriteCard(ContenutoCard, 1020, strPinEyesCard)
                LeggiFamilyCard()
            End If


        Catch ex As Exception
            LogMessage("initEyesCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Private Sub LeggiGiftCard()

        ' Decides what the page shows for the 255-byte card in ContenutoAccessCARD, and does
        ' nothing while an initialization is pending. Only the exact gift type code counts as a
        ' gift card. Without the "C1" marker it is sent for conversion (online only); with it,
        ' check_card.php is loaded, or offline the local detail page for the owner's own card. Any
        ' other code starts initialization on the page.
        Try
            LogMessage("LeggiGiftCard ", Color.Pink, True, True)

            Dim param As String = ""

            Dim code As String = LeggiDatiFromMemory(24, 4, ContenutoAccessCARD)

            If (ricreaCard = False) Then

                ' solo stato inizializzato con etichetta giftcard (gift-code)
                If (code = CODICE_GIFT_CARD) Then

                    ' card con spazio smart - accesspacket - spazio smart
                    Dim spazioAccessPacket As String = LeggiDatiFromMemory(45, 2, ContenutoAccessCARD)

                    If (spazioAccessPacket <> "C1") Then
                        If (ModalitaOffLine = True) Then
                            ' solo in modalità online e da admin si può convertire una card vecchia
                            WebBrowser1.ObjectForScripting = Me
                            WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile convertire una card in modalità offline"})
                        Else

                            ' The 6 characters at offset 28 are sent as they are stored on the
                            ' card.
                            Dim valoregift As String = LeggiDatiFromMemory(28, 6, ContenutoAccessCARD)

                            Dim cidutente As String = LeggiDatiFromMemory(35, 3, ContenutoAccessCARD)
                            Dim idutente As Double = CampoNumeroDeCodificato(DeComprimiCampo(cidutente, 3), 1, 999999, 1)
                            Dim contenutogift As String = System.Net.WebUtility.UrlEncode(ContenutoAccessCARD)

                            param = "tipocard=gift" + _
                                        "&idutente=" + idutente.ToString() + _
                                        "&valore=" + valoregift + _
                                        "&contenuto=" + contenutogift


                            WebBrowser1.ObjectForScripting = Me
                            Dim link As String
                            link = SERVER_URL + "convert_card.php"
                            ' This conversion uses a GET with every field in the query string, and
                            ' the card image is URL-encoded before it is added.
                            LogMessage(link + "?refreshToken=" + System.Guid.NewGuid.ToString() + "&" + param, Color.Black, True, False)
                            Me.WebBrowser1.Navigate(link + "?refreshToken=" + System.Guid.NewGuid.ToString() + "&" + param)

                        End If
                    Else

                        ' funzionalità complete, controlla se ha la licenza per leggere e scrivere su questa card
                        ' se la ha la può leggere e vedere compreso il saldo casse
                        ' se non la ha appare il checkup generico

                        Dim cidutente = LeggiDatiFromMemory(35, 3, ContenutoAccessCARD)
                        Dim idutente As Double = CampoNumeroDeCodificato(DeComprimiCampo(cidutente, 3), 1, 999999, 1)

                        Dim idcard = LeggiDatiFromMemory(38, 6, ContenutoAccessCARD)

                        Dim link As String = SERVER_URL + "check_card.php"

                        Dim contenutogift = System.Net.WebUtility.UrlEncode(ContenutoAccessCARD)
                        param = "?refreshToken=" + System.Guid.NewGuid.ToString() + _
                                    "&tipocard=gift" + _
                                    "&idutente=" + idutente.ToString() + _
                                    "&idcard=" + idcard + _
                                    "&contenuto=" + contenutogift


                        ' Offline, only the owner's own gift card opens giftcard_dettaglio.html;
                        ' other cards get an error alert and no navigation.
                        If (ModalitaOffLine) Then
                            If (SoftwareCard.mcIdLicenza = idutente) Then
                                link = SERVER_URL + "giftcard_dettaglio.html"
                                param = "?idcard=" + idcard + "&pageback=giftcard"
                            Else
                                WebBrowser1.ObjectForScripting = Me
                                WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile visualizzare card di altri ottici in modalità offline"})
                                Exit Sub
                            End If
                        End If


                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Navigate(link + param)

                        LogMessage(link + param, Color.Black, True, False)

                    End If
                Else
                    If Not ModalitaOffLine Then
                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Document.InvokeScript("jsInitGiftCard")
                    Else
                        WebBrowser1.ObjectForScripting = Me
                        WebBrowser1.Document.InvokeScript("ErrorAlert", New Object() {"Non è possibile inizializzare una card in modalità offline"})
                    End If
                End If
            End If
        Catch ex As Exception
            LogMessage("LeggiGiftCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Public Sub initGiftCard(ByVal idCard As Double, ByVal valoreGift As Double)

        ' Writes the full gift layout into ContenutoAccessCARD and, for a logged-in user, writes
        ' the card, reads it back and shows it. The value is 6 zero-padded digits, so 50 becomes
        ' "000050"; a card id of 42 becomes "000042".
        Try
            LogMessage("initGiftCard ", Color.Pink, True, True)

            ContenutoAccessCARD = ScriviDatiToMemory(24, 4, CODICE_GIFT_CARD, ContenutoAccessCARD)

            Dim cidutente As String
            Dim cidcard As String
            cidutente = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)
            cidcard = String.Format("{0:000000}", idCard)
            Dim nvalore As String = String.Format("{0:000000}", valoreGift)

            ContenutoAccessCARD = ScriviDatiToMemory(28, 6, nvalore, ContenutoAccessCARD)

            ContenutoAccessCARD = ScriviDatiToMemory(35, 3, cidutente, ContenutoAccessCARD)
            ContenutoAccessCARD = ScriviDatiToMemory(38, 6, cidcard, ContenutoAccessCARD)


            ContenutoAccessCARD = ScriviDatiToMemory(45, 2, "C1", ContenutoAccessCARD)

            If islogged = True Then
                ConnectCard()
                DoWriteCard(ContenutoAccessCARD, 255, strPinGiftCard)
                LeggiGiftCard()
            End If

        Catch ex As Exception
            LogMessage("initGiftCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Public Sub resettaGiftCard()
        ' Puts "--" over the first 2 characters of the type code, so the field no longer matches
        ' the gift code and the next read offers initialization. The value is zeroed and the
        ' current user becomes owner; card id and marker stay on the card.
        Try

            LogMessage("resettaGiftCard ", Color.Pink, True, True)

            ContenutoAccessCARD = ScriviDatiToMemory(24, 2, "--", ContenutoAccessCARD)

            Dim cidutente As String
            Dim nvalore As String

            nvalore = String.Format("{0:000000}", 0)
            cidutente = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)

            ContenutoAccessCARD = ScriviDatiToMemory(28, 6, nvalore, ContenutoAccessCARD)

            ContenutoAccessCARD = ScriviDatiToMemory(35, 3, cidutente, ContenutoAccessCARD)


            If islogged = True Then
                ConnectCard()
                DoWriteCard(ContenutoAccessCARD, 255, strPinGiftCard)
            End If

        Catch ex As Exception
            LogMessage("resettaGiftCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Public Sub resettaEyesCard()

        ' Puts "--" at offset 24, so LeggiFamilyCard no longer sees an F or E code and the next
        ' read offers initialization. The owner is written as 2 characters (range up to 9999), the
        ' width of the old layout.
        Try
            LogMessage("resettaGiftCard ", Color.Pink, True, True)

            ContenutoCard = ScriviDatiToMemory(24, 2, "--", ContenutoCard)
            Dim cgruppo As String = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcGruppo, 1, 255, 1), 1)
            Dim cidutente As String = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 9999, 1), 2)

            ContenutoCard = ScriviDatiToMemory(28, 1, cgruppo, ContenutoCard)
            ContenutoCard = ScriviDatiToMemory(29, 2, cidutente, ContenutoCard)

            If islogged = True Then
                ConnectCard()
                DoWriteCard(ContenutoCard, 1020, strPinEyesCard)
            End If

        Catch ex As Exception
            LogMessage("resettaGiftCard : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub


    Private Function InsertToMemory(ByVal val As String, ByVal from As Integer, ByVal data As String) As String

        Try
            LogMessage("InsertToMemory ", Color.Pink, True, True)

            Dim newData As String

            Dim svalore2 As String = data.Substring(0, from - 1)
            Dim svalore3 As String = data.Substring(from + val.Length + 1)

            newData = svalore2 + val + svalore3

            InsertToMemory = newData


        Catch ex As Exception
            LogMessage("InsertToMemory : " + ex.Message, Color.Red, True, False)
        End Try

    End Function

    Public Function DoPinTest(ByVal strPin As String, ByVal lLen As Int64)
        ' Verifies a PIN on the connected hMCard and returns True or False. When a caller stores
        ' the result in the Long lReturn, VB converts True to -1 and False to 0. That is why
        ' CreaAccessCard logs "-1" after a successful check.
        Try
            LogMessage("DoPinTest ", Color.Pink, True, True)

            lReturn = MCardVerifyPIN(hMCard, 0, strPin, lLen)
            If lReturn <> 0 Then
                LogMessage("MCardVerifyPIN Failed", Color.Red, True, False)
                Me.StatusFooter.BackColor = Color.Red

                Return False
            End If

            LogMessage("MCardVerifyPIN OK", Color.Green, True, False)
            Return True
        Catch ex As Exception
            LogMessage("DoPinTest : " + ex.Message, Color.Red, True, False)
            Return False
        End Try

    End Function

    Public Sub DoWriteCard(ByVal data As String, ByVal lLen As Long, ByVal strPin As String)

        Dim len As Integer

        ' Verifies the PIN, writes the image and reads it back so the stored image matches the
        ' card. The read-back also runs when the PIN check fails, while a failed write leaves
        ' before it.
        Try
            LogMessage("DoWriteCard ", Color.Pink, True, True)

            len = 2
            ' The length picks the PIN size: 255 gives 3 characters and any other length 2, so
            ' 1020 uses 2.
            If lLen = 255 Then len = 3

            If DoPinTest(strPin, len) Then

                ' Write some data into the memory of the card
                'handle 	Must contain the connect handle to the card to be used.
                'memZoneId 	Must contain the memory zone identifier. It must be zero (see documentation on VSEC smart card).
                'offset 	Must contain the position, in bytes, for writing.
                'pbData 	Buffer containing the data to be stored in the memory.
                'pdwLen 	Pointer to a 'Long' value containing before call the length in bytes of data containing in pbData. After call, it contains the number of bytes written into the card.


                ' bypasso byte di spaziatura in caso il pin sia quello di access card
                If (strPinAccessCard = strPin) Then

                    ' With the access PIN, the card is written from offset 40. Substring(39)
                    ' starts at the 40th character, so string and card positions stay aligned. For
                    ' 255 this writes 215 bytes, offsets 40 to 254.
                    Dim contentaccess As String = data.Substring(39)

                    lReturn = MCardWriteMemory(hMCard, 0, 40, contentaccess, lLen - 40)

                Else
                    ' Other cards are written whole from offset 1, the same offset DoReadCard
                    ' reads from.
                    lReturn = MCardWriteMemory(hMCard, 0, 1, data, lLen)
                End If

                If lReturn <> 0 Then
                    LogMessage("MCardWriteMemory Failed (" + lReturn.ToString() + ")", Color.Red, True, False)
                    oldColor = Me.StatusFooter.BackColor
                    Me.StatusFooter.BackColor = Color.Red
                    Exit Sub
                End If

                LogMessage("Successfully wrote to card", Color.Black, True, False)
            End If

            DoReadCard(lLen)

        Catch ex As Exception
            LogMessage("DoWriteCard : " + ex.Message, Color.Red, True, False)
        End Try


    End Sub

    Private Sub DoReadCard(ByVal lLen As Long)

        Dim ListOut As String

        ' Reads lLen bytes from offset 1 into a buffer of lLen spaces. The result is stored by
        ' length: 255 goes to ContenutoAccessCARD and 1020 to ContenutoCard, and other lengths are
        ' only logged. On failure neither image changes.
        Try
            LogMessage("DoReadCard ", Color.Pink, True, True)

            ' The window is restored and focused so the page it shows is visible when a card is
            ' read.
            WindowState = FormWindowState.Normal
            Me.Focus()

            ListOut = Space(lLen)

            LogMessage(" MCardReadMemory(" + lLen.ToString() + ")", Color.Blue, True, False)

            lReturn = MCardReadMemory(hMCard, 0, 1, ListOut, lLen)

            If lReturn <> 0 Then
                LogMessage("MCardReadMemory Failed", Color.Red, True, False)
                oldColor = Me.StatusFooter.BackColor
                Me.StatusFooter.BackColor = Color.Red
                Exit Sub
            End If

            If (lLen = 255) Then
                ContenutoAccessCARD = ListOut
            End If

            If (lLen = 1020) Then
                ContenutoCard = ListOut
            End If

            LogResult("MCardReadMemory", lReturn)

            LogMessage("Data read from card (" & lLen & ") is: " & ListOut, Color.Black, True, False)
        Catch ex As Exception
            LogMessage("DoReadCard : " + ex.Message, Color.Red, True, False)
        End Try
    End Sub

    Public Function MCardGetAttribLong(ByVal hMCardContext As Long, ByVal dwAttrId As Long, ByRef pbAttr As Long) As Long
        ' Reads a one-byte attribute through MCardGetAttrib with a 1-character string buffer and
        ' returns that character's code in pbAttr. A byte of 3 yields 3, the value DoCardTest
        ' compares with its type constants. After a success the function ends without Return, so
        ' it yields 0, which DoCardTest reads as success.
        Try

            LogMessage("MCardGetAttribLong ", Color.Pink, True, True)

            Dim res As Long
            Dim l As Long
            Dim pbAttrTemp As String
            pbAttrTemp = "100"
            l = 1
            res = MCardGetAttrib(hMCardContext, dwAttrId, pbAttrTemp, l)
            If res <> 0 Then
                LogMessage("MCardGetAttrib Failed", Color.Red, True, False)
                Return res
            End If
            LogResult("MCardGetAttrib", res)
            pbAttr = Asc(pbAttrTemp)

        Catch ex As Exception
            LogMessage("MCardGetAttribLong : " + ex.Message, Color.Red, True, False)
        End Try
    End Function

    Private Function ConvertPIN(ByVal Pin As String) As Integer

        ' Turns one hexadecimal digit, in either case, into 0 to 15. "A" gives 10, and any other
        ' input, an empty string included, gives the Integer default 0.
        Select Case Pin
            Case "0"
                ConvertPIN = 0
            Case "1"
                ConvertPIN = 1
            Case "2"
                ConvertPIN = 2
            Case "3"
                ConvertPIN = 3
            Case "4"
                ConvertPIN = 4
            Case "5"
                ConvertPIN = 5
            Case "6"
                ConvertPIN = 6
            Case "7"
                ConvertPIN = 7
            Case "8"
                ConvertPIN = 8
            Case "9"
                ConvertPIN = 9
            Case "a", "A"
                ConvertPIN = 10
            Case "b", "B"
                ConvertPIN = 11
            Case "c", "C"
                ConvertPIN = 12
            Case "d", "D"
                ConvertPIN = 13
            Case "e", "E"
                ConvertPIN = 14
            Case "f", "F"
                ConvertPIN = 15
        End Select

    End Function

    'Verify a hash 
    Public Shared Function GetMd5Hash(ByVal md5Hash As MD5, ByVal input As String) As String
        ' Hashes the UTF-8 bytes of input and writes each byte as two lowercase hex digits, giving
        ' a 32-character string. RequestUpdateDBOffline sends it as the key for the owner id.
        Try
            Dim data As Byte() = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))

            Dim sBuilder As New System.Text.StringBuilder

            Dim i As Integer
            For i = 0 To data.Length - 1
                sBuilder.Append(data(i).ToString("x2"))
            Next i

            Return sBuilder.ToString()
        Catch ex As Exception
            Form1.LogMessage("GetMd5Hash : " + ex.Message, Color.Red, True, False)
        End Try
    End Function

    Private Async Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Startup order matters. The server address is read first, then the PC/SC context, the
        ' reader-list thread and the first reader objects are created. Only after that do the
        ' network handlers go in and the first page load is triggered, because the status-bar
        ' handler reads mReaderList.
        Try
            LogMessage("Form1_Load ", Color.Pink, True, True)

            debugModeType = "ERROR"

            'carica l'inizializzazione del path di bsmart
            'è necessario fare il controllo online, poichè ho la possibilità del server dedicato

            RichiestoAggiornamentoDBOffline = False
            configEyesCard = New ConfigFile()

            ' the portal's address can be pointed elsewhere by setup\config.txt
            Dim serverCloud As String = functions.ReadConfigFile("[SERVER-CLOUD]", Application.StartupPath + "\setup\config.txt")
            If (serverCloud <> "") Then
                SERVER_CLOUD = serverCloud
                SERVER_CLOUD_DOMAIN = serverCloud
            End If

            ' ESCO IN MODALITA ONLINE CON IL CARD READER
            Dim rpres As Boolean
            Dim readerName As String
            Dim RdrObj As TReaderObject
            Dim rl As ArrayList

            Me.Text += " : " + Application.ProductVersion
            ' Timer1 starts the periodic reachability check through bkgPing.
            Me.Timer1.Enabled = True

            Me.oldColor = Me.StatusFooter.BackColor

            'Check if PC/SC system is available
            InitPCSC()


            mReaderList = New ArrayList
            ' The lock object is replaced here before any reader or thread can use it.
            mCriticalSection = New Object
            mReaderListThread = New TReaderListThread()

            'Initialize the thread and hook the OnChange event
            AddHandler mReaderListThread.ReaderListChanged, AddressOf ReaderListChanged
            'Create and start the thread
            mReaderListThreadThread = New Thread(AddressOf mReaderListThread.ThreadProc)
            'This is needed for PC/SC calls to work properly
            mReaderListThreadThread.SetApartmentState(ApartmentState.MTA)
            ' A background thread does not keep the process alive when the window closes.
            mReaderListThreadThread.IsBackground = True
            mReaderListThreadThread.Start()

            'Create Reader list - this code is needed to properly initialize the reader list box data source

            rl = New ArrayList
            'Get list of available readers
            GetPCSCReaderList(rl)
            'Create a reader object for each of them
            For Each readerName In rl
                rpres = False
                For Each RdrObj In mReaderList
                    If RdrObj.ReaderName = readerName Then
                        rpres = True
                    End If
                Next
                If Not rpres Then
                    ' Readers found at startup get the same setup as those UpdatePCSCReaderList
                    ' adds later.
                    RdrObj = New TReaderObject(readerName, mPCSCDeviceContext)
                    AddHandler RdrObj.CardStateChanged, AddressOf CardStateChanged
                    mReaderList.Add(RdrObj)
                    RdrObj.Start()
                End If
            Next
            If (mReaderList.Count > 0) Then
                ' I keep the card reader router closed

                Me.ToolStripCardReaderText = "CardReader Connected"
                Me.ToolStripCardReader.Text = Me.ToolStripCardReaderText + " " + Me.ToolStripSmartCardTypeText
            End If

            'qui gestico il cambiamento di stato offline per la mappa
            'make hooking into Network status event so that app will know when network status is changed
            AddHandler Me.myNetworkAvailabilityChanged, AddressOf Me.CallbackNetworkChange
            ' The private event is used once for the first page load below. The system event
            ' handles later changes of network availability.
            AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf CallbackNetworkChange

            ' the first page: the login page when the portal answers, else the offline page
            RaiseEvent myNetworkAvailabilityChanged(Me, CType(Activator.CreateInstance(GetType(NetworkAvailabilityEventArgs), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Object() {test()}, Nothing), NetworkAvailabilityEventArgs))



            LogMessage("network availability : " + My.Computer.Network.IsAvailable.ToString(), Color.Black, True, False)
            ' la disponibilita di rete viene gestita direttamente dai metodi di javascript

        Catch ex As Exception
            LogMessage("Form1_Load : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Private Sub Form1_FormClosing(sender As System.Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Disconnects the selected reader and releases the PC/SC context before the window closes.
        ' Each LogResult reports uiRet from SCDisconnect, because the results of SCardCancel and
        ' SCardReleaseContext are not kept.
        Try
            LogMessage("Form1_FormClosing ", Color.Pink, True, True)

            Dim uiRet As UInteger

            'Disconnect from card if connected
            If (Me.ReaderListBox.SelectedIndex > -1) Then
                Dim ReaderObject As TReaderObject = CType(Me.ReaderListBox.Items(Me.ReaderListBox.SelectedIndex), TReaderObject)
                uiRet = ReaderObject.SCDisconnect()
                LogResult("SCardDisconnect", uiRet)
                PCSC.TPCSC.SCardCancel(mPCSCDeviceContext)
                LogResult("SCardCancel", uiRet)
                PCSC.TPCSC.SCardReleaseContext(mPCSCDeviceContext)
                LogResult("SCardReleaseContext", uiRet)
            End If

        Catch ex As Exception
            LogMessage("Form1_FormClosing : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' RESTITUISCE INFORMAZIONI SULL'UTENTE LOGGATO NEL FORMATO RICHIESTO DAL SOFTWARE
    Public Function SetSoftwareCardFromPage(ByVal Val)

        ' Val is a late-bound script object. idutente becomes both owner and licence id, and these
        ' fields are encoded into every card the page asks to write afterwards.
        SoftwareCard.mcGruppo = Val.idgruppo
        SoftwareCard.mcProprietario = Val.idutente
        SoftwareCard.mcIdLicenza = Val.idutente
        SoftwareCard.mcCliente = Val.ragsoc

    End Function

    'RICERCA TUTTE LE CARD DELLO STESSO PROPRIETARIO
    Public Function SetCardIdUtente(ByVal tipo As String)
        ' Restamps the current user as owner: 3 characters at offset 35 for "giftcard" and at 29
        ' for "eyes", both in the 1 to 999999 encoding. Any other tipo changes nothing, and the
        ' card is written only when a user is logged in.
        Try

            LogMessage("SetCardIdUtente : updateCard ", Color.Pink, True, True)
            Dim cidutente As String = ComprimiCampo(CampoNumeroCodificato(SoftwareCard.mcProprietario, 1, 999999, 1), 3)

            If sState = "available" Then

                Select Case tipo
                    Case "giftcard"
                        ' ATTUALIZZA LA ACCESS CARD
                        ContenutoAccessCARD = ScriviDatiToMemory(35, 3, cidutente, ContenutoAccessCARD)
                        If islogged = True Then
                            ConnectCard()
                            DoWriteCard(ContenutoAccessCARD, 255, strPinGiftCard)
                        End If

                    Case "eyes"
                        ' ATTUALIZZA LA EYES CARD
                        ContenutoCard = ScriviDatiToMemory(29, 3, cidutente, ContenutoCard)
                        If islogged = True Then
                            ConnectCard()
                            DoWriteCard(ContenutoCard, 1020, strPinEyesCard)
                        End If

                End Select

            Else
                LogMessage("card non inserita", Color.Black, True, False)
                WebBrowser1.Document.InvokeScript("showAlert", New Object() {"La card non è inserita nel lettore."})
            End If
        Catch ex As Exception
            LogMessage("SetCardIdUtente : " + ex.Message, Color.Red, True, False)
        End Try

    End Function

    ' riconosce una accessCard o una giftcard e setta le info nella pagina corrente
    Private Function ReadSoftwareCard() As Boolean
        ' legge la access card dalla memoria
        ' legge l'id utente e preleva le informazioni in locale
        ' se non esistono allora effettuo la ricerca su web

        Dim sw As String = LeggiDatiFromMemory(40, 10, ContenutoAccessCARD)

        If (sw = "BsO39McCus") Then

            SoftwareCard.mcGruppo = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(50, 1, ContenutoAccessCARD), 1), 1, 255, 1)
            SoftwareCard.mcProprietario = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(51, 2, ContenutoAccessCARD), 2), 1, 9999, 1)
            SoftwareCard.mcNegozio = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(53, 1, ContenutoAccessCARD), 1), 1, 255, 1)
            SoftwareCard.mcTipoSW = LeggiDatiFromMemory(54, 1, ContenutoAccessCARD)
            SoftwareCard.mcVersioneSW = LeggiDatiFromMemory(55, 3, ContenutoAccessCARD)
            SoftwareCard.mcIdLicenza = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(58, 3, ContenutoAccessCARD), 3), 1, 999999, 1)
            SoftwareCard.mcCliente = LeggiDatiFromMemory(63, 25, ContenutoAccessCARD)

            Dim j As Integer
            Dim t As Integer

            j = 0
            t = 0
            While j < 30
                SoftwareCard.msPermessi(j) = New MasterPermessi()
                With SoftwareCard.msPermessi(j)
                    ' Each entry takes 4 characters starting at 90: a 2-character code, a
                    ' 1-character type and a 1-character rights digit. t grows by 4, so the 30th
                    ' entry starts at 206 and ends at 209.
                    .Codice = CampoNumeroDeCodificato(DeComprimiCampo(LeggiDatiFromMemory(90 + t, 2, ContenutoAccessCARD), 2), 1, 9999, 1)
                    .Tipo = LeggiDatiFromMemory(92 + t, 1, ContenutoAccessCARD)
                    Dim lettscriv As String

                    lettscriv = LeggiDatiFromMemory(93 + t, 1, ContenutoAccessCARD)
                    ' "1" grants reading only, "2" adds writing, "3" adds points as well, and any
                    ' other digit falls back to reading and writing without points.
                    Select Case lettscriv
                        ' C CHIP, A ACCESS SOFTWARE
                        ' C non può programmare, A può programmare
                        ' 1 solo lettura, 2 lettura e scrittura, 3 lettura, scrittura e assegnazione punti

                        Case "1"
                            .Lettura = True
                            .Scrittura = False
                            .Punti = False
                        Case "2"
                            .Lettura = True
                            .Scrittura = True
                            .Punti = False
                        Case "3"
                            .Lettura = True
                            .Scrittura = True
                            .Punti = True
                        Case Else
                            .Lettura = True
                            .Scrittura = True
                            .Punti = False
                    End Select

                End With

                j = j + 1
                t = t + 4
            End While

            ' The client name is URL-encoded because it is free text from the card; the GUID keeps
            ' the browser from reusing a cached page.
            Dim windowUrl As String = SERVER_URL + "check.php?cloudspace=" + EyescCloudSpace + "&action=checkaccesscard" + "&idutente=" + SoftwareCard.mcProprietario + "&idgruppo=" + SoftwareCard.mcGruppo + "&ragsoc=" + System.Net.WebUtility.UrlEncode(SoftwareCard.mcCliente) + "&refreshToken=" + System.Guid.NewGuid.ToString()

            LogMessage(windowUrl, Color.Black, True, False)

            If (ModalitaOffLine) Then windowUrl = SERVER_URL + "start.html"
            Me.WebBrowser1.Navigate(windowUrl)
            LogMessage(windowUrl, Color.Green, True, False)

        Else
            ReadSoftwareCard = False
            LogMessage("IL CODICE NON CORRISPONDE", Color.Black, True, False)
        End If

    End Function

    Private Sub WebBrowser1_DocumentCompleted(sender As System.Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        ' Set again after each load so the new page's script can call this form.
        WebBrowser1.ObjectForScripting = Me
    End Sub

    Private Sub Label1_Click(sender As System.Object, e As System.EventArgs) Handles Label1.Click
        ' Clicking this label resets the inserted gift card.
        resettaGiftCard()
    End Sub

    Private Sub Label2_Click(sender As System.Object, e As System.EventArgs) Handles Label2.Click
        ' Clicking this label resets the inserted family card.
        resettaEyesCard()
    End Sub

    ' QUESTO METODO SERVE DA PULSANTE QUANDO AGGIORNO ARCHIVIO ED INSERISCONO NUOVA ACCESSCARD
    Public Sub CreaAccessCard(ByVal codice As String, ByVal ragsoc As String, ByVal gruppo As String)
        ' Turns a blank 255-byte chip into an access card. The factory PIN is verified and changed
        ' into the access PIN. The fields are then written one by one through ScriviDatiToCard at
        ' the offsets ReadSoftwareCard decodes. All 30 permission slots are blanked before the
        ' first two get the group and owner entries.
        Try
            LogMessage("CreaAccessCard", Color.Pink, True, True)

            ConnectCard()

            LogMessage("PIN TEST", Color.Black, True, False)

            'Perform a PIN test
            lReturn = Me.DoPinTest(strPinVuotoChipPiccolo, 3)
            LogMessage("FINE  - PIN TEST (" + lReturn.ToString() + ")", Color.Black, True, False)

            'Change PIN identified by MCARD_PIN_ID_LOCAL
            LogMessage("CAMBIO PIN", Color.Black, True, False)

            lReturn = MCardChangePIN(hMCard, 0, strPinVuotoChipPiccolo, 3, strPinAccessCard, 3)
            LogMessage("FINE  - CAMBIO PIN (" + lReturn.ToString() + ")", Color.Black, True, False)

            Dim y As Integer
            Dim z As Integer

            Me.ScriviDatiToCard(40, 10, CampiStringa("BsO39McCus", 10)) ' OGNI LETTERA = BYTE

            Me.ScriviDatiToCard(50, 1, ComprimiCampo(CampoNumeroCodificato(gruppo, 1, 255, 1), 1))


            Me.ScriviDatiToCard(51, 2, ComprimiCampo(CampoNumeroCodificato(codice, 1, 9999, 1), 2))
            ' The shop field is set to 1 here, whereas CreaAccessCardFromGiftCard sets it to 2.
            Me.ScriviDatiToCard(53, 1, ComprimiCampo(CampoNumeroCodificato(1, 1, 255, 1), 1))


            ' The licence field carries the same code as the owner field, in its 3-character form.
            Me.ScriviDatiToCard(58, 3, ComprimiCampo(CampoNumeroCodificato(codice, 1, 999999, 1), 3))
            Me.ScriviDatiToCard(63, 25, CampiStringa(ragsoc, 25))

            'resetta i dati delle configurazioni card
            y = 0
            z = 0
            ' Every slot gets code 0, type "C" and rights "1", that is 30 small writes of three
            ' fields each, each preceded by a PIN check.
            While y < 30
                Me.ScriviDatiToCard(90 + z, 2, ComprimiCampo(CampoNumeroCodificato(0, 1, 9999, 1), 2))
                Me.ScriviDatiToCard(92 + z, 1, "C")
                Me.ScriviDatiToCard(93 + z, 1, "1")
                y = y + 1
                z = z + 4
            End While

            'permessi della card creata

            Me.ScriviDatiToCard(90, 2, ComprimiCampo(CampoNumeroCodificato(gruppo, 1, 9999, 1), 2)) ' MCATEGORIE.mcCId
            Me.ScriviDatiToCard(92, 1, "G") ' "G" = UN GRUPPO DI CARDS OMOGENEI PER TIPO DI SOFTWARE
            Me.ScriviDatiToCard(93, 1, "3") ' 1 = SOLO LETTORE, 2 = LETTORE E SCRITTORE, 3 = LETTORE, SCRITTORE E ASSEGNA PUNTI

            Me.ScriviDatiToCard(94, 2, ComprimiCampo(CampoNumeroCodificato(codice, 1, 9999, 1), 2))  'MCATEGORIE.mcUtente
            Me.ScriviDatiToCard(96, 1, "P")
            Me.ScriviDatiToCard(97, 1, "3")


            ' With a user logged in, the card is read into ContenutoAccessCARD and written back
            ' with the access PIN, which DoWriteCard writes from offset 40.
            If islogged Then
                LogMessage(" PROVA DI SCRITTURA ACCESS CARD", Color.Black, True, False)
                ConnectCard()
                DoReadCard(255)
                DoWriteCard(ContenutoAccessCARD, 255, strPinAccessCard)
                LogMessage(" FINE _____ PROVA DI SCRITTURA ACCESS CARD", Color.Black, True, False)
            End If

        Catch ex As Exception
            ' Errors here are shown in a message box rather than logged.
            MsgBox(ex.Message)
        End Try


    End Sub

    ' QUESTO METODO SERVE DA PULSANTE QUANDO AGGIORNO ARCHIVIO ED INSERISCONO NUOVA ACCESSCARD
    Public Sub CreaAccessCardFromGiftCard(ByVal codice As String, ByVal ragsoc As String, ByVal gruppo As String)

        ' Converts a gift card into an access card. It matches CreaAccessCard except that it
        ' starts from the gift PIN, sets the shop field to 2 and gives the first permission slot
        ' rights "2".
        Try
            LogMessage("CreaAccessCardFromGiftCard ", Color.Pink, True, True)

            ConnectCard()

            Dim codicePIN As String = strPinGiftCard
            'Perform a PIN test
            LogMessage("PIN TEST", Color.Black, True, False)

            lReturn = Me.DoPinTest(codicePIN, 3)
            LogMessage("FINE  - PIN TEST (" + lReturn.ToString() + ")", Color.Black, True, False)

            'Change PIN identified by MCARD_PIN_ID_LOCAL
            LogMessage("CAMBIO PIN", Color.Black, True, False)

            lReturn = MCardChangePIN(hMCard, 0, codicePIN, 3, strPinAccessCard, 3)
            LogMessage("FINE  - CAMBIO PIN (" + lReturn.ToString() + ")", Color.Black, True, False)


            Me.ScriviDatiToCard(40, 10, CampiStringa("BsO39McCus", 10)) ' OGNI LETTERA = BYTE

            Me.ScriviDatiToCard(50, 1, ComprimiCampo(CampoNumeroCodificato(gruppo, 1, 255, 1), 1))
            Me.ScriviDatiToCard(51, 2, ComprimiCampo(CampoNumeroCodificato(codice, 1, 9999, 1), 2))
            Me.ScriviDatiToCard(53, 1, ComprimiCampo(CampoNumeroCodificato(2, 1, 255, 1), 1))

            Me.ScriviDatiToCard(58, 3, ComprimiCampo(CampoNumeroCodificato(codice, 1, 999999, 1), 3))
            Me.ScriviDatiToCard(63, 25, CampiStringa(ragsoc, 25))

            'resetta i dati delle configurazioni card
            Dim y As Integer

            y = 0
            Dim z As Integer

            z = 0
            While y < 30
                Me.ScriviDatiToCard(90 + z, 2, ComprimiCampo(CampoNumeroCodificato(0, 1, 9999, 1), 2))
                Me.ScriviDatiToCard(92 + z, 1, "C")
                Me.ScriviDatiToCard(93 + z, 1, "1")
                y = y + 1
                z = z + 4
            End While

            ' impostazioni varie della card
            Me.ScriviDatiToCard(90, 2, ComprimiCampo(CampoNumeroCodificato(gruppo, 1, 9999, 1), 2)) ' MCATEGORIE.mcCId
            Me.ScriviDatiToCard(92, 1, "G") ' "G" = UN GRUPPO DI CARDS OMOGENEI PER TIPO DI SOFTWARE
            Me.ScriviDatiToCard(93, 1, "2") ' 1 = SOLO LETTORE, 2 = LETTORE E SCRITTORE, 3 = LETTORE, SCRITTORE E ASSEGNA PUNTI

            Me.ScriviDatiToCard(94, 2, ComprimiCampo(CampoNumeroCodificato(codice, 1, 9999, 1), 2))  'MCATEGORIE.mcUtente
            Me.ScriviDatiToCard(96, 1, "P")
            Me.ScriviDatiToCard(97, 1, "3")


            If islogged Then
                LogMessage(" PROVA DI SCRITTURA ACCESS CARD", Color.Black, True, False)
                ConnectCard()
                DoReadCard(255)
                DoWriteCard(ContenutoAccessCARD, 255, strPinAccessCard)
                LogMessage(" FINE _____ PROVA DI SCRITTURA ACCESS CARD", Color.Black, True, False)
            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    Public Sub CambiaPin(ByVal OLDPIN As String, ByVal NEWPIN As String)

        ' Both PINs arrive as hexadecimal text and become one byte per two digits, so "A1B2"
        ' becomes Chr(161) and Chr(178). With an odd length, the last Mid returns "", which
        ' ConvertPIN turns into 0, so "ABC" gives Chr(171) and Chr(192). The converted old PIN is
        ' verified and then changed, using each result's length.
        Try
            LogMessage("CambiaPin", Color.Pink, True, True)

            ConnectCard()

            Dim i As Integer
            Dim tstr As String '
            Dim res As String

            'conversioni da char a integer del

            tstr = OLDPIN
            res = ""
            For i = 1 To (OLDPIN.Length) Step 2
                res = res + Chr(16 * ConvertPIN(Mid(tstr, i, 1)) + ConvertPIN(Mid(tstr, i + 1, 1)))
            Next
            OLDPIN = res

            tstr = NEWPIN
            res = ""
            For i = 1 To (NEWPIN.Length) Step 2
                res = res + Chr(16 * ConvertPIN(Mid(tstr, i, 1)) + ConvertPIN(Mid(tstr, i + 1, 1)))
            Next
            NEWPIN = res

            'Perform a PIN test
            LogMessage("PIN TEST", Color.Pink, True, True)

            lReturn = Me.DoPinTest(OLDPIN, OLDPIN.Length)
            LogMessage("FINE  - PIN TEST (" + lReturn.ToString() + ")", Color.Pink, True, True)


            'Change PIN identified by MCARD_PIN_ID_LOCAL
            LogMessage("CAMBIO PIN", Color.Black, True, True)
            lReturn = MCardChangePIN(hMCard, 0, OLDPIN, (OLDPIN.Length), NEWPIN, (NEWPIN.Length))
            LogMessage("FINE  - CAMBIO PIN (" + lReturn.ToString() + ")", Color.Pink, True, True)


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    Private Function ScriviDatiToCard(ByVal startPosition As Integer, ByVal lunghezza As Integer, ByVal stringa As String)

        ' Each call verifies the access PIN again before writing. The string goes through Encode
        ' and then lunghezza bytes are written at startPosition, using the same offset numbering
        ' as DoWriteCard's 40.
        lReturn = Me.DoPinTest(strPinAccessCard, 3)

        ' QUI NEL LUNGHEZZA ALLA FINE CI ENTRA LA STESSA STRINGA
        Dim s As String = Encode(stringa)
        lReturn = MCardWriteMemory(hMCard, 0, startPosition, s, lunghezza)

        Return lReturn

    End Function

    Private Sub WebBrowser1_Navigated(sender As Object, e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles WebBrowser1.Navigated

        ' Switches the application offline when the page just loaded shows that the portal did not
        ' answer. The browser shows its own error pages under res: addresses, and a page from the
        ' portal's host without "mycontainer" in its text also counts. An address shorter than 3
        ' characters throws and is only logged.
        Try

            LogMessage("WebBrowser1_Navigated ", Color.Pink, True, True)

            LogMessage("WebBrowser1_Navigated url : " + Me.WebBrowser1.Document.Url.ToString(), Color.Black, True, False)

            If (Me.WebBrowser1.Document.Url.ToString().Substring(0, 3) = "res" And ModalitaOffLine = False) Then
                ' Clearing primocheck here leaves OnWork's first-check switch with nothing more to
                ' do.
                primocheck = False
                SetModalitaOffline(True)
                Me.WebBrowser1.Navigate(SERVER_URL + "serveroffline.html")
                Exit Sub
            End If

            If (Me.WebBrowser1.Document.Url.ToString <> "about:blank") Then


                Dim resp = ClassNameExists("mycontainer")


                LogMessage(Me.WebBrowser1.Document.Domain.ToString + " " + resp.ToString, Color.Black, True, False)

                ' The domain is compared with the host part of SERVER_CLOUD_DOMAIN, so pages from
                ' other sites never trigger the switch.
                If ((Me.WebBrowser1.Document.Domain.ToString = New Uri(SERVER_CLOUD_DOMAIN).Host) And (resp = False)) AndAlso (ModalitaOffLine = False) Then
                    primocheck = False
                    SetModalitaOffline(True)
                    Me.WebBrowser1.Navigate(SERVER_URL + "serveroffline.html")
                End If

            End If

        Catch ex As Exception
            LogMessage("WebBrowser1_Navigated : " + ex.Message, Color.Red, True, False)
        End Try


    End Sub

    ' CONTROLLA CHE LA PAGINA INBOUND abbia la corretta classname
    Private Function ClassNameExists(ByVal classname As String)

        ' Searches the whole page source, ignoring case, so "mycontainer" anywhere in the text
        ' counts, not only inside a class attribute. Any error while reading the page returns
        ' False.
        Try
            LogMessage("ClassNameExists ", Color.Pink, True, True)

            ' VERIFICO SE SIA CARICATA LA PAGINA GIUSTA SULLA BASE DEL NOME DELLO SPAZIO ASSEGNATO

            If (InStr(Me.WebBrowser1.DocumentText, classname, CompareMethod.Text) <> 0) Then

                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LogMessage("ClassNameExists : " + ex.Message, Color.Red, True, False)
            Return False
        End Try

    End Function


    Private Sub WebBrowser1_Navigating(sender As Object, e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating

        ' Every navigation of the main browser also starts a reachability check when none is
        ' running.
        If Not bkgPing.IsBusy Then
            bkgPing.RunWorkerAsync()
        End If


    End Sub

    ' SCRIVE NEL PANNELLO DI LOG E INVIA GLI ERRORI AL SERVER
    Public Sub LogMessage(ByVal Msg As String, ByVal FontColor As Color, ByVal LineBreak As Boolean, ByVal Bold As Boolean)

        ' from another thread (the 5-second check, the offline update): on the window's thread
        If InvokeRequired Then
            ' BeginInvoke queues the message on the window's thread and returns at once, so worker
            ' threads never wait on the log.
            BeginInvoke(New SetTextCallback(AddressOf LogMessage), Msg, FontColor, LineBreak, Bold)
            Exit Sub
        End If

        Try
            Control.CheckForIllegalCrossThreadCalls = False

            ' The caret is moved to the end so the font and color set below apply to the text
            ' appended next.
            Memo.SelectionStart = Memo.Text.Length

            If Bold Then
                Memo.SelectionFont = New Font("Arial", 8.25!, FontStyle.Bold)
            Else
                Memo.SelectionFont = New Font("Arial", 8.25!, FontStyle.Regular)
            End If

            Memo.SelectionColor = FontColor

            If LineBreak Then
                Msg += Environment.NewLine
            End If

            Select Case debugModeType
                Case "ERROR"
                    ' In "ERROR" mode only red messages reach the panel, each prefixed with the
                    ' licence id.
                    If FontColor = Color.Red Then
                        Memo.AppendText("[" + SoftwareCard.mcIdLicenza + "] " + Msg)
                        Memo.SelectionStart = Memo.Text.Length
                        Memo.ScrollToCaret()
                    End If
                Case "ALL"
                    ' In "ALL" mode every message is shown in black, whatever color was passed.
                    Memo.SelectionColor = Color.Black
                    Memo.AppendText("[" + SoftwareCard.mcIdLicenza + "] " + Msg)
                    Memo.SelectionStart = Memo.Text.Length
                    Memo.ScrollToCaret()
            End Select

            ' Red messages go to save_errors.php through the second browser, WebBrowserDebug,
            ' while online, so the page in WebBrowser1 is not replaced. That browser has no
            ' Navigating handler, so these posts start no reachability check.
            If Not ModalitaOffLine AndAlso FontColor = Color.Red Then
                Try
                    Dim param As String = "idutente=" + SoftwareCard.mcIdLicenza + "&err=" + Msg
                    Dim postDatabyte() As Byte = Encoding.ASCII.GetBytes(param)
                    Dim link As String = SERVER_URL + "save_errors.php"
                    ' This inner catch ignores posting failures, so a failed upload never produces
                    ' another red log line.
                    WebBrowserDebug.Navigate(link + "?refreshToken=" + System.Guid.NewGuid.ToString(), "_self", postDatabyte, "Content-Type: application/x-www-form-urlencoded")
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ' CONTROLLA LA RAGGIUNGIBILITA' DEL SERVER E CAMBIA LA MODALITA'
    Private Sub OnWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)

        ' Runs on the worker thread. When the server answers and the application was offline, it
        ' switches online and loads start.php. When the server does not answer and the application
        ' was online, it switches offline and loads the offline page. Navigate goes through Invoke
        ' because the browser belongs to the window's thread.
        Try
            If test() Then
                If ModalitaOffLine Then
                    SetModalitaOffline(False)
                    Invoke(New MethodInvoker(Sub() WebBrowser1.Navigate(SERVER_URL + "start.php")))
                End If
                ' Repeating the switch on every successful check also resets the footer to the
                ' online color.
                SetModalitaOffline(False)
            Else
                If Not ModalitaOffLine Then
                    SetModalitaOffline(True)
                    Invoke(New MethodInvoker(Sub() WebBrowser1.Navigate(SERVER_URL + "serveroffline.html")))
                    LogMessage(SERVER_URL + "serveroffline.html", Color.Black, True, False)
                End If

                ' primocheck is cleared the first time the application switches offline.
                If primocheck And Not ModalitaOffLine Then
                    SetModalitaOffline(True)
                    Invoke(New MethodInvoker(Sub() WebBrowser1.Navigate(SERVER_URL + "serveroffline.html")))
                    LogMessage(SERVER_URL + "serveroffline.html", Color.Black, True, False)
                    primocheck = False
                End If
            End If

        Catch ex As Exception
            LogMessage("OnWork : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    Public Function test() As Boolean

        ' Returns True when app-check.htm can be fetched from SERVER_CLOUD. GetResponse throws for
        ' DNS errors, timeouts and 4xx or 5xx replies, and any exception gives False. The default
        ' WebRequest timeout is 100 seconds, so a silent server can hold the caller that long.
        Try
            Dim sr As StreamReader
            Dim risposta As String
            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(SERVER_CLOUD + "app-check.htm")
            Dim response As System.Net.WebResponse = request.GetResponse()
            sr = New StreamReader(response.GetResponseStream())
            risposta = sr.ReadToEnd()
            response.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick

        Try
            ' The IsBusy check keeps ticks from starting a second check while one is still
            ' running.
            If Not bkgPing.IsBusy Then
                bkgPing.RunWorkerAsync()
            End If
        Catch ex As Exception
            LogMessage("Timer1_Tick : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ''' <summary>
    ''' Image of the 1020-byte card, filled by DoReadCard(1020). ScriviDatiToMemory returns a
    ''' changed copy, so each edit must be stored back here before DoWriteCard sends the image.
    ''' </summary>
    Private ContenutoCard As String
    ''' <summary>
    ''' Image of the 255-byte card, filled by DoReadCard(255) and blanked to spaces by
    ''' azzeraSoftwareCard. Gift and access layouts share this one buffer.
    ''' </summary>
    Private ContenutoAccessCARD As String

    Private drag As Boolean
    Private mousex As Integer
    Private mousey As Integer

    Private strPinCard512 As String
    ''' <summary>
    ''' PIN strings passed to DoPinTest and DoWriteCard. Comparing the PIN with strPinAccessCard is
    ''' what makes DoWriteCard skip the first 39 bytes.
    ''' </summary>
    Private strPinAccessCard As String
    Private strPinGiftCard As String
    Private strPinEyesCard As String
    Private strPinVuotoChipGrande As String
    Private strPinVuotoChipPiccolo As String

    ''' <summary>
    ''' mMCardContext comes from MCardInitialize and is ended by MCardShutdown. hMCard comes from
    ''' MCardConnect and is ended by MCardDisconnect; every PIN, read and write call goes through
    ''' it.
    ''' </summary>
    Private mMCardContext As IntPtr
    Private hMCard As IntPtr
    Private strRdrLst As String
    ''' <summary>
    ''' Status of the last MCard call, shared by all card methods. It also receives DoPinTest's
    ''' Boolean as -1 or 0.
    ''' </summary>
    Private lReturn As Long
    Private CardTypeName() As String
    ''' <summary>
    ''' Set by modalitaSilente. While True, DoCardTest identifies the card but does not read it.
    ''' </summary>
    Private cambioPinAction As Boolean

    ' VERIFICA LA CONNESSIONE DI RETE COSTANTEMENTE IN BACKGROUND
    Private bkgPing As BackgroundWorker
    Private bkgUpdate As BackgroundWorker

    ''' <summary>
    ''' Matches LogMessage's signature so that BeginInvoke can call it back on the window's thread.
    ''' </summary>
    Private Delegate Sub SetTextCallback(ByVal Msg As String, ByVal FontColor As Color, ByVal LineBreak As Boolean, ByVal Bold As Boolean)

    <DllImport("urlmon.dll")> _
    Private Shared Function CoInternetSetFeatureEnabled(ByVal FeatureEntry As Integer, <MarshalAs(UnmanagedType.U4)> ByVal dSFlags As Integer, ByVal eEnable As Boolean) As <MarshalAs(UnmanagedType.Error)> Integer
    End Function


    Private KEYCRYPT As String

    '''''''''----------------

    Private oldColor As System.Drawing.Color
    Private ToolStripCardReaderText As String
    Private ToolStripSmartCardTypeText As String
    ''' <summary>
    ''' Set when an available card starts being processed and cleared through EndMemoryCardProcess.
    ''' </summary>
    Private IsinProcess As Boolean = False

    ' dimensione valore dati
    Const DS = 21
    ' stringa di separatore di spazio
    Const SP = 2 ' stringa di separatore di spazio

    'Reader List
    'This array contains all readers connected to the computer.
    Private mPCSCDeviceContext As IntPtr
    ''' <summary>
    ''' One TReaderObject per connected reader, bound to ReaderListBox as its data source. Changes
    ''' happen under mCriticalSection.
    ''' </summary>
    Private mReaderList As ArrayList
    ''' <summary>
    ''' Lock shared by the card-state, reader-list, reset and result-logging code so that reader
    ''' events do not interleave.
    ''' </summary>
    Private mCriticalSection As Object
    ''' <summary>
    ''' The thread object raises ReaderListChanged. Form1_FormClosed stops it through Terminated and
    ''' the Thread handle next to it.
    ''' </summary>
    Private mReaderListThread As TReaderListThread
    Private mReaderListThreadThread As Thread
    Private mPCSCRaw As TPCSC

    ' --------------------

    Private Sub TimerUpdateOffline_Tick(sender As System.Object, e As System.EventArgs) Handles TimerUpdateOffline.Tick

        ' The flag is cleared before the thread starts, so later ticks do not start a second
        ' update. RequestUpdateDBOffline sets it again on failure, which lets a later tick retry.
        ' The thread is STA because the update creates a COM object.
        Try

            If (RichiestoAggiornamentoDBOffline = True) Then

                RichiestoAggiornamentoDBOffline = False

                LogMessage("richiedo aggiornamento database offline con thread alternativo", Color.Green, True, False)

                Dim t As New Thread(AddressOf RequestUpdateDBOffline)
                t.SetApartmentState(ApartmentState.STA)
                t.Start()

            End If

        Catch ex As Exception
            LogMessage("TimerUpdateOffline_Tick : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

    ' AGGIORNA IL DATABASE OFFLINE IN SERVER ONLINE RESTITUISCE LE QUERY UTILI AL POST AGGIORNAMENTO
    Public Sub RequestUpdateDBOffline()

        ' Runs on its own thread and does nothing unless a user is logged in. It posts the MD5 of
        ' the owner id to webservice.php on SERVER_CLOUD, which is used even in offline mode. The
        ' reply is run as update commands, then CloudOfflineDb.mdb is compacted into a new file
        ' that takes its place.
        Try
            If islogged Then

                LogMessage("RequestUpdateDBOffline ", Color.Pink, True, True)
                LogMessage("chiamo il webservice", Color.Black, True, False)

                Dim key As String
                Using md5Hash As MD5 = MD5.Create()
                    key = GetMd5Hash(md5Hash, SoftwareCard.mcProprietario).ToString()
                End Using

                LogMessage(SoftwareCard.mcProprietario + " -> md5 ->" + key, Color.Black, True, False)


                'Create New Request Object Webservice
                Dim Datarequest As System.Net.WebRequest = System.Net.WebRequest.Create(SERVER_CLOUD + "webservice.php")

                Dim param As String = "code=" + key

                'Parmeter to Post
                Dim postDatabyte() As Byte = Encoding.ASCII.GetBytes(param)

                ' SET request options : Post data
                Datarequest.Method = "POST"
                Datarequest.ContentType = "application/x-www-form-urlencoded"
                ' ContentLength must be set before GetRequestStream is called.
                Datarequest.ContentLength = postDatabyte.Length


                'Post Parameter to server side
                Dim dataStream As Stream = Datarequest.GetRequestStream()
                dataStream.Write(postDatabyte, 0, postDatabyte.Length)
                dataStream.Close()

                ' Get response  
                Dim Dataresponse As System.Net.WebResponse = Datarequest.GetResponse()
                Dim readerTmp As String = ""

                ' Get the stream containing content returned by the server.  
                Using sr = New StreamReader(Dataresponse.GetResponseStream())
                    readerTmp = sr.ReadToEnd()
                End Using

                LogMessage("eseguo le query: " + readerTmp, Color.Black, True, False)

                'READ DATABASE QUERY AND EXECUTE 
                executeUpdateDBSQL(readerTmp)

                LogMessage("chiamata andata", Color.Black, True, False)

                ' QUI COLL'ARCHIVIO CAMBIATO COPRO E RINOMITO
                Try
                    Dim jetEng As JRO.JetEngine = Activator.CreateInstance(Marshal.GetTypeFromCLSID(New Guid("DE88C160-FF2C-11D1-BB6F-00C04FAE22DA")))

                    ' An old CloudOfflineDbNew.mdb is deleted first, because CompactDatabase fails
                    ' when its target file already exists.
                    If (IO.File.Exists(configEyesCard.dbpath + "\CloudOfflineDb.mdb")) Then
                        If (IO.File.Exists(configEyesCard.dbpath + "\CloudOfflineDbNew.mdb")) Then
                            IO.File.Delete(configEyesCard.dbpath + "\CloudOfflineDbNew.mdb")
                        End If
                    End If

                    jetEng.CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + configEyesCard.dbpath + "\CloudOfflineDb.mdb;Jet OLEDB:Database Password=" + DBOfflinePwd + "", _
                                     "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + configEyesCard.dbpath + "\CloudOfflineDbNew.mdb;Jet OLEDB:Engine Type=5;Jet OLEDB:Database Password=" + DBOfflinePwd + "")

                    Try
                        ' The swap runs only after compaction succeeded, since a compaction error
                        ' jumps straight to the catch below.
                        IO.File.Delete(configEyesCard.dbpath + "\CloudOfflineDb.mdb")
                        IO.File.Move(configEyesCard.dbpath + "\CloudOfflineDbNew.mdb", configEyesCard.dbpath + "\CloudOfflineDb.mdb")

                    Catch ex As Exception
                        LogMessage("Errore nella rinomina del db : " + ex.Message, Color.Red, True, False)
                    End Try

                Catch ex As Exception
                    LogMessage("Errore nella compressione del db : " + ex.Message, Color.Red, True, False)
                End Try

            End If

        Catch ex As Exception
            LogMessage("RequestUpdateDBOffline : " + ex.Message, Color.Red, True, False)
            ' Setting the flag again makes TimerUpdateOffline_Tick retry on a later tick.
            RichiestoAggiornamentoDBOffline = True
        End Try

    End Sub

    ' ESEGUE LE QUERY DI AGGIORNAMENTO DEI DATI OFFLINE
    Public Sub executeUpdateDBSQL(ByVal param As String)

        ' connessione db
        Try
            ' Runs the server's command list on CloudOfflineDb.mdb. Commands are separated by "||"
            ' and each is "TYPE::text", with TYPE matched in upper case. "sql::DELETE FROM
            ' t||CONTA::t" runs one statement and logs one table name. Types other than SQL and
            ' CONTA are ignored.
            LogMessage("executeUpdateDBSQL ", Color.Pink, True, True)

            Dim OdbcConn As String = "Driver={Microsoft Access Driver (*.mdb)};Dbq=" + configEyesCard.dbpath + "\CloudOfflineDb.mdb;Uid=Admin;Pwd=" + DBOfflinePwd + ";"

            Using connection As New OdbcConnection(OdbcConn)

                LogMessage(param, Color.Black, True, False)

                ' An empty reply splits into one empty command, which matches no type and changes
                ' nothing.
                Dim strset() As String = Split(param, "||")

                connection.Open()

                For Each strsql As String In strset

                    ' Only the first two pieces are used, so a statement containing "::" is cut at
                    ' that point. An SQL command with no "::" has no second piece and ends the
                    ' whole run in the outer catch.
                    Dim strset2 As String() = Split(strsql, "::")

                    Select Case strset2(0).ToUpper()

                        ' ESEGUO UNA QUERY DI AGGIORNAMENTO
                        Case "SQL"
                            LogMessage("sql: " + strset2(1), Color.Black, True, False)
                            Dim command As OdbcCommand = New OdbcCommand(strset2(1), connection)
                            Try
                                ' A failing statement is logged and the loop moves on to the next
                                ' command.
                                command.ExecuteNonQuery()
                            Catch ex As Exception
                                LogMessage("ERRORE IN SQL : " + ex.Message, Color.Red, True, False)
                            End Try
                            LogMessage("SQL ESEGUITA : ", Color.Green, True, False)

                        Case "CONTA"
                            LogMessage("TABELLA : " + strset2(1), Color.Black, True, False)

                    End Select

                Next

                connection.Close()

            End Using

        Catch ex As Exception
            LogMessage("executeUpdateDBSQL : " + ex.Message, Color.Red, True, False)
        End Try


    End Sub

    Public Function modalitaSilente(ByVal attivaDisattiva As Boolean, ByVal debugMode As String)

        ' One flag drives both behaviours: while on, DoCardTest identifies cards without reading
        ' them, and with ricreaCard set, card removal leaves the page where it is.
        cambioPinAction = attivaDisattiva
        debugModeType = debugMode
        ricreaCard = attivaDisattiva

    End Function


    Private Sub label_clearlog_Click(sender As System.Object, e As System.EventArgs) Handles label_clearlog.Click
        Memo.Text = ""
        ' The timestamp line is black, so it appears only in "ALL" mode.
        LogMessage("[" + Now + "]", Color.Black, True, False)
    End Sub

    Private Sub label_aprichiudi_Click(sender As System.Object, e As System.EventArgs) Handles label_aprichiudi.Click
        'process the same as the panellog_click
        Try
            LogMessage("label_aprichiudi_Click ", Color.Pink, True, True)

            ' The panel opens to 175 or collapses to 20, like the panel's own click.
            If (Me.PanelLog.Height > 20) Then
                Me.PanelLog.Height = 20
            Else
                Me.PanelLog.Height = 175
            End If
        Catch ex As Exception
            LogMessage("label_aprichiudi_Click : " + ex.Message, Color.Red, True, False)
        End Try

    End Sub

End Class
