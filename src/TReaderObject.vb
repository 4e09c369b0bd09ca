''' <summary>
''' Represents one named reader: it tracks the card's state from PC/SC events and owns the card
''' connection used to exchange commands. A TCardStateThread, built in the constructor and started
''' by Start, feeds each new reader state into DoCardStateChanged, which raises CardStateChanged
''' synchronously on the creating thread only when the classified state changes. SCConnect opens or
''' reconnects the card handle, SCTransmit sends commands over it, SCDisconnect releases it (also on
''' card removal), and Dispose stops the polling thread.
''' </summary>
Public Class TReaderObject
    ''' <summary>
    ''' Protocol of the open connection; prNC means no connection or an unrecognised protocol.
    ''' SCTransmit accepts only prT0 and prT1, and the reconnect overload also accepts prRaw.
    ''' </summary>
    Private Enum TPcscProtocol
        prNC
        prT0
        prT1
        prMem
        prRaw
        prDirect
    End Enum

    Public Event CardStateChanged As EventHandler

    Private mContext As Threading.SynchronizationContext
    Private mCardStateThread As TCardStateThread
    Private mCardStateThreadThread As System.Threading.Thread
    ''' <summary>
    ''' The PC/SC context passed in by the creator, used only to open the card connection; the
    ''' polling thread uses a context of its own.
    ''' </summary>
    Private mPCSCDeviceContext As IntPtr
    ''' <summary>
    ''' Written by the polling thread just before it calls DoCardStateChanged, which reads it on
    ''' that same thread.
    ''' </summary>
    Public mSCardReaderState As PCSC.SCARD_READERSTATE
    Private mReaderName As String
    Private mATRString As String
    Private mCardState As PCSC.TPCSC.TCardState
    Private mCardHandle As IntPtr
    Private mProtocolType As TPcscProtocol
    Private mShareMode As UInteger
    Private mDisposed As Boolean

    Public ReadOnly Property ReaderName As String
        Get
            Return mReaderName
        End Get
    End Property

    Public ReadOnly Property ATR As String
        Get
            Return mATRString
        End Get
    End Property

    Public ReadOnly Property CardState As PCSC.TPCSC.TCardState
        Get
            Return mCardState
        End Get
    End Property

    Public ReadOnly Property CardHandleValid() As Boolean
        Get
            Return Not (mCardHandle = Form1.INVALID_HANDLE_VALUE)
        End Get
    End Property

    Public ReadOnly Property SCardReaderState As PCSC.SCARD_READERSTATE
        Get
            Return mSCardReaderState
        End Get
    End Property

    Sub New(ByVal ReaderName As String, ByVal PCSCDeviceContext As IntPtr)
        mReaderName = ReaderName
        mPCSCDeviceContext = PCSCDeviceContext
        mCardHandle = Form1.INVALID_HANDLE_VALUE
        ' Captured here, on the window's thread, so that CardStateChanged is raised there.
        mContext = Threading.SynchronizationContext.Current
        If mContext Is Nothing Then
            mContext = New System.Threading.SynchronizationContext()
        End If
        mCardStateThread = New TCardStateThread(Me)
        mCardStateThreadThread = New System.Threading.Thread(AddressOf mCardStateThread.ThreadProc)
        ' the poll ends with the program, whether or not the window's closing reaches Dispose
        mCardStateThreadThread.IsBackground = True
    End Sub

    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub

    Public Sub Start()
        mCardStateThreadThread.Start()
    End Sub

    Private Sub DecodeATR(ByVal ATR() As Byte)
        ' Formats every byte of the ATR as two hex digits plus a space, e.g. bytes 3B,8F give "3B
        ' 8F ".
        mATRString = ""
        For i As Integer = 0 To ATR.Length - 1
            mATRString += ATR(i).ToString("X2") + " "
        Next
    End Sub

    Private Sub OnCardStateChanged()

        Try

            ' Send blocks the polling thread until the handlers return, so the next state is not
            ' read while the current one is being handled; with the base SynchronizationContext
            ' the handlers run on the polling thread itself.
            mContext.Send(Sub(state) RaiseEvent CardStateChanged(Me, EventArgs.Empty), Nothing)

        Catch ex As Exception
            ' If Send throws, including from a handler, Form1.BackToHome is called with this
            ' method's name rather than the exception reaching the poll loop.
            Form1.BackToHome("OnCardStateChanged")
        End Try


    End Sub

    ''' <summary>
    ''' Called by the polling thread after each reported change. The ATR comes from the first cbAtr
    ''' bytes only and keeps its old text when cbAtr is 0. Flags are tested in the order present,
    ''' exclusive, in use, mute: e.g. PRESENT with INUSE but not EXCLUSIVE gives csShared, and
    ''' PRESENT alone gives csAvailable. Without PRESENT, either EMPTY or an ATR length of zero
    ''' gives csNoCard, and anything else gives csUnknown.
    ''' </summary>
    Public Sub DoCardStateChanged()
        Dim LEventState As UInteger
        Dim LCardState As PCSC.TPCSC.TCardState

        LEventState = 0
        LCardState = PCSC.TPCSC.TCardState.csUnknown
        '
        If (mSCardReaderState.cbAtr <> 0) Then
            DecodeATR(mSCardReaderState.rgbATR.Take(CInt(mSCardReaderState.cbAtr)).ToArray())
        End If
        '
        LEventState = mSCardReaderState.dwEventState
        '
        If ((LEventState And PCSC.TPCSC.SCARD_STATE_PRESENT) <> 0) Then
            If ((LEventState And PCSC.TPCSC.SCARD_STATE_EXCLUSIVE) <> 0) Then
                LCardState = PCSC.TPCSC.TCardState.csExclusive
            Else
                If ((LEventState And PCSC.TPCSC.SCARD_STATE_INUSE) <> 0) Then
                    LCardState = PCSC.TPCSC.TCardState.csShared
                Else
                    If ((LEventState And PCSC.TPCSC.SCARD_STATE_MUTE) <> 0) Then
                        LCardState = PCSC.TPCSC.TCardState.csBadCard
                    Else
                        LCardState = PCSC.TPCSC.TCardState.csAvailable
                    End If
                End If
            End If
        Else
            If ((LEventState And PCSC.TPCSC.SCARD_STATE_EMPTY) <> 0) Then
                LCardState = PCSC.TPCSC.TCardState.csNoCard
            Else
                If mSCardReaderState.cbAtr = 0 Then
                    LCardState = PCSC.TPCSC.TCardState.csNoCard
                Else
                    LCardState = PCSC.TPCSC.TCardState.csUnknown
                End If
            End If
        End If
        '
        If (LCardState <> mCardState) Then
            ' Reached only when the classified state differs from the last one; events that
            ' classify the same raise nothing, although the ATR above has already been updated.
            mCardState = LCardState
            If (mCardState = PCSC.TPCSC.TCardState.csNoCard) Then
                ' The handle is released and marked invalid, so the next SCConnect(ShareMode) opens a
                ' fresh connection instead of returning early.
                SCDisconnect()
            End If
            Call OnCardStateChanged()
        End If
    End Sub

    ''' <summary>
    ''' Reconnects the open handle with the stored share mode, asking for the protocol in use;
    ''' WarmReset resets the card, otherwise it is powered off and on. With no T0, T1 or Raw
    ''' protocol recorded, it returns SCARD_E_INVALID_PARAMETER without calling PC/SC. A granted
    ''' protocol outside those three leaves the old value in place.
    ''' </summary>
    Public Function SCConnect(ByVal WarmReset As Boolean) As UInteger
        Dim LPreferredProtocol As UInteger
        Dim LInitialization As UInteger
        Dim LActiveProtocol As UInteger
        Dim LResult As UInteger

        If mProtocolType = TPcscProtocol.prT0 Then
            LPreferredProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T0
        Else
            If mProtocolType = TPcscProtocol.prT1 Then
                LPreferredProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T1
            Else
                If mProtocolType = TPcscProtocol.prRaw Then
                    LPreferredProtocol = PCSC.TPCSC.SCARD_PROTOCOL_RAW
                Else
                    Return PCSC.TPCSC.SCARD_E_INVALID_PARAMETER
                End If
            End If
        End If
        '
        If WarmReset Then
            LInitialization = PCSC.TPCSC.SCARD_RESET_CARD
        Else
            LInitialization = PCSC.TPCSC.SCARD_UNPOWER_CARD
        End If
        '
        LResult = PCSC.TPCSC.SCardReconnect(mCardHandle, mShareMode, LPreferredProtocol, LInitialization, LActiveProtocol)
        '
        If LResult = 0 Then
            If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T0 Then
                mProtocolType = TPcscProtocol.prT0
            Else
                If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T1 Then
                    mProtocolType = TPcscProtocol.prT1
                Else
                    If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_RAW Then
                        mProtocolType = TPcscProtocol.prRaw
                    End If
                End If
            End If
        End If
        '
        Return LResult
    End Function

    ''' <summary>
    ''' Returns 0 at once if a handle is already open, without applying the new ShareMode. Direct
    ''' mode connects with no protocol; any other mode offers T0 or T1 (separate bits, so + works as
    ''' Or) and records the one granted, or prNC for anything else.
    ''' </summary>
    Public Function SCConnect(ByVal ShareMode As UInteger) As UInteger
        Dim LPreferredProtocol As UInteger
        Dim LActiveProtocol As UInteger
        Dim LResult As UInteger
        Dim LReaderName As String

        If mCardHandle <> Form1.INVALID_HANDLE_VALUE Then
            Return 0
        End If
        If mReaderName.Length > 254 Then
            LReaderName = mReaderName.Substring(1, 254)
        Else
            LReaderName = mReaderName
        End If
        ' Stored even if the connect then fails; SCConnect(WarmReset) reuses it.
        mShareMode = ShareMode
        If ShareMode = PCSC.TPCSC.SCARD_SHARE_DIRECT Then
            LResult = PCSC.TPCSC.SCardConnect(mPCSCDeviceContext, LReaderName, PCSC.TPCSC.SCARD_SHARE_DIRECT, PCSC.TPCSC.SCARD_PROTOCOL_UNDEFINED, mCardHandle,
                                              LActiveProtocol)
        Else
            LResult = PCSC.TPCSC.SCardConnect(mPCSCDeviceContext, LReaderName, ShareMode, PCSC.TPCSC.SCARD_PROTOCOL_T0 +
                                PCSC.TPCSC.SCARD_PROTOCOL_T1, mCardHandle, LActiveProtocol)
        End If
        If LResult = 0 Then
            If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T0 Then
                mProtocolType = TPcscProtocol.prT0
            Else
                If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T1 Then
                    mProtocolType = TPcscProtocol.prT1
                Else
                    If LActiveProtocol = PCSC.TPCSC.SCARD_PROTOCOL_RAW Then
                        mProtocolType = TPcscProtocol.prRaw
                    Else
                        mProtocolType = TPcscProtocol.prNC
                    End If
                End If
            End If
        End If
        '
        Return LResult
    End Function

    ''' <summary>
    ''' Unpowers the card and forgets the handle and protocol whatever SCardDisconnect returns, so
    ''' the next SCConnect(ShareMode) opens a new connection; with no handle open it returns 0.
    ''' </summary>
    Public Function SCDisconnect() As UInteger
        Dim LResult As UInteger

        If mCardHandle = Form1.INVALID_HANDLE_VALUE Then
            Return 0
        End If
        LResult = PCSC.TPCSC.SCardDisconnect(mCardHandle, PCSC.TPCSC.SCARD_UNPOWER_CARD)
        mProtocolType = TPcscProtocol.prNC
        mCardHandle = Form1.INVALID_HANDLE_VALUE
        Return LResult
    End Function

    ''' <summary>
    ''' Sends InSize bytes of InBuffer as one command under T0 or T1 only; otherwise it returns
    ''' ERROR_INVALID_PARAMETER without calling PC/SC. OutSize goes in as OutBuffer's room and comes
    ''' back as the number of bytes received; no receive header is requested.
    ''' </summary>
    Public Function SCTransmit(ByVal InBuffer() As Byte, ByVal OutBuffer() As Byte, ByVal InSize As UInteger, ByRef OutSize As UInteger) As UInteger
        Dim LResult As UInteger
        Dim LSCardIORequest As PCSC.SCARD_IO_REQUEST
        Dim LSCardIORequestLength As Integer

        LSCardIORequest = New PCSC.SCARD_IO_REQUEST()
        LSCardIORequestLength = Runtime.InteropServices.Marshal.SizeOf(LSCardIORequest)
        ' The send header must state its own size in bytes, taken from the marshalled structure.
        LSCardIORequest.cbPciLength = Convert.ToUInt32(LSCardIORequestLength)
        '
        If mProtocolType = TPcscProtocol.prT0 Then
            LSCardIORequest.dwProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T0
        Else
            If mProtocolType = TPcscProtocol.prT1 Then
                LSCardIORequest.dwProtocol = PCSC.TPCSC.SCARD_PROTOCOL_T1
            Else
                Return PCSC.TWinErrors.ERROR_INVALID_PARAMETER
            End If
        End If
        '
        LResult = PCSC.TPCSC.SCardTransmit(mCardHandle, LSCardIORequest, InBuffer, InSize, IntPtr.Zero, OutBuffer, OutSize)
        Return LResult
    End Function

    ''' <summary>
    ''' Sets the loop flag, aborts the polling thread and waits in Join until it has ended, so its
    ''' finally block has already released the polling context. A second call does nothing.
    ''' </summary>
    Public Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not Me.mDisposed Then
            If (disposing) Then
                mCardStateThread.Terminated = True
                mCardStateThreadThread.Abort()
                mCardStateThreadThread.Join()
            End If
        End If
        Me.mDisposed = True
    End Sub

End Class
