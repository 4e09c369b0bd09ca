''' <summary>
''' Reports each change in the set of attached readers on the thread that built the object. The
''' constructor captures that thread's SynchronizationContext, or a plain one when there is none,
''' and opens its own PC/SC context. ThreadProc runs on a worker thread, waits for plug-and-play
''' events and raises ReaderListChanged through the captured context on each one. It stops when
''' Terminated is set or the wait is cancelled.
''' </summary>
Public Class TReaderListThread
    Public Event ReaderListChanged As EventHandler

    Private mContext As Threading.SynchronizationContext
    Private mPCSCDeviceContext As IntPtr
    Private mReaderState As PCSC.SCARD_READERSTATE
    Public Terminated As Boolean
    '
    Sub New()
        Dim LResult As UInteger
        '
        mReaderState = Nothing
        Terminated = False
        '
        mContext = Threading.SynchronizationContext.Current
        If mContext Is Nothing Then
            mContext = New System.Threading.SynchronizationContext()
        End If
        '
        LResult = PCSC.TPCSC.SCardEstablishContext(PCSC.TPCSC.SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, mPCSCDeviceContext)
    End Sub

    Protected Overrides Sub Finalize()
        If (Not mPCSCDeviceContext.Equals(IntPtr.Zero)) Then
            PCSC.TPCSC.SCardReleaseContext(mPCSCDeviceContext)
            mPCSCDeviceContext = IntPtr.Zero
        End If
        MyBase.Finalize()
    End Sub

    Private Sub OnReaderListChanged()
        ' Post queues the event and returns at once, so the wait loop keeps running while handlers
        ' work; the event carries no data about which reader came or went.
        mContext.Post(Sub(state) RaiseEvent ReaderListChanged(Me, EventArgs.Empty), Nothing)
    End Sub

    Public Sub ThreadProc()
        Dim LResult As UInteger
        '
        'Reader state reset
        mReaderState.cbAtr = 0
        mReaderState.dwEventState = 0
        mReaderState.dwCurrentState = 0
        ' This reserved reader name makes SCardGetStatusChange report readers being added or
        ' removed rather than card events.
        mReaderState.szReader = "\\?PNP?\Notification"
        mReaderState.pvUserData = Nothing
        '
        Try
            Try
                Terminated = False
                While Not Terminated
                    LResult = PCSC.TPCSC.SCardGetStatusChange(mPCSCDeviceContext, 250, mReaderState, 1)
                    If LResult = PCSC.TPCSC.SCARD_E_CANCELLED Then
                        Terminated = True
                    Else
                        If LResult = 0 Then
                            mReaderState.dwCurrentState = mReaderState.dwEventState
                            OnReaderListChanged()
                        End If
                    End If
                    System.Threading.Thread.Sleep(20)
                End While
            Finally
                If (Not mPCSCDeviceContext.Equals(IntPtr.Zero)) Then
                    PCSC.TPCSC.SCardReleaseContext(mPCSCDeviceContext)
                    mPCSCDeviceContext = IntPtr.Zero
                End If
            End Try
        Catch
        End Try
    End Sub
End Class
