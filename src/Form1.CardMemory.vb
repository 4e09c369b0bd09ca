Public Partial Class Form1

    ' ---------------------------------------------------------------- CAMPI DELLA CARD
    ' The card text holds one character per card byte (0-255, in code page 1252, as Chr and Asc make
    ' and read them) and starts at card offset 1, so a field at 1-based position p of the text is the
    ' card's byte p.

    Private Shared ReadOnly CardEncoding As Encoding = Encoding.GetEncoding(1252)

    Private Function LeggiDatiFromMemory(ByVal posizione As Integer, ByVal lunghezza As Integer, ByVal contenuto As String) As String
        Return Mid(contenuto, posizione, lunghezza)
    End Function

    Private Function ScriviDatiToMemory(ByVal posizione As Integer, ByVal lunghezza As Integer, ByVal valore As String, ByVal contenuto As String) As String
        Dim testo As String = If(contenuto, "").PadRight(posizione - 1 + lunghezza)
        Return testo.Substring(0, posizione - 1) + CampiStringa(valore, lunghezza) + testo.Substring(posizione - 1 + lunghezza)
    End Function

    ' The text fitted to the field's length: cut, or filled with spaces.
    Private Function CampiStringa(ByVal testo As String, ByVal lunghezza As Integer) As String
        Return Strings.Left(testo + Space(lunghezza), lunghezza)
    End Function

    ' The text as the card's bytes: a character that no card byte holds becomes "?".
    Private Function Encode(ByVal testo As String) As String
        Return CardEncoding.GetString(CardEncoding.GetBytes(testo))
    End Function

    ' A number in its range (minimo to massimo, in steps of passo) as it goes on the card; 0 outside it.
    Private Function CampoNumeroCodificato(ByVal valore As Object, ByVal minimo As Long, ByVal massimo As Long, ByVal passo As Long) As Long
        Dim numero As Double = Val(valore) / passo
        If numero < minimo Or numero > massimo Then Return 0
        Return CLng(numero)
    End Function

    Private Function CampoNumeroDeCodificato(ByVal numero As Long, ByVal minimo As Long, ByVal massimo As Long, ByVal passo As Long) As Double
        If numero < minimo Or numero > massimo Then Return 0
        Return numero * passo
    End Function

    ' The number packed into nbyte card bytes, most significant first: 1 byte holds up to 255,
    ' 2 up to 9999, 3 up to 999999.
    Private Function ComprimiCampo(ByVal numero As Long, ByVal nbyte As Integer) As String
        Dim campo As String = ""
        For i As Integer = 1 To nbyte
            campo = Chr(CInt(numero Mod 256)) + campo
            numero \= 256
        Next
        Return campo
    End Function

    Private Function DeComprimiCampo(ByVal campo As String, ByVal nbyte As Integer) As Long
        Dim numero As Long = 0
        For Each c As Char In Strings.Left(campo, nbyte)
            numero = numero * 256 + Asc(c)
        Next
        Return numero
    End Function

    ' The fields of an old-layout card, as its layout file lists them (a line each: name;position;length),
    ' in the row text that the page reads, ready for a URL.
    Private Function ReadOldCardFromFile(ByVal contenuto As String, ByVal file As String) As String
        Dim campi As String = "{"
        For Each riga As String In IO.File.ReadAllLines(file)
            Dim parti() As String = riga.Split(";"c)
            If parti.Length < 3 Then Continue For
            campi += """" + parti(0) + """:""" + functions.RemoveSpecialChars(Trim(LeggiDatiFromMemory(CInt(parti(1)), CInt(parti(2)), contenuto))) + ""","
        Next
        Return Net.WebUtility.UrlEncode(campi + """ "":"" ""}")
    End Function

    ' ---------------------------------------------------------------- MCARD
    ' The memory-card library beside winscard.dll. Its buffers are bytes; the program hands them over
    ' as text, one character a byte.

    Private Declare Function MCardInitialize Lib "mcscm.dll" (ByVal hSCardContext As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal szReaderName As String, ByRef phMCardContext As IntPtr, ByRef pdwDllVersion As UInt32) As Int32
    Private Declare Function MCardShutdown Lib "mcscm.dll" (ByVal hMCardContext As IntPtr) As Int32
    Private Declare Function MCardConnect Lib "mcscm.dll" (ByVal hMCardContext As IntPtr, ByVal dwConnectMode As UInt32, ByVal byCardType As Byte, ByRef phMCard As IntPtr) As Int32
    Private Declare Function MCardDisconnect Lib "mcscm.dll" (ByVal hMCard As IntPtr, ByVal dwDisposition As UInt32) As Int32
    Private Declare Function MCardGetAttribBytes Lib "mcscm.dll" Alias "MCardGetAttrib" (ByVal hMCard As IntPtr, ByVal dwAttrId As UInt32, <[In], Out> ByVal pbAttr() As Byte, ByRef pcbAttrLen As UInt32) As Int32
    Private Declare Function MCardReadMemoryBytes Lib "mcscm.dll" Alias "MCardReadMemory" (ByVal hMCard As IntPtr, ByVal bMemZone As Byte, ByVal dwOffset As UInt32, <[In], Out> ByVal pbReadBuffer() As Byte, ByRef pbReadLen As UInt32) As Int32
    Private Declare Function MCardWriteMemoryBytes Lib "mcscm.dll" Alias "MCardWriteMemory" (ByVal hMCard As IntPtr, ByVal bMemZone As Byte, ByVal dwOffset As UInt32, ByVal pbData() As Byte, ByRef pdwDataLen As UInt32) As Int32
    Private Declare Function MCardVerifyPINBytes Lib "mcscm.dll" Alias "MCardVerifyPIN" (ByVal hMCard As IntPtr, ByVal bPinNumber As Byte, ByVal pbBufferWithPIN() As Byte, ByVal bLength As Byte) As Int32
    Private Declare Function MCardChangePINBytes Lib "mcscm.dll" Alias "MCardChangePIN" (ByVal hMCard As IntPtr, ByVal bPinNumber As Byte, ByVal pbBufferWithOldPIN() As Byte, ByVal bOldLength As Byte, ByVal pbBufferWithNewPIN() As Byte, ByVal bNewLength As Byte) As Int32

    ' The first lunghezza characters of the text as card bytes, filled with spaces.
    Private Function CardBytes(ByVal testo As String, ByVal lunghezza As Integer) As Byte()
        Return CardEncoding.GetBytes(CampiStringa(testo, lunghezza))
    End Function

    Private Function MCardGetAttrib(ByVal hMCard As IntPtr, ByVal dwAttrId As UInt32, ByRef pbAttr As String, ByRef pcbAttrLen As UInt32) As Int32
        Dim buffer(CInt(pcbAttrLen) - 1) As Byte
        MCardGetAttrib = MCardGetAttribBytes(hMCard, dwAttrId, buffer, pcbAttrLen)
        pbAttr = CardEncoding.GetString(buffer, 0, CInt(pcbAttrLen))
    End Function

    Private Function MCardReadMemory(ByVal hMCard As IntPtr, ByVal bMemZone As Byte, ByVal dwOffset As UInt32, ByRef pbData As String, ByRef pdwLen As UInt32) As Int32
        Dim buffer(CInt(pdwLen) - 1) As Byte
        MCardReadMemory = MCardReadMemoryBytes(hMCard, bMemZone, dwOffset, buffer, pdwLen)
        pbData = CardEncoding.GetString(buffer, 0, CInt(pdwLen))
    End Function

    Private Function MCardWriteMemory(ByVal hMCard As IntPtr, ByVal bMemZone As Byte, ByVal dwOffset As UInt32, ByVal pbData As String, ByVal dwLen As UInt32) As Int32
        Return MCardWriteMemoryBytes(hMCard, bMemZone, dwOffset, CardBytes(pbData, CInt(dwLen)), dwLen)
    End Function

    Private Function MCardVerifyPIN(ByVal hMCard As IntPtr, ByVal bPinNumber As Byte, ByVal strPin As String, ByVal bLength As Byte) As Int32
        Return MCardVerifyPINBytes(hMCard, bPinNumber, CardBytes(strPin, bLength), bLength)
    End Function

    Private Function MCardChangePIN(ByVal hMCard As IntPtr, ByVal bPinNumber As Byte, ByVal strOldPin As String, ByVal bOldLength As Byte, ByVal strNewPin As String, ByVal bNewLength As Byte) As Int32
        Return MCardChangePINBytes(hMCard, bPinNumber, CardBytes(strOldPin, bOldLength), bOldLength, CardBytes(strNewPin, bNewLength), bNewLength)
    End Function

End Class
