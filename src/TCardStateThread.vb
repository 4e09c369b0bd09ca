''' <summary>
''' Watches one reader for card changes on a worker thread and passes each new state to the
''' TReaderObject that created it. The constructor opens a PC/SC context of its own. ThreadProc
''' waits on that context in 250 ms slices, and on each change it copies the reader state into the
''' parent's mSCardReaderState and calls its DoCardStateChanged. The loop ends when Terminated is
''' set or the wait is cancelled.
''' </summary>
Public Class TCardStateThread
    Private mParentReader As TReaderObject
    Private mReaderName As String
    Private mPCSCDeviceContext As IntPtr
    Private mReaderState As PCSC.SCARD_READERSTATE
    Public Terminated As Boolean

    Sub New(ByVal ParentReader As TReaderObject)
        Dim LResult As UInteger

        mParentReader = ParentReader
        mReaderName = ParentReader.ReaderName
        mReaderState = Nothing
        Terminated = False
        LResult = PCSC.TPCSC.SCardEstablishContext(PCSC.TPCSC.SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, mPCSCDeviceContext)
    End Sub

    Protected Overrides Sub Finalize()
        If (Not mPCSCDeviceContext.Equals(IntPtr.Zero)) Then
            PCSC.TPCSC.SCardReleaseContext(mPCSCDeviceContext)
            mPCSCDeviceContext = IntPtr.Zero
        End If
        MyBase.Finalize()
    End Sub

    Public Sub ThreadProc()
        Dim LResult As UInteger

        'Reader state reset
        mReaderState.cbAtr = 0
        mReaderState.dwEventState = 0
        ' State 0 (unaware) makes the first wait return at once with the reader's present state,
        ' so a card that is already inserted is reported.
        mReaderState.dwCurrentState = 0
        mReaderState.szReader = mReaderName
        mReaderState.pvUserData = Nothing
        '
        Try
            Terminated = False
            While Not Terminated
                LResult = PCSC.TPCSC.SCardGetStatusChange(mPCSCDeviceContext, 250, mReaderState, 1)
                If LResult = PCSC.TPCSC.SCARD_E_CANCELLED Then
                    Terminated = True
                Else
                    If LResult = 0 Then
                        ' Storing the reported state as the current one makes the next wait block
                        ' until something differs from it, so the same change is not reported
                        ' again.
                        mReaderState.dwCurrentState = mReaderState.dwEventState
                        '
                        mParentReader.mSCardReaderState = mReaderState
                        mParentReader.DoCardStateChanged()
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
    End Sub

End Class
