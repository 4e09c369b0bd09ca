Imports System.Runtime.InteropServices

Public Class PCSC
#Region "ConnectionStructures"
    ' The code below specifies the structure to pass parameters to the function IOCTL_INITIATOR_CONNECT.
    ' Initial format:
    '	BYTE byActivePassive;	// 0 for ACTIVE mode, 1 for PASSIVE mode
    '	BYTE byBrTy;			// 0 for 106 kbps.
    ' Format to establish active connection:
    '	BYTE byNext;			// 1 to get the target
    '	BYTE byNFCID3i[10];		// NFCID3i to look for in ACTIVE mode
    ' Format to establish passive connection:
    '	BYTE byNext;			// 1 to get the target
    '	WORD wPollTime;			// Poll time
    ' To get the general bytes received on ATR or ATS:
    '   BYTE byGiLen;           // Length of general bytes to get + 1
    '                           // Must be exactly the number of byte of general bytes + 1
    '                           //  or 0. 0 will return no gi bytes
    '   BYTE byGi[48];          // This field is ignored.
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure INITIATOR_CONNECT_PARAMS
        ''' <summary>
        ''' Pack:=1 keeps the fields back to back, giving a fixed 64-byte layout: byNFCID3i at
        ''' offset 3, wPollTime at 13, byGiLen at 15 and byGi from 16. The ACTIVE field byNFCID3i
        ''' and the PASSIVE field wPollTime are both always present, so these offsets stay the same
        ''' whichever mode byActivePassive selects.
        ''' </summary>
        Friend byActivePassive As Byte          ' 0 (ACTIVE), 1 (PASSIVE)
        Friend byBrTy As Byte                   ' Tranceive mode, always sett as 0x00 for 106 Kb/s
        Friend byNext As Byte                   ' 1 to get the target
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10, ArraySubType:=UnmanagedType.U1)>
        Friend byNFCID3i() As Byte              ' Optional parameter for ACTIVE mode initialization
        Friend wPollTime As UInt16              ' Optional parameter for PASSIVE mode initialization
        Friend byGiLen As Byte                  ' Length of general bytes + 1
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=48, ArraySubType:=UnmanagedType.U1)>
        Friend byGi() As Byte                   ' Buffer where to get the general bytes

        ''' <summary>
        ''' A structure cannot declare a parameterless Sub New, so the unused Boolean is what lets
        ''' this constructor allocate the arrays. A default instance (Dim p As
        ''' INITIATOR_CONNECT_PARAMS) leaves byNFCID3i and byGi as Nothing.
        ''' </summary>
        Public Sub New(tmp As Boolean)
            ' ReDim takes the upper bound, so 9 and 47 give 10 and 48 elements, matching
            ' SizeConst. Keep them equal: an embedded array shorter than SizeConst cannot be
            ' marshaled.
            ReDim byNFCID3i(9)
            ReDim byGi(47)

            byActivePassive = 0
            byBrTy = 0
            byNext = 0
            wPollTime = 0
            byGiLen = 0
        End Sub
    End Structure

    ' Initial format:
    '	BYTE byMode;
    '	BYTE byActivePassive;
    ' Parameters to set ACTIVE mode:
    '	BYTE byMifareSensRes[2];
    ' Parameters to set PASSIVE 106 mode:
    '	BYTE byMifareNFCID1t[3];
    '	BYTE byMifareSelRes;
    ' Parameters to set PASSIVE 212/424 mode:
    '	BYTE byFeliCaPollResp[2];
    '	BYTE byFeliCaNFCID2t[6];
    '	BYTE byFeliCaPad[8];
    '	BYTE byFeliCaSystemCode[2];
    ' General information parameters
    '	BYTE byNFCID3t;			// The target can choose
    '							// This field can be randomly selected
    '	WORD wTimeOut;			// Optional parameter
    '	BYTE byGtLen;
    '	BYTE byGt[47];
    ' The driver chooses its NFCID3t
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure TARGET_RECEIVE_PARAMS
        ''' <summary>
        ''' With Pack:=1 this layout is 77 bytes. The MIFARE fields sit at offsets 2 to 7 and the
        ''' FeliCa fields at 8 to 25. byNFCID3t is at 26, wTimeOut at 27 to 28 (little-endian on
        ''' Windows), byGtLen at 29 and byGt from 30 to 76.
        ''' </summary>
        Friend byMode As Byte              ' Indicate user allows to receive DEP or not.
        Friend byActivePassive As Byte     ' Indicate the bitrate of the connection.
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2, ArraySubType:=UnmanagedType.U1)>
        Friend byMifareSensRes() As Byte   ' Mifare Type A bitrate, always set as 0x04 0x03
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3, ArraySubType:=UnmanagedType.U1)>
        Friend byMifareNFCID1t() As Byte   ' NFCID, always set as 0x12, 0x34, 0x56
        Friend byMifareSelRes As Byte      ' always set as 0x40
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2, ArraySubType:=UnmanagedType.U1)>
        Friend byFeliCaPollResp() As Byte  ' Tag for FeliCa  
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6, ArraySubType:=UnmanagedType.U1)>
        Friend byFeliCaNFCID2t() As Byte   ' FeliCa NFCID
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8, ArraySubType:=UnmanagedType.U1)>
        Friend byFeliCaPad() As Byte       ' Padding
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2, ArraySubType:=UnmanagedType.U1)>
        Friend byFeliCaSystemCode() As Byte    ' FeliCa system code
        Friend byNFCID3t As Byte    ' NCFID for Passive Tx
        Friend wTimeOut As UInt16   ' Timeout setting
        Friend byGtLen As Byte      ' Length of general bytes
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=47, ArraySubType:=UnmanagedType.U1)>
        Friend byGt() As Byte       ' Outgoing general byte

        ''' <summary>
        ''' Same dummy-Boolean pattern as INITIATOR_CONNECT_PARAMS, with each ReDim bound set to
        ''' SizeConst minus 1. Without this constructor all seven arrays are Nothing.
        ''' </summary>
        Public Sub New(tmp As Boolean)
            ReDim byMifareSensRes(1)
            ReDim byMifareNFCID1t(2)
            ReDim byFeliCaPollResp(1)
            ReDim byFeliCaNFCID2t(5)
            ReDim byFeliCaPad(7)
            ReDim byFeliCaSystemCode(1)
            ReDim byGt(46)

            byMode = 0               ' Indicate user allow to receive DEP or not.
            byActivePassive = 0      ' Indicate the bitrate options for sending and receiving data.
            byMifareSensRes(0) = &H4 ' Mifare Type A bitrate, always set as 0x04 0x03
            byMifareSensRes(1) = &H3
            byMifareNFCID1t(0) = &H12 ' NFCID, always set as 0x12, 0x34, 0x56
            byMifareNFCID1t(1) = &H34
            byMifareNFCID1t(2) = &H56
            byMifareSelRes = &H40     ' always set as 0x40
            byFeliCaPollResp(0) = &H1 ' Tag for FeliCa
            byFeliCaPollResp(1) = &HFE
            ' Gives &HB2 to &HB7. The Integer sum fits in a Byte, and the loop bound of 5 must
            ' stay equal to the array's upper bound.
            For i As Integer = 0 To 5
                byFeliCaNFCID2t(i) = &HB2 + i ' FeliCa NFCID for tag
            Next

            ' Gives &HC0 to &HC7, with the bound of 7 matching byFeliCaPad(7).
            For i As Integer = 0 To 7
                byFeliCaPad(i) = &HC0 + i   ' Padding
            Next

            byFeliCaSystemCode(0) = &HFF    ' FeliCa system code
            byFeliCaSystemCode(1) = &HFF
            byNFCID3t = &H78            ' NCFID for Passive Tx
            wTimeOut = &H0              ' Timeout setting
            ' byGt is left all zero. If bytes are written into it, byGtLen has to be set to their
            ' count.
            byGtLen = &H0               ' Length of general bytes
        End Sub
    End Structure

    ''' <summary>
    ''' With Pack:=1 this is 64 bytes: byTgNum at 0, byNFCID3i at 1 to 10, the six single bytes at
    ''' 11 to 16 and byGt from 17. There is no constructor, so a default instance has both arrays as
    ''' Nothing.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)> Public Structure INITIATOR_CONNECT_RESPONSE
        Friend byTgNum As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=10, ArraySubType:=UnmanagedType.U1)>
        Friend byNFCID3i() As Byte
        Friend byDIDt As Byte
        Friend byBSt As Byte
        Friend byBRt As Byte
        Friend byTO As Byte
        Friend byPPt As Byte
        Friend byGtLen As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=47, ArraySubType:=UnmanagedType.U1)>
        Friend byGt() As Byte
    End Structure

