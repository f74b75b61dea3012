' Runs the SMTP listening socket and hands each incoming connection to one of a fixed ring of
' worker sockets held in the shared oSMTPSocket array. SMTPServer_Load builds the listener and the
' workers through SMTPSetupListener, which does nothing when gSMTPPort reads as zero. Connection
' requests take slots in descending order, wrapping back to NUMBER_OF_SMTP_SOCKETS. Before
' accepting, each request closes any still-open slot it will soon need. The bClosing flag, set by
' shutdown, stops the listener from relistening on state changes and stops the timer from
' rebuilding it.
Imports System.Timers

Friend Class Listen

#Region " Winsock Code "

    Public WithEvents SMTPListenTimer As System.Timers.Timer

    Public WithEvents oSMTPListen As Winsock

#End Region

    ''' <summary>
    ''' Set only by shutdown; StateChanged and the timer both check it before reopening the
    ''' listener.
    ''' </summary>
    Dim bClosing As Boolean
    Dim bNewSMTPSocket As Boolean

    Public Sub SMTPServer_Load()

        Try

            SMTPSetupListener()

            ' These flags are reset after setup has run, so bNewSMTPSocket ends up False even when
            ' setup set it True.
            bClosing = False
            bNewSMTPSocket = False

            CreateFolders(gHomeseerPath & "\Data\" & XapAppModule.PLUGIN_NAME)

        Catch ex As Exception
            hsWriteLogEx ( XapAppModule.PLUGIN_DEBUG, "Server Form_Load on Port " & gSMTPPort, ex.Message)
        End Try

    End Sub

    Private Sub SMTPSetupListener()
        Dim iCount As Short

        ' Val reads a non-numeric or empty port as 0, and then no listener is created.
        If Not CInt(Val(gSMTPPort)) = 0 Then

            bNewSMTPSocket = True
            oSMTPListen = New Winsock
            oSMTPListen.LocalPort = CType(Val(gSMTPPort), Integer)

            ' Slots 1 through NUMBER_OF_SMTP_SOCKETS are created, and each worker is given this
            ' Listen instance and its own index.
            For iCount = 1 To NUMBER_OF_SMTP_SOCKETS
                oSMTPSocket(iCount) = New WinsockArray(Me, iCount)
                oSMTPSocket(iCount).OnConnectResponse = gOnConnectResponse
            Next iCount

            iNumberOfOpenedSMTPSockets = 0
            ' Starting at the top slot means the first connection is accepted on the slot below
            ' it; the top slot is reached only after wrapping.
            iNextSMTPSocket = NUMBER_OF_SMTP_SOCKETS

            SMTPContinueListening()
            If bTCPDebug Then
                TCPtsoWriteLine("SMTP Listener started on port " & gSMTPPort)
            End If

        End If

    End Sub

    Private Sub SMTPServer_Shutdown()
        Dim iCount As Short

        Try

            ' Set before anything is closed, so state changes caused by closing do not trigger
            ' ReListen.
            bClosing = True

            If Not TCPtso Is Nothing Then
                If bTCPDebug Then TCPtsoWriteLine("TCPServer_Shutdown for Listen")
                TCPtso.Close()
                TCPtso = Nothing
            End If

            For iCount = 1 To NUMBER_OF_SMTP_SOCKETS
                If Not oSMTPSocket(iCount) Is Nothing Then
                    If Not oSMTPSocket(iCount).Winsock.State = WinsockStates.Closed Then _
                                                oSMTPSocket(iCount).Winsock.Close()
                End If
            Next

            ' Clearing runs from index 0, while the closing loop above started at 1.
            For iCount = 0 To NUMBER_OF_SMTP_SOCKETS
                oSMTPSocket(iCount) = Nothing
            Next

        Catch ex As Exception

        End Try

    End Sub
    Public Sub SMTPContinueListening()
        oSMTPListen.Listen()

    End Sub

    Public Sub SMTPSocketClose(ByRef index As Short)

        If bTCPDebug Then TCPtsoWriteLine("SMTPSocketCloseInternal: Closing socket index " & index)
        ' Closing goes through the worker's own disconnect handler, called directly with this
        ' instance as the sender.
        oSMTPSocket(index).Winsock_Disconnected(Me, New System.EventArgs)

    End Sub


    Private Sub oSMTPListen_ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs) _
                        Handles oSMTPListen.ErrorReceived

        'only gets logged if there is a connection error.
        If bTCPDebug Then TCPtsoWriteLine("SMTPSocketError: for Listen ErrorCode=" & e.ErrorCode & e.Message)
        ' If closing changes the listener's state, SMTPSocket_StateChanged relistens unless
        ' bClosing is set.
        oSMTPListen.Close()

    End Sub

    Private Sub oSMTPListen_ConnectionRequest(ByVal sender As Object, _
                        ByVal e As WinsockConnectionRequestEventArgs) Handles oSMTPListen.ConnectionRequest

        Dim iOffset As Short

        Try

            ' iOffset keeps the slot number before the decrement; the connection is accepted on
            ' the decremented slot, which wraps to NUMBER_OF_SMTP_SOCKETS when it reaches 0.
            iOffset = iNextSMTPSocket
            iNextSMTPSocket = CType(iNextSMTPSocket - 1, Short)

            If iNextSMTPSocket <= 0 Then iNextSMTPSocket = NUMBER_OF_SMTP_SOCKETS

            If bTCPDebug Then _
                        TCPtsoWriteLine("SMTPConnectionRequest: for socket " & _
                                    iNextSMTPSocket & " RequestID=" & e.ClientIP & _
                                    ", ConnectionsMade=" & iNumberOfOpenedSMTPSockets)

            ' Five below the pre-decrement value is four below the accepted slot, the slot four
            ' requests ahead. With, say, 10 slots: next 10 accepts on 9 and pre-closes 5; next 1
            ' accepts on 10, and the offset -4 wraps to 6.
            iOffset = CType(iOffset - 5, Short)
            If iOffset <= 0 Then iOffset = CType((NUMBER_OF_SMTP_SOCKETS + iOffset), Short)
            If Not oSMTPSocket(iOffset).Winsock.State = WinsockStates.Closed Then
                oSMTPSocket(iOffset).CloseDelayed()
                If bTCPDebug Then _
                            TCPtsoWriteLine("SMTPConnectionRequest Closed socket" & _
                                        iOffset & " to accept future connection")
            End If

            ' A target slot that is still open is closed before Accept reuses it, dropping the
            ' older connection it held.
            If Not oSMTPSocket(iNextSMTPSocket).Winsock.State = WinsockStates.Closed Then
                oSMTPSocket(iNextSMTPSocket).CloseDelayed()
                If bTCPDebug Then
                    TCPtsoWriteLine("SMTPConnectionRequest Closed socket" & _
                                iNextSMTPSocket & " to accept connection")
                End If
            End If

            oSMTPSocket(iNextSMTPSocket).Winsock.Accept(e.Client)

        Catch ex As Exception
            hsWriteLogEx(XapAppModule.PLUGIN_DEBUG, "SMTPListen_ConnectionRequest ", ex.Message)
        End Try
    End Sub

    Public Sub SMTPSocketSendComplete(ByVal index As Short)

        ' Unlike the other log calls here, this one is not gated by bTCPDebug.
        TCPtsoWriteLine("SMTPListen SendComplete " & index)
        oSMTPSocket(index).SendComplete()

    End Sub
    Public Sub SMTPSocket_StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs) Handles oSMTPListen.StateChanged

        If bTCPDebug Then TCPtsoWriteLine("SMTP Listen StateChanged to " & oSMTPListen.State)
        If Not bClosing Then
            ' While not closing, any state change of the listener leads to ReListen.
            oSMTPListen.ReListen()
            If bTCPDebug Then TCPtsoWriteLine("SMTP Listen Relisten state is " & oSMTPListen.State)
        End If

    End Sub
    Private Sub SMTPListenTimer_Tick(ByVal sender As Object, ByVal eventArgs As _
                        System.Timers.ElapsedEventArgs) Handles SMTPListenTimer.Elapsed

        ' Stopping the timer first means each time it elapses, the listener is rebuilt once and
        ' not again until the timer is restarted.
        SMTPListenTimer.Stop()
        If Not bClosing Then SMTPSetupListener()
    End Sub
End Class