#End Region

#Region "Common SmartCard routines"

    ''' <summary>
    ''' There is no StructLayout attribute, but VB structures default to sequential layout, so this
    ''' is two bytes with the initiator byte first.
    ''' </summary>
    Public Structure DEVICE_CAPABILITIES
        Friend byInitiatorModes As Byte ' Initiator mode capabilities
        Friend byTargetModes As Byte   ' Target mode capabilities
    End Structure
    ''' <summary>
    ''' The explicit offsets place the 32-bit library version in bytes 0 to 3, followed by the
    ''' driver, firmware and update-key bytes at 4 to 8.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Public Structure GET_VERSION
        <FieldOffset(0)> Public dwSMCLibVersion As UInt32
        <FieldOffset(4)> Public byDriverMajorVer As Byte
        <FieldOffset(5)> Public byDriverMinorVer As Byte
        <FieldOffset(6)> Public byFwMajorVer As Byte
        <FieldOffset(7)> Public byFwMinorVer As Byte
        <FieldOffset(8)> Public byUpdateKey As Byte
    End Structure

    ''' <summary>
    ''' These are Win32 codes held as Integer. ScErrToSymbol recognizes only 0 among them, reporting
    ''' it as SCARD_S_SUCCESS because both are 0. The rest give "???".
    ''' </summary>
    Public Class TWinErrors
        Public Const ERROR_SUCCESS As Integer = &H0
        Public Const ERROR_INVALID_FUNCTION As Integer = &H1
        Public Const ERROR_FILE_NOT_FOUND As Integer = &H2
        Public Const ERROR_PATH_NOT_FOUND As Integer = &H3
        Public Const ERROR_TOO_MANY_OPEN_FILES As Integer = &H4
        Public Const ERROR_ACCESS_DENIED As Integer = &H5
        Public Const ERROR_INVALID_HANDLE As Integer = &H6
        Public Const ERROR_ARENA_TRASHED As Integer = &H7
        Public Const ERROR_NOT_ENOUGH_MEMORY As Integer = &H8
        Public Const ERROR_INVALID_BLOCK As Integer = &H9
        Public Const ERROR_BAD_ENVIRONMENT As Integer = &HA
        Public Const ERROR_BAD_FORMAT As Integer = &HB
        Public Const ERROR_INVALID_ACCESS As Integer = &HC
        Public Const ERROR_INVALID_DATA As Integer = &HD
        Public Const ERROR_OUTOFMEMORY As Integer = &HE
        Public Const ERROR_INVALID_DRIVE As Integer = &HF
        Public Const ERROR_CURRENT_DIRECTORY As Integer = &H10
        Public Const ERROR_NOT_SAME_DEVICE As Integer = &H11
        Public Const ERROR_NO_MORE_FILES As Integer = &H12
        Public Const ERROR_WRITE_PROTECT As Integer = &H13
        Public Const ERROR_BAD_UNIT As Integer = &H14
        Public Const ERROR_INVALID_PARAMETER As Integer = &H57 '87
        Public Const ERROR_INTERNAL_ERROR As Integer = &H54F '1359
    End Class
    Public Class TPCSC
        ' SmartCard Error Codes 
        Public Const SCARD_S_SUCCESS As UInt32 = &H0
        Public Const SCARD_ERROR_BASE As UInt32 = &H80100000UI
        Public Const SCARD_F_INTERNAL_ERROR As UInt32 = &H80100001UI
        Public Const SCARD_E_CANCELLED As UInt32 = &H80100002UI
        Public Const SCARD_E_INVALID_HANDLE As UInt32 = &H80100003UI
        Public Const SCARD_E_INVALID_PARAMETER As UInt32 = &H80100004UI
        Public Const SCARD_E_INVALID_TARGET As UInt32 = &H80100005UI
        Public Const SCARD_E_NO_MEMORY As UInt32 = &H80100006UI
        Public Const SCARD_F_WAITED_TOO_LONG As UInt32 = &H80100007UI
        Public Const SCARD_E_INSUFFICIENT_BUFFER As UInt32 = &H80100008UI
        Public Const SCARD_E_UNKNOWN_READER As UInt32 = &H80100009UI
        Public Const SCARD_E_TIMEOUT As UInt32 = &H8010000AUI
        Public Const SCARD_E_SHARING_VIOLATION As UInt32 = &H8010000BUI
        Public Const SCARD_E_NO_SMARTCARD As UInt32 = &H8010000CUI
        Public Const SCARD_E_UNKNOWN_CARD As UInt32 = &H8010000DUI
        Public Const SCARD_E_CANT_DISPOSE As UInt32 = &H8010000EUI
        Public Const SCARD_E_PROTO_MISMATCH As UInt32 = &H8010000FUI
        Public Const SCARD_E_NOT_READY As UInt32 = &H80100010UI
        Public Const SCARD_E_INVALID_VALUE As UInt32 = &H80100011UI
        Public Const SCARD_E_SYSTEM_CANCELLED As UInt32 = &H80100012UI
        Public Const SCARD_F_COMM_ERROR As UInt32 = &H80100013UI
        Public Const SCARD_F_UNKNOWN_ERROR As UInt32 = &H80100014UI
        Public Const SCARD_E_INVALID_ATR As UInt32 = &H80100015UI
        Public Const SCARD_E_NOT_TRANSACTED As UInt32 = &H80100016UI
        Public Const SCARD_E_READER_UNAVAILABLE As UInt32 = &H80100017UI
        Public Const SCARD_P_SHUTDOWN As UInt32 = &H80100018UI
        Public Const SCARD_E_PCI_TOO_SMALL As UInt32 = &H80100019UI
        Public Const SCARD_E_READER_UNSUPPORTED As UInt32 = &H8010001AUI
        Public Const SCARD_E_DUPLICATE_READER As UInt32 = &H8010001BUI
        Public Const SCARD_E_CARD_UNSUPPORTED As UInt32 = &H8010001CUI
        Public Const SCARD_E_NO_SERVICE As UInt32 = &H8010001DUI
        Public Const SCARD_E_SERVICE_STOPPED As UInt32 = &H8010001EUI
        Public Const SCARD_E_UNEXPECTED As UInt32 = &H8010001FUI
        Public Const SCARD_E_ICC_INSTALLATION As UInt32 = &H80100020UI
        Public Const SCARD_E_ICC_CREATEORDER As UInt32 = &H80100021UI
        Public Const SCARD_E_UNSUPPORTED_FEATURE As UInt32 = &H80100022UI
        Public Const SCARD_E_DIR_NOT_FOUND As UInt32 = &H80100023UI
        Public Const SCARD_E_FILE_NOT_FOUND As UInt32 = &H80100024UI
        Public Const SCARD_E_NO_DIR As UInt32 = &H80100025UI
        Public Const SCARD_E_NO_FILE As UInt32 = &H80100026UI
        Public Const SCARD_E_NO_ACCESS As UInt32 = &H80100027UI
        Public Const SCARD_E_WRITE_TOO_MANY As UInt32 = &H80100028UI
        Public Const SCARD_E_BAD_SEEK As UInt32 = &H80100029UI
        Public Const SCARD_E_INVALID_CHV As UInt32 = &H8010002AUI
        Public Const SCARD_E_UNKNOWN_RES_MNG As UInt32 = &H8010002BUI
        Public Const SCARD_E_NO_SUCH_CERTIFICATE As UInt32 = &H8010002CUI
        Public Const SCARD_E_CERTIFICATE_UNAVAILABLE As UInt32 = &H8010002DUI
        Public Const SCARD_E_NO_READERS_AVAILABLE As UInt32 = &H8010002EUI
        Public Const SCARD_E_COMM_DATA_LOST As UInt32 = &H8010002FUI
        Public Const SCARD_E_NO_KEY_CONTAINER As UInt32 = &H80100030UI
        Public Const SCARD_E_SERVER_TOO_BUSY As UInt32 = &H80100031UI
        Public Const SCARD_W_UNSUPPORTED_CARD As UInt32 = &H80100065UI
        Public Const SCARD_W_UNRESPONSIVE_CARD As UInt32 = &H80100066UI
        Public Const SCARD_W_UNPOWERED_CARD As UInt32 = &H80100067UI
        Public Const SCARD_W_RESET_CARD As UInt32 = &H80100068UI
        Public Const SCARD_W_REMOVED_CARD As UInt32 = &H80100069UI
        Public Const SCARD_W_SECURITY_VIOLATION As UInt32 = &H8010006AUI
        Public Const SCARD_W_WRONG_CHV As UInt32 = &H8010006BUI
        Public Const SCARD_W_CHV_BLOCKED As UInt32 = &H8010006CUI
        Public Const SCARD_W_EOF As UInt32 = &H8010006DUI
        Public Const SCARD_W_CANCELLED_BY_USER As UInt32 = &H8010006EUI
        Public Const SCARD_W_CARD_NOT_AUTHENTICATED As UInt32 = &H8010006FUI

        ' Define the several levels of access that the application
        ' may have to the smart card reader.
        ' This includes the ability to control the card/reader,
        ' for instance, to eject the card.  Any smart card applications
        ' that have a privileged capability would need to request
        ' the appropriate level of access.
        Public Const SCARD_SCOPE_USER As UInt32 = &H0     ' The context is a user context, and any database operations are performed within the domain of the user. 
        Public Const SCARD_SCOPE_TERMINAL As UInt32 = &H1 ' The context is that of the current terminal, and any database operations are performed within the domain of that terminal. 
        Public Const SCARD_SCOPE_SYSTEM As UInt32 = &H2
        Public Enum TScope As UInt32
            scUser = SCARD_SCOPE_USER
        End Enum
        ' COnnection
        Public Const SCARD_SHARE_EXCLUSIVE As UInt32 = &H1
        Public Const SCARD_SHARE_SHARED As UInt32 = &H2
        Public Const SCARD_SHARE_DIRECT As UInt32 = &H3
        ' Contacts
        Public Const SCARD_PROTOCOL_UNDEFINED As UInt32 = &H0
        Public Const SCARD_PROTOCOL_T0 As UInt32 = &H1
        Public Const SCARD_PROTOCOL_T1 As UInt32 = &H2
        Public Const SCARD_PROTOCOL_RAW As UInt32 = &H4
        Public Const SCARD_PROTOCOL_DEFAULT As UInt32 = &H80000000UI
        ''' <summary>
        ''' OPTIMAL and UNDEFINED are both 0. Tx is 3 (T0 Or T1) and ALL is 7 (adding RAW). DEFAULT
        ''' sets only the top bit.
        ''' </summary>
        Public Const SCARD_PROTOCOL_OPTIMAL As UInt32 = &H0
        Public Const SCARD_PROTOCOL_Tx As UInt32 = SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1
        Public Const SCARD_PROTOCOL_ALL As UInt32 = SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1 Or SCARD_PROTOCOL_RAW
        Public Const SCARD_LEAVE_CARD As UInt32 = &H0
        Public Const SCARD_RESET_CARD As UInt32 = &H1
        Public Const SCARD_UNPOWER_CARD As UInt32 = &H2
        Public Const SCARD_EJECT_CARD As UInt32 = &H3

        ' SCard PCSC Status Codes    
        Public Const SCARD_POWER_DOWN As UInt32 = &H0
        Public Const SCARD_COLD_RESET As UInt32 = &H1
        Public Const SCARD_WARM_RESET As UInt32 = &H2
        Public Const FILE_DEVICE_SMARTCARD As Int32 = &H31
        ' 
        ' FileDeviceType
        ' 
        ' Tell the I/O system what type of device your IoDeviceControl
        ' routine will handle.  This information is used to "normalize"
        ' the IoControlCode, and to verify that IRPs sent to your device
        ' are really intended to be handled by your particular driver.
        ' These values (except for UNKNOWN and BEEP) are based on the
        ' DeviceType:Function Matrix in the Kernel Mode Driver Reference
        ' (available on MSDN CDs for NT4/DDK).
        '
        Public Const METHOD_BUFFERED As Int32 = 0
        Public Const METHOD_IN_DIRECT As Int32 = 1
        Public Const METHOD_OUT_DIRECT As Int32 = 2
        Public Const METHOD_NEITHER As Int32 = 3
        ' 
        ' { Define Access Codes }
        ' 
        Public Const FILE_ANY_ACCESS As Int32 = 0
        ' 
        ' Vendor CLA for escape command
        ' 
        Public Const IOCTL_CCID_ESCAPE As Int32 = 3500
        ''' <summary>
        ''' Members take 0 to 5 in declared order, so inserting one renumbers those after it.
        ''' </summary>
        Public Enum TCardState
            csUnknown
            csExclusive
            csShared
            csAvailable
            csBadCard
            csNoCard
        End Enum
        ''' <summary>
        ''' These are sequential values, not bit flags (3 equals 1 Or 2), so compare them with
        ''' equality.
        ''' </summary>
        Public Const SCARD_UNKNOWN As UInt32 = &H0
        Public Const SCARD_ABSENT As UInt32 = &H1
        Public Const SCARD_PRESENT As UInt32 = &H2
        Public Const SCARD_SWALLOWED As UInt32 = &H3
        Public Const SCARD_POWERED As UInt32 = &H4
        Public Const SCARD_NEGOTIABLE As UInt32 = &H5
        Public Const SCARD_SPECIFIC As UInt32 = &H6

        'The following codes are attribute identifiers for use with SCardGetAttrib and SCardSetAttrib:
        Public Const SCARD_CLASS_VENDOR_INFO As Int32 = 65536      ' Vendor information definitions
        Public Const SCARD_CLASS_COMMUNICATIONS As Int32 = 131072     ' Communication definitions
        Public Const SCARD_CLASS_PROTOCOL As Int32 = 196608     ' Protocol definitions
        Public Const SCARD_CLASS_POWER_MGMT As Int32 = 262144     ' Power Management definitions
        Public Const SCARD_CLASS_SECURITY As Int32 = 327680     ' Security Assurance definitions
        Public Const SCARD_CLASS_MECHANICAL As Int32 = 393216     ' Mechanical characteristic definitions
        Public Const SCARD_CLASS_VENDOR_DEFINED As Int32 = 458752     ' Vendor specific definitions
        Public Const SCARD_CLASS_IFD_PROTOCOL As Int32 = 524288     ' Interface Device Protocol options
        Public Const SCARD_CLASS_ICC_STATE As Int32 = 589824     ' ICC State specific definitions
        Public Const SCARD_CLASS_PERF As Int32 = 2147352576   ' performace counters
        Public Const SCARD_CLASS_SYSTEM As Int32 = 2147418112   ' System-specific definitions
        ' Attribute #
        Public Const SCARD_ATTR_VENDOR_NAME As Int32 = SCARD_CLASS_VENDOR_INFO Or &H100
        Public Const SCARD_ATTR_VENDOR_IFD_TYPE As Int32 = SCARD_CLASS_VENDOR_INFO Or &H101
        Public Const SCARD_ATTR_VENDOR_IFD_VERSION As Int32 = SCARD_CLASS_VENDOR_INFO Or &H102
        Public Const SCARD_ATTR_VENDOR_IFD_SERIAL_NO As Int32 = SCARD_CLASS_VENDOR_INFO Or &H103
        Public Const SCARD_ATTR_CHANNEL_ID As Int32 = SCARD_CLASS_COMMUNICATIONS Or &H110
        Public Const SCARD_ATTR_PROTOCOL_TYPES As Int32 = SCARD_CLASS_PROTOCOL Or &H120
        Public Const SCARD_ATTR_DEFAULT_CLK As Int32 = SCARD_CLASS_PROTOCOL Or &H121
        Public Const SCARD_ATTR_MAX_CLK As Int32 = SCARD_CLASS_PROTOCOL Or &H122
        Public Const SCARD_ATTR_DEFAULT_DATA_RATE As Int32 = SCARD_CLASS_PROTOCOL Or &H123
        Public Const SCARD_ATTR_MAX_DATA_RATE As Int32 = SCARD_CLASS_PROTOCOL Or &H124
        Public Const SCARD_ATTR_MAX_IFSD As Int32 = SCARD_CLASS_PROTOCOL Or &H125
        Public Const SCARD_ATTR_SYNC_PROTOCOL_TYPES As Int32 = SCARD_CLASS_PROTOCOL Or &H126
        Public Const SCARD_ATTR_POWER_MGMT_SUPPORT As Int32 = SCARD_CLASS_POWER_MGMT Or &H131
        Public Const SCARD_ATTR_USER_TO_CARD_AUTH_DEVICE As Int32 = SCARD_CLASS_SECURITY Or &H140
        Public Const SCARD_ATTR_USER_AUTH_INPUT_DEVICE As Int32 = SCARD_CLASS_SECURITY Or &H142
        Public Const SCARD_ATTR_CHARACTERISTICS As Int32 = SCARD_CLASS_MECHANICAL Or &H150
        Public Const SCARD_ATTR_CURRENT_PROTOCOL_TYPE As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H201
        Public Const SCARD_ATTR_CURRENT_CLK As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H202
        Public Const SCARD_ATTR_CURRENT_F As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H203
        Public Const SCARD_ATTR_CURRENT_D As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H204
        Public Const SCARD_ATTR_CURRENT_N As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H205
        Public Const SCARD_ATTR_CURRENT_W As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H206
        Public Const SCARD_ATTR_CURRENT_IFSC As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H207
        Public Const SCARD_ATTR_CURRENT_IFSD As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H208
        Public Const SCARD_ATTR_CURRENT_BWT As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H209
        Public Const SCARD_ATTR_CURRENT_CWT As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H20A
        Public Const SCARD_ATTR_CURRENT_EBC_ENCODING As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H20B
        Public Const SCARD_ATTR_EXTENDED_BWT As Int32 = SCARD_CLASS_IFD_PROTOCOL Or &H20C
        Public Const SCARD_ATTR_ICC_PRESENCE As Int32 = SCARD_CLASS_ICC_STATE Or &H300
        Public Const SCARD_ATTR_ICC_INTERFACE_STATUS As Int32 = SCARD_CLASS_ICC_STATE Or &H301
        Public Const SCARD_ATTR_CURRENT_IO_STATE As Int32 = SCARD_CLASS_ICC_STATE Or &H302
        Public Const SCARD_ATTR_ATR_STRING As Int32 = SCARD_CLASS_ICC_STATE Or &H303
        Public Const SCARD_ATTR_ICC_TYPE_PER_ATR As Int32 = SCARD_CLASS_ICC_STATE Or &H304
        ''' <summary>
        ''' Vendor-defined tags start at &amp;HA000 here, so SCARD_ATTR_ESC_RESET is &amp;H7A000.
        ''' </summary>
        Public Const SCARD_ATTR_ESC_RESET As Int32 = SCARD_CLASS_VENDOR_DEFINED Or &HA000
        Public Const SCARD_ATTR_ESC_CANCEL As Int32 = SCARD_CLASS_VENDOR_DEFINED Or &HA003
        Public Const SCARD_ATTR_ESC_AUTHREQUEST As Int32 = SCARD_CLASS_VENDOR_DEFINED Or &HA005
        Public Const SCARD_ATTR_MAXINPUT As Int32 = SCARD_CLASS_VENDOR_DEFINED Or &HA007
        Public Const SCARD_ATTR_DEVICE_UNIT As Int32 = SCARD_CLASS_SYSTEM Or &H1
        Public Const SCARD_ATTR_DEVICE_IN_USE As Int32 = SCARD_CLASS_SYSTEM Or &H2
        Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_A As Int32 = SCARD_CLASS_SYSTEM Or &H3
        Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_A As Int32 = SCARD_CLASS_SYSTEM Or &H4
        Public Const SCARD_ATTR_DEVICE_FRIENDLY_NAME_W As Int32 = SCARD_CLASS_SYSTEM Or &H5
        Public Const SCARD_ATTR_DEVICE_SYSTEM_NAME_W As Int32 = SCARD_CLASS_SYSTEM Or &H6
        Public Const SCARD_ATTR_SUPRESS_T1_IFS_REQUEST As Int32 = SCARD_CLASS_SYSTEM Or &H7

        'SCARD_STATUS CONSTANTS 
        Public Const SCARD_STATE_UNAWARE As Int32 = &H0            '     App wants status
        Public Const SCARD_STATE_IGNORE As Int32 = &H1           ' Ignore this reader
        Public Const SCARD_STATE_CHANGED As Int32 = &H2          ' State has changed
        Public Const SCARD_STATE_UNKNOWN As Int32 = &H4          ' Reader/card is unknown
        Public Const SCARD_STATE_UNAVAILABLE As Int32 = &H8        '     Status unavailable
        Public Const SCARD_STATE_EMPTY As Int32 = &H10            '    Card removed
        Public Const SCARD_STATE_PRESENT As Int32 = &H20            '   Card inserted
        Public Const SCARD_STATE_ATRMATCH As Int32 = &H40           ' ATR matches card
        Public Const SCARD_STATE_EXCLUSIVE As Int32 = &H80           ' You are the sole user
        Public Const SCARD_STATE_INUSE As Int32 = &H100            '  Others are using
        Public Const SCARD_STATE_MUTE As Int32 = &H200           ' Card doesn't respond
        Public Const SCARD_STATE_UNPOWERED As Int32 = &H400           ' Card not powered

        Public Const READER_TYPE_SERIAL As Int32 = &H1
        Public Const READER_TYPE_PARALELL As Int32 = &H2
        Public Const READER_TYPE_KEYBOARD As Int32 = &H4
        Public Const READER_TYPE_SCSI As Int32 = &H8
        Public Const READER_TYPE_IDE As Int32 = &H10
        Public Const READER_TYPE_USB As Int32 = &H20
        Public Const READER_TYPE_PCMCIA As Int32 = &H40
        ''' <summary>
        ''' &amp;HF0 also covers the IDE, USB and PCMCIA bits (&amp;H10, &amp;H20, &amp;H40), so
        ''' test for it with equality, not And.
        ''' </summary>
        Public Const READER_TYPE_VENDOR As Int32 = &HF0

        ''' <summary>
        ''' A Declare without Ansi, Unicode or Auto defaults to Ansi. The runtime therefore binds
        ''' the A entry points (SCardConnectA, SCardListReadersA, SCardStatusA,
        ''' SCardGetStatusChangeA) and marshals strings as ANSI.
        ''' </summary>
        Public Declare Function SCardEstablishContext Lib "winscard.dll" (ByVal nScope As UInt32, ByVal pvReserved1 As IntPtr, ByVal pvReserved2 As IntPtr, ByRef phContext As IntPtr) As UInt32
        Public Declare Function SCardReleaseContext Lib "winscard.dll" (ByVal hContext As IntPtr) As UInt32
        ''' <summary>
        ''' Reader names arrive as ANSI bytes in a list of null-terminated strings ending with an
        ''' extra null. Passing Nothing for mszReaders returns only the required length in
        ''' pcchReaders.
        ''' </summary>
        Public Declare Function SCardListReaders Lib "winscard.dll" (ByVal hContext As IntPtr, ByVal mszGroups() As Byte, ByVal mszReaders() As Byte, ByRef pcchReaders As UInt32) As UInt32
        Public Declare Function SCardConnect Lib "winscard.dll" (ByVal hContext As IntPtr, ByVal szReader As String, ByVal dwShareMode As UInt32, ByVal dwPreferredProtocols As UInt32, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As UInt32) As UInt32
        Public Declare Function SCardReconnect Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwShareMode As UInt32, ByVal dwPreferredProtocols As UInt32, ByVal dwInitialization As UInt32, ByRef pdwActiveProtocol As UInt32) As UInt32
        Public Declare Function SCardDisconnect Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwDisposition As UInt32) As UInt32
        Public Declare Function SCardStatus Lib "winscard.dll" (ByVal hCard As IntPtr, ByRef szReaderName As String, ByRef pcchReaderLen As UInt32, ByRef pdwState As UInt32, ByRef pdwProtocol As UInt32, ByVal pbAtr() As Byte, ByRef pcbAtrLen As UInt32) As UInt32
        ''' <summary>
        ''' The ByRef parameter carries a single SCARD_READERSTATE, so ReaderStatesCount must be 1.
        ''' A larger count would make the service read past that one structure.
        ''' </summary>
        Public Declare Function SCardGetStatusChange Lib "winscard.dll" (ByVal hContext As IntPtr, ByVal TimeOut As UInt32, ByRef pReaderStates As SCARD_READERSTATE, ByVal ReaderStatesCount As UInt32) As UInt32
        ''' <summary>
        ''' cbPciLength is the header size: 8 bytes for the two UInt32 fields of SCARD_IO_REQUEST.
        ''' pioRecvPci can be IntPtr.Zero when no receive header is wanted.
        ''' </summary>
        Public Declare Function SCardTransmit Lib "winscard.dll" (ByVal hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, ByVal pbSendBuffer() As Byte, ByVal cbSendLength As UInt32, ByVal pioRecvPci As IntPtr, ByVal pbRecvBuffer() As Byte, ByRef cbRecvLength As UInt32) As UInt32
        Public Declare Function SCardGetAttrib Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwAttrId As UInt32, pbAttr() As Byte, ByRef pcbAttrLen As UInt32) As UInt32
        ''' <summary>
        ''' dwControlCode takes a full code, such as a CTLCode result, not a bare function number
        ''' like IOCTL_INITIATOR_CONNECT.
        ''' </summary>
        Public Declare Function SCardControl Lib "winscard.dll" (ByVal hCard As IntPtr, ByVal dwControlCode As UInt32, ByVal lpInBuffer() As Byte, ByVal nInBufferSize As UInt32, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As UInt32, ByRef dwBytesReturned As UInt32) As UInt32
        ' http://msdn.microsoft.com/en-us/library/windows/desktop/aa379472(v=vs.85).aspx
        Public Declare Function SCardCancel Lib "winscard.dll" (ByVal hContext As IntPtr) As UInt32
        Public Declare Function SCardBeginTransaction Lib "winscard.dll" (ByVal hContext As IntPtr) As UInt32
        Public Declare Function SCardEndTransaction Lib "winscard.dll" (ByVal hContext As IntPtr, ByVal Disposition As UInt32) As UInt32
        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overloads Overrides Sub Finalize()
            MyBase.Finalize()
        End Sub
        ''' <summary>
        ''' Codes without a Case return "???". These include SCARD_ERROR_BASE,
        ''' SCARD_E_NO_KEY_CONTAINER, SCARD_E_SERVER_TOO_BUSY and SCARD_W_CARD_NOT_AUTHENTICATED.
        ''' The parameter is UInt32, so an HRESULT stored as a negative Int32 must be reinterpreted
        ''' bitwise first, because CUInt on it throws OverflowException.
        ''' </summary>
        Public Function ScErrToSymbol(ErrorCode As UInt32) As String
            Select Case ErrorCode
                Case SCARD_F_COMM_ERROR
                    Return "SCARD_F_COMM_ERROR"
                Case SCARD_F_INTERNAL_ERROR
                    Return "SCARD_F_INTERNAL_ERROR"
                Case SCARD_F_UNKNOWN_ERROR
                    Return "SCARD_F_UNKNOWN_ERROR"
                Case SCARD_F_WAITED_TOO_LONG
                    Return "SCARD_F_WAITED_TOO_LONG"
                Case SCARD_E_BAD_SEEK
                    Return "SCARD_E_BAD_SEEK"
                Case SCARD_E_CANCELLED
                    Return "SCARD_E_CANCELLED"
                Case SCARD_E_CANT_DISPOSE
                    Return "SCARD_E_CANT_DISPOSE"
                Case SCARD_E_CARD_UNSUPPORTED
                    Return "SCARD_E_CARD_UNSUPPORTED"
                Case SCARD_E_CERTIFICATE_UNAVAILABLE
                    Return "SCARD_E_CERTIFICATE_UNAVAILABLE"
                Case SCARD_E_DIR_NOT_FOUND
                    Return "SCARD_E_DIR_NOT_FOUND"
                Case SCARD_E_DUPLICATE_READER
                    Return "SCARD_E_DUPLICATE_READER"
                Case SCARD_E_FILE_NOT_FOUND
                    Return "SCARD_E_FILE_NOT_FOUND"
                Case SCARD_E_ICC_CREATEORDER
                    Return "SCARD_E_ICC_CREATEORDER"
                Case SCARD_E_ICC_INSTALLATION
                    Return "SCARD_E_ICC_INSTALLATION"
                Case SCARD_E_INSUFFICIENT_BUFFER
                    Return "SCARD_E_INSUFFICIENT_BUFFER"
                Case SCARD_E_INVALID_ATR
                    Return "SCARD_E_INVALID_ATR"
                Case SCARD_E_INVALID_CHV
                    Return "SCARD_E_INVALID_CHV"
                Case SCARD_E_INVALID_HANDLE
                    Return "SCARD_E_INVALID_HANDLE"
                Case SCARD_E_INVALID_PARAMETER
                    Return "SCARD_E_INVALID_PARAMETER"
                Case SCARD_E_INVALID_TARGET
                    Return "SCARD_E_INVALID_TARGET"
                Case SCARD_E_INVALID_VALUE
                    Return "SCARD_E_INVALID_VALUE"
                Case SCARD_E_NO_ACCESS
                    Return "SCARD_E_NO_ACCESS"
                Case SCARD_E_NO_DIR
                    Return "SCARD_E_NO_DIR"
                Case SCARD_E_NO_FILE
                    Return "SCARD_E_NO_FILE"
                Case SCARD_E_NO_MEMORY
                    Return "SCARD_E_NO_MEMORY"
                Case SCARD_E_NO_READERS_AVAILABLE
                    Return "SCARD_E_NO_READERS_AVAILABLE"
                Case SCARD_E_NO_SERVICE
                    Return "SCARD_E_NO_SERVICE"
                Case SCARD_E_NO_SMARTCARD
                    Return "SCARD_E_NO_SMARTCARD"
                Case SCARD_E_NO_SUCH_CERTIFICATE
                    Return "SCARD_E_NO_SUCH_CERTIFICATE"
                Case SCARD_E_NOT_READY
                    Return "SCARD_E_NOT_READY"
                Case SCARD_E_NOT_TRANSACTED
                    Return "SCARD_E_NOT_TRANSACTED"
                Case SCARD_E_PCI_TOO_SMALL
                    Return "SCARD_E_PCI_TOO_SMALL"
                Case SCARD_E_PROTO_MISMATCH
                    Return "SCARD_E_PROTO_MISMATCH"
                Case SCARD_E_READER_UNAVAILABLE
                    Return "SCARD_E_READER_UNAVAILABLE"
                Case SCARD_E_READER_UNSUPPORTED
                    Return "SCARD_E_READER_UNSUPPORTED"
                Case SCARD_E_SERVICE_STOPPED
                    Return "SCARD_E_SERVICE_STOPPED"
                Case SCARD_E_SHARING_VIOLATION
                    Return "SCARD_E_SHARING_VIOLATION"
                Case SCARD_E_SYSTEM_CANCELLED
                    Return "SCARD_E_SYSTEM_CANCELLED"
                Case SCARD_E_TIMEOUT
                    Return "SCARD_E_TIMEOUT"
                Case SCARD_E_UNEXPECTED
                    Return "SCARD_E_UNEXPECTED"
                Case SCARD_E_UNKNOWN_CARD
                    Return "SCARD_E_UNKNOWN_CARD"
                Case SCARD_E_UNKNOWN_READER
                    Return "SCARD_E_UNKNOWN_READER"
                Case SCARD_E_UNKNOWN_RES_MNG
                    Return "SCARD_E_UNKNOWN_RES_MNG"
                Case SCARD_E_UNSUPPORTED_FEATURE
                    Return "SCARD_E_UNSUPPORTED_FEATURE"
                Case SCARD_E_WRITE_TOO_MANY
                    Return "SCARD_E_WRITE_TOO_MANY"
                Case SCARD_P_SHUTDOWN
                    Return "SCARD_P_SHUTDOWN"
                Case SCARD_S_SUCCESS
                    Return "SCARD_S_SUCCESS"
                ' Warning codes map to text without the W_. For example, SCARD_W_REMOVED_CARD
                ' gives "SCARD_REMOVED_CARD", so the returned text does not always equal the
                ' constant's name.
                Case SCARD_W_CANCELLED_BY_USER
                    Return "SCARD_CANCELLED_BY_USER"
                Case SCARD_W_CHV_BLOCKED
                    Return "SCARD_CHV_BLOCKED"
                Case SCARD_W_EOF
                    Return "SCARD_EOF"
                Case SCARD_W_REMOVED_CARD
                    Return "SCARD_REMOVED_CARD"
                Case SCARD_W_RESET_CARD
                    Return "SCARD_RESET_CARD"
                Case SCARD_W_SECURITY_VIOLATION
                    Return "SCARD_SECURITY_VIOLATION"
                Case SCARD_W_UNPOWERED_CARD
                    Return "SCARD_UNPOWERED_CARD"
                Case SCARD_W_UNRESPONSIVE_CARD
                    Return "SCARD_UNRESPONSIVE_CARD"
                Case SCARD_W_UNSUPPORTED_CARD
                    Return "SCARD_UNSUPPORTED_CARD"
                Case SCARD_W_WRONG_CHV
                    Return "SCARD_WRONG_CHV"
                Case Else
                    Return "???"
            End Select
        End Function

        ''' <summary>
        ''' CTLCode packs a device I/O control code: device type from bit 16 up, access in bits 14
        ''' to 15, function in bits 2 to 13, method in bits 0 to 1. Func is cut to 12 bits and
        ''' Access and Method to 2 bits, so larger values are silently truncated rather than
        ''' rejected. DeviceType is not masked. Example: CTLCode(FILE_DEVICE_SMARTCARD, 3500,
        ''' METHOD_BUFFERED, FILE_ANY_ACCESS) is &amp;H310000 Or (&amp;HDAC &lt;&lt; 2) =
        ''' &amp;H3136B0.
        ''' </summary>
        Public Function CTLCode(DeviceType As UInt32, Func As UInt32, Method As UInt32, Access As UInt32) As UInt32
            Return ((DeviceType << 16) Or ((Access And 3) << 14) Or ((Func And &HFFF) << 2) Or (Method And 3))
        End Function

        ''' <summary>
        ''' These are already full control codes, with device type &amp;H31 in the upper bits and
        ''' the function number times 4 below; &amp;H310004 is function 1. Passing them through
        ''' CTLCode again would not give the same value. The last four constants of this group are
        ''' bare function numbers instead.
        ''' </summary>
        Public Const _SMARTCARD_POWER As Int32 = &H310004
        Public Const _SMARTCARD_GET_ATTRIBUTE As Int32 = &H310008
        Public Const _SMARTCARD_SET_ATTRIBUTE As Int32 = &H31000C
        Public Const _SMARTCARD_CONFISCATE As Int32 = &H310010
        Public Const _SMARTCARD_TRANSMIT As Int32 = &H310014
        Public Const _SMARTCARD_EJECT As Int32 = &H310018
        Public Const _SMARTCARD_SWALLOW As Int32 = &H31001C
        Public Const _SMARTCARD_READ As Int32 = &H310020
        Public Const _SMARTCARD_WRITE As Int32 = &H310024
        Public Const _SMARTCARD_IS_PRESENT As Int32 = &H310028
        Public Const _SMARTCARD_IS_ABSENT As Int32 = &H31002C
        Public Const _SMARTCARD_SET_PROTOCOL As Int32 = &H310030
        Public Const _SMARTCARD_GET_STATE As Int32 = &H310038
        Public Const _SMARTCARD_GET_LAST_ERROR As Int32 = &H31003C
        Public Const _SMARTCARD_GET_PERF_CNTR As Int32 = &H310040
        ''' <summary>
        ''' From here on the values are function numbers. &amp;HDAC is 3500, the same as
        ''' IOCTL_CCID_ESCAPE.
        ''' </summary>
        Public Const _CCID_ESCAPE As Int32 = &HDAC
        Public Const _GET_DEVICE_TYPE As Int32 = &HB06
        Public Const _NEW_ESCAPE_IMPLEMENTATION As Int32 = &H850
        Public Const _GET_VERSIONS As Int32 = &H801

        '----------------------------------------------------------------------------
        ' SCARD_CTL_CODE( SCM_IOCTL_GET_VERSION ) = SCM_IOCTL_VENDOR_FIRST + 1
        ' SCM_IOCTL_VENDOR_FIRST = SCARD_CTL_CODE( 2048 )
        '----------------------------------------------------------------------------
        Public Const IOCTL_SCM_GET_VERSION As UInt32 = &H312004
        Public Const IOCTL_GET_VERSIONS As Int32 = 2049
        ''' <summary>
        ''' Through CTLCode, &amp;H901 becomes &amp;H312404.
        ''' </summary>
        Public Const IOCTL_GET_DEVICE_CABAP As Int32 = &H901
        '----------------------------------------------------------------------------
        ' SCard IOCTL CCID_ESCAPE SCR_POLL routines 
        ' IoControlCode values for "vendor defined control codes"
        ' IOCTL_CCID_ESCAPE = SCARD_CTL_CODE(3500) =  0x31 << 16 | 0x0 << 14 | ( 0xDAC << 2 ) | 0x0
        '----------------------------------------------------------------------------
        Public Const IOCTL_INITIATOR_CONNECT As Int32 = &H903
        Public Const IOCTL_INITIATOR_TRANSCEIVE As Int32 = &H904
        Public Const IOCTL_INITIATOR_DISCONNECT As Int32 = &H905
        Public Const IOCTL_TARGET_RECEIVE As Int32 = &H907
        Public Const IOCTL_TARGET_SEND As Int32 = &H908

        '----------------------------------------------------------------------------
        ' Status for target initialization 
        '----------------------------------------------------------------------------
        Public Const STATUS_SUCCESS As Int32 = 0        ' Successful
        Public Const STATUS_TGT_STARTED As Int32 = 1        ' Emulation starts
        Public Const STATUS_TGT_CONNECTED As Int32 = 2        ' Connected
        Public Const STATUS_TGT_DISCONNECTED As Int32 = 3        ' Disconnected
    End Class

    Public Structure SCARD_IO_REQUEST
        Friend dwProtocol As UInt32       ' Protocol in use.
        Friend cbPciLength As UInt32      ' Length extra bytes.
    End Structure

    ''' <summary>
    ''' Under the default structure character set, szReader marshals as an ANSI string pointer,
    ''' matching the A functions bound by the Declare statements. rgbATR is fixed at 36 bytes, so
    ''' cbAtr ranges from 0 to 36.
    ''' </summary>
    Public Structure SCARD_READERSTATE
        Friend szReader As String    'Name of Reader 
        Friend pvUserData As IntPtr  'not used
        Friend dwCurrentState As UInt32
        'Value 1 in SCARD_STATE_UNKNOWN= unknown state
        'Value 2 in SCARD_STATE_ABSENT = absent
        'Value 3 in SCARD_STATE_PRESENT= present    
        Friend dwEventState As UInt32
        'Value 1 in SCARD_STATE_UNKNOWN= unknown state
        'Value 2 in SCARD_STATE_ABSENT = absent
        'Value 3 in SCARD_STATE_PRESENT= present    
        Friend cbAtr As UInt32             'ATR size in bytes 
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36, ArraySubType:=UnmanagedType.U1)>
        Friend rgbATR() As Byte            'ATR
    End Structure
#End Region

End Class
