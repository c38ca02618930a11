Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports System.ServiceProcess


Public Class cListener


    ''' <summary>
    ''' Thread created by Start that runs StartListener; it is also exposed read-only through the
    ''' Incoming property.
    ''' </summary>
    Public mIncoming As Threading.Thread
    ''' <summary>
    ''' Shared stop and pause flags; StartListener reads StopThread and Pause on every loop pass, so
    ''' stopping or suspending the listener is done by setting them on this object.
    ''' </summary>
    Private mThreadAction As cThreadActionState
    ''' <summary>
    ''' Listening socket for the current pass; StartListener creates a new one each time it enters
    ''' listening and closes it in its Finally block.
    ''' </summary>
    Private mListener As Sockets.Socket = Nothing
    ''' <summary>
    ''' Socket of the one client being served; clients are handled one after another on the listener
    ''' thread, so a single field holds the current connection.
    ''' </summary>
    Private mClientSocket As Sockets.Socket = Nothing
    ''' <summary>
    ''' Backlog passed to Listen; StartListener reads it each time it binds, so it should be set
    ''' before Start.
    ''' </summary>
    Private mMaxConnections As Integer
    ''' <summary>
    ''' Port bound on all IPv4 interfaces through the Port property; StartListener reads it on every
    ''' binding pass.
    ''' </summary>
    Private mPort As Integer

    ''' <summary>
    ''' Shared version handed to the user record constructor when LeaseOutLicenseRequest creates a
    ''' new leased record.
    ''' </summary>
    Private Shared mServiceVersion As System.Version

    ''' <summary>
    ''' Stores the flag object by reference, so later changes to StopThread or Pause made through
    ''' that same object are seen by the listener loop.
    ''' </summary>
    Public Sub New(ByVal pThreadAction As cThreadActionState)

        mThreadAction = pThreadAction

    End Sub


    ''' <summary>
    ''' Runs StartListener on a new background thread and returns at once; a background thread does
    ''' not keep the process alive, and a clean stop goes through the StopThread flag. Port and
    ''' MaxConnections should already be set.
    ''' </summary>
    Public Sub Start()


        mIncoming = New Threading.Thread(AddressOf StartListener)
        mIncoming.Priority = ThreadPriority.Normal
        mIncoming.IsBackground = True
        mIncoming.Start()

    End Sub


    ''' 
    ''' StartListener - Starts the TCP Listening thread
    ''' 
    Private Sub StartListener()


        ' Outer loop: each pass binds a fresh socket and serves clients until stop or pause, then
        ' Finally closes it and the thread sleeps before trying again; while paused a pass only
        ' sleeps. An error while binding or serving is logged and the next pass starts over, so a
        ' busy port or a failed lookup leads to repeated retries rather than an ended thread.
        While mThreadAction.StopThread = False
            If mThreadAction.Pause = False Then
                Try
                    Dim lEndPoint As IPEndPoint = Nothing


                    ' IPv4 TCP socket; a new one is needed on each pass because the previous one
                    ' was closed in Finally and a closed Socket cannot be reused.
                    mListener = New Socket(Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                    ' The host name lookup runs before binding; a SocketException here, or an
                    ' empty address list that makes AddressList(0) throw, ends the pass through
                    ' the Catch blocks below even though the bind itself uses IPAddress.Any.
                    Dim lHostEntry As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName)
                    Dim lLocalIPAddress As IPAddress = lHostEntry.AddressList(0)


                    ' IPAddress.Any accepts connections on every local IPv4 interface at the
                    ' configured Port.
                    lEndPoint = New Net.IPEndPoint(Net.IPAddress.Any, Port)
                    mListener.Bind(lEndPoint)
                    ' mMaxConnections sizes the queue of pending connections that wait while one
                    ' client is being served; it is not a limit on licenses.
                    mListener.Listen(mMaxConnections)

                    ' New Byte(1024) gives 1025 bytes, since a VB array bound is the highest
                    ' index; each Receive reads at most that many.
                    Dim lBuffer(1024) As Byte

                    ' Serves one client at a time: a client is accepted, read, answered and closed
                    ' before the next Poll, so other clients wait in the listen backlog.
                    While mThreadAction.StopThread = False And mThreadAction.Pause = False
                        ' Waits a second at a time for a client, so that a stop or pause ends the listening.
                        If Not mListener.Poll(1000000, SelectMode.SelectRead) Then Continue While
                        ' Poll has reported a pending connection, so Accept returns here without
                        ' blocking.
                        mClientSocket = mListener.Accept()

                        ' A client that sends nothing for 30 seconds is dropped below.
                        mClientSocket.ReceiveTimeout = 30000

                        ' Accumulates the decoded text across Receive calls until the <EOF> marker
                        ' is present; it starts as Nothing, and Nothing & text yields just the
                        ' text.
                        Dim lCommand As String = Nothing
                        ' Start of the whole-request deadline; Now.Ticks counts 100-nanosecond
                        ' units, so the check below divides by 10,000,000 to get seconds.
                        Dim lStartTicks As Long = Now.Ticks
                        While True
                            lBuffer = New Byte(1024) {}

                            Dim lNumberReceived As Integer


                            Try
                                ' Blocks for up to ReceiveTimeout; returns 0 when the client has
                                ' shut down its sending side.
                                lNumberReceived = mClientSocket.Receive(lBuffer)
                            Catch ex As SocketException
                                ' Timed out or reset by the client: dropped as a closed connection.
                                lNumberReceived = 0
                            End Try

                            ' ASCII maps each byte to one character, so a message split across
                            ' reads rejoins without broken characters; bytes above 127 decode as
                            ' question marks.
                            lCommand = lCommand & (System.Text.Encoding.ASCII.GetString(lBuffer, 0, lNumberReceived))

                            ' Ends the connection on a closed or timed-out client, or once more
                            ' than 30 seconds have passed since Accept, e.g. 310,000,000 ticks /
                            ' 10,000,000 = 31 seconds. This test comes before the <EOF> test, so a
                            ' complete message whose last part arrives after 30 seconds is closed
                            ' without a reply.
                            If lNumberReceived = 0 Or (Now.Ticks - lStartTicks) / 10000000 > 30 Then
                                ' Shutdown and Close each sit in their own Try, so a failure in
                                ' one, for example on a socket already reset by the client,
                                ' neither skips the other nor reaches the outer handlers that
                                ' would tear down the listener.
                                Try
                                    mClientSocket.Shutdown(SocketShutdown.Both)
                                Catch ex As Exception

                                End Try

                                Try
                                    mClientSocket.Close()
                                Catch ex As Exception

                                End Try
                                Exit While
                            End If

                            ' The marker may arrive in any read; the whole accumulated text,
                            ' including <EOF> and anything received after it in the same read,
                            ' goes to ProcessCommand.
                            If lCommand.IndexOf("<EOF>") > -1 Then
                                Dim lOut As String = Nothing


                                Try
                                    WriteLogEvent("Mesg:" & lCommand, 15, EventLogEntryType.Information, My.Resources.Source, "", "")
                                    ' ProcessCommand fills lOut; its Boolean result is not used
                                    ' here, so an unknown command still receives the "No Users"
                                    ' reply.
                                    ProcessCommand(lCommand, lOut)
                                    ' One Send of the ASCII reply; if a handler returned Nothing,
                                    ' GetBytes throws ArgumentNullException, the Catch below logs
                                    ' it, and the socket is closed without any reply.
                                    mClientSocket.Send(System.Text.Encoding.ASCII.GetBytes(lOut), System.Text.Encoding.ASCII.GetBytes(lOut).Length, SocketFlags.None)
                                Catch ex As Exception
                                    ' A handler or send failure is logged and the connection
                                    ' closed, while the listener keeps accepting clients.
                                    WriteLogEvent(My.Resources.ThreadErrorMessage & "_" & ex.ToString & "_" & Now.ToString, THREAD_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
                                End Try
                                ' The connection is closed after one request and reply, so a
                                ' client needs a new connection for each command.
                                Try
                                    mClientSocket.Shutdown(SocketShutdown.Both)
                                Catch ex As Exception

                                End Try

                                Try
                                    mClientSocket.Close()
                                Catch ex As Exception

                                End Try

                                ' Leaves the read loop; the outer While goes back to Poll for the
                                ' next client.
                                Exit While
                            End If
                        End While
                    End While
                Catch exSocket As SocketException

                    ' Socket errors from lookup, bind, listen or accept end this listening pass;
                    ' Finally closes the listener and the outer loop retries after the sleep.
                    WriteLogEvent(My.Resources.ThreadErrorMessage & "_" & exSocket.ToString & "_" & Now.ToString, THREAD_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")

                Catch ex As ThreadAbortException

                    ' The runtime rethrows a ThreadAbortException when this Catch ends, so after
                    ' logging the Finally still runs and the thread finishes.
                    WriteLogEvent(My.Resources.ThreadAbortMessage & "_" & ex.ToString & "_" & Now.ToString, THREAD_ABORT_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")

                Catch ex As Exception

                    ' Any other failure is handled like a socket error: logged, listener closed,
                    ' retried on the next pass.
                    WriteLogEvent(My.Resources.ThreadErrorMessage & "_" & ex.ToString & "_" & Now.ToString, THREAD_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")


                Finally
                    ' Frees the port, so that the next pass can bind it again.
                    If mListener IsNot Nothing Then mListener.Close()
                End Try
            End If

            ' Pause between passes, which also limits how often a failing bind is retried; skipped
            ' when stopping so the thread exits at once.
            If mThreadAction.StopThread = False Then Thread.Sleep(THREAD_WAIT_LISTEN)

        End While
    End Sub

    ''' <summary>
    ''' Parses one request of the form NAME##field##field...&lt;EOF&gt; and routes it to a handler
    ''' whose string result becomes pOut, the reply sent to the client. Returns True for a known
    ''' command; returns False for Nothing, a text too short to strip, an unknown name or an
    ''' exception, and in the last two cases pOut is "No Users".
    ''' </summary>
    Private Function ProcessCommand(ByVal pCommand As String, ByRef pOut As String) As Boolean

        Try
            Dim lParameters() As String

            ' From StartListener the text always contains <EOF>, so this guard matters only for
            ' other callers; returning here leaves pOut unassigned.
            If pCommand Is Nothing Then Return False


            Try
                ' Removes the last five characters, e.g. "GETDATETIME<EOF>" (16 characters)
                ' becomes "GETDATETIME" through Remove(11, 5). The marker is removed only when it
                ' ends the text; otherwise the last five characters go and the marker stays. A
                ' text shorter than five characters throws and returns False.
                pCommand = pCommand.Remove(pCommand.Length - 5, "<EOF>".Length)
            Catch
                Return False
            End Try

            ' Splits on "##"; e.g. "CHECKINLICENSEREQUEST##PC7##ann" gives three fields: command,
            ' computer name and user name. A trailing "##" adds an empty field. Handlers read the
            ' fields by position.
            lParameters = Split(pCommand, "##")

            If lParameters.Length > 0 Then
                ' UCase makes only the command name case-insensitive; the remaining fields keep
                ' their case as sent.
                Dim lCommand As String = UCase(lParameters(0))
                If lCommand = "GETDATETIME" Then
                    pOut = GetDateTime()
                ElseIf lCommand = "GETSERVICESTATUS" Then
                    pOut = GetServiceStatus(lParameters)
                ElseIf lCommand = "GETPROCESSLIST" Then
                    pOut = GetProcessList()
                ElseIf lCommand = "GETLOGSETTINGS" Then
                    pOut = GetLogSettings()
                ElseIf lCommand = "SETLOGSETTINGS" Then
                    pOut = SetLogSettings(lParameters)
                ElseIf lCommand = "CHECKOUTLICENSEREQUEST" Then
                    pOut = CheckOutLicenseRequest(lParameters)
                ElseIf lCommand = "USERCHECKSTATUS" Then
                    pOut = CheckUserStatus(lParameters)
                ElseIf lCommand = "CHECKINLICENSEREQUEST" Then
                    pOut = CheckInLicenseRequest(lParameters)
                ElseIf lCommand = "CHECKINFORCEREQUEST" Then
                    pOut = CheckInForceRequest(lParameters)
                ElseIf lCommand = "LEASEOUTLICENSEREQUEST" Then
                    ' Needs at least four fields, command, machine ID, user name and expiry date,
                    ' as in "LEASEOUTLICENSEREQUEST##PC7##ann##" followed by a date; fewer fields
                    ' get a fixed error reply.
                    If lParameters.Length > 3 Then
                        pOut = LeaseOutLicenseRequest(lParameters(1), lParameters(2), lParameters(3))
                    Else
                        pOut = "Invalid Lease Renewal Information"
                    End If
                ElseIf lCommand = "LEASEINLICENSEREQUEST" Then
                    pOut = LeaseInLicenseRequest(lParameters)
                ElseIf lCommand = "GETMAXLEASEDAYS" Then
                    ' The reply is the current lease-day limit as plain digits.
                    pOut = _MaximumLeaseDays.ToString
                ElseIf lCommand = "UPDATEMAXLEASEDAYS" Then
                    pOut = UpdateMaxLeaseDays(lParameters)
                ElseIf lCommand = "GETCURRENTUSERS" Then
                    pOut = GetCurrentUsers()
                Else
                    ' An unknown name still gets this text as its reply; only the False result
                    ' tells it apart from a real answer.
                    pOut = "No Users"
                    Return False
                End If

                Return True

            End If
        Catch ex As Exception
            ' An exception from any handler produces the same reply as an unknown command.
            pOut = "No Users"
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Grants or confirms a seat for fields [command, computer, user]. An existing leased record is
    ''' rechecked against the lease rules, an existing plain record only gets LastCheck refreshed,
    ''' and an unknown computer gets a new record when a seat is free. The reply is a "##"-separated
    ''' outcome ending in "##&lt;EOF&gt;", such as "CheckOutSuccessful##PC7##ann##&lt;EOF&gt;".
    ''' </summary>
    Private Function CheckOutLicenseRequest(ByVal pParameters() As String) As String
        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""

        Dim lMessage As String = ""

        ' Every handler that reads or changes the shared user collection locks the collection
        ' object itself, so the change, SaveUsers and the _CurrentUsers update happen as one step
        ' with respect to any other code taking the same lock.
        SyncLock _CASCADeUsers



            If (pParameters Is Nothing) = False Then
                If pParameters.Count > 0 Then

                    Dim i As Integer = 0
                    ' Positional parse shared by the handlers: field 0 is the command, 1 the
                    ' computer name, 2 the user name; further fields are ignored except in the
                    ' trace, and a missing field leaves its variable as "".
                    For Each lParameter As String In pParameters
                        If i = 0 Then
                            lCommand = lParameter
                        ElseIf i = 1 Then
                            lComputerName = lParameter
                        ElseIf i = 2 Then
                            lUserName = lParameter
                        End If

                        ' Builds "##field##field..." starting from Nothing, e.g.
                        ' "##CHECKOUTLICENSEREQUEST##PC7##ann"; every branch below replaces it
                        ' with an outcome string, so this text is never returned by this handler.
                        lTrace = lTrace & "##" & lParameter


                        i = i + 1
                    Next
                    ' The computer name is the lookup key; the user name is only stored and
                    ' logged.
                    If lComputerName <> "" Then
                        'Check to see if user exists
                        lNewCASCADeUser = _CASCADeUsers.Item(lComputerName)
                        If lNewCASCADeUser Is Nothing = False Then
                            'Check lease license and fix if expired
                            If lNewCASCADeUser.LeaseLicense = True Then ' Deal with User leased checkout

                                ' A lease with a forced check-in pending, set by
                                ' CheckInForceRequest, or a server limit of zero days ends at
                                ' once, and the reply tells the client its lease is gone.
                                If _MaximumLeaseDays = 0 Or lNewCASCADeUser.CheckInStatus = "Checkin Pending" Then
                                    'Zero lease days always terminates lease


                                    'Terminate Lease
                                    _CASCADeUsers.Remove(lNewCASCADeUser)
                                    lTrace = "LeaseForceCheckIn##" & lComputerName & "##" & lUserName & "##<EOF>"
                                    lMessage = "Lease Terminated"
                                ElseIf lNewCASCADeUser.LeaseExpireDate <= Now Then 'Check expiration date
                                    lTrace = "LeaseExpired##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    _CASCADeUsers.Remove(lNewCASCADeUser)
                                    lMessage = "Lease Expired on " & lNewCASCADeUser.LeaseExpireDate.ToString
                                ElseIf lNewCASCADeUser.LeaseExpireDate > Now.AddDays(_MaximumLeaseDays) Then
                                    'Reduce lease time remaining to _MaximumLeaseDays
                                    lNewCASCADeUser.LastCheck = Now
                                    ' Caps a lease longer than the current limit: with a limit of
                                    ' 7 days and an expiry 10 days away, 10 > 7, so the new expiry
                                    ' is now plus 6 days. An expiry exactly 7 days away is kept,
                                    ' since the test is strictly greater.
                                    lNewCASCADeUser.LeaseExpireDate = Now.AddDays(_MaximumLeaseDays - 1)
                                    _CASCADeUsers.Add(lNewCASCADeUser)
                                    lTrace = "LeaseReset##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    lMessage = "Lease Reduced to Expire on " & lNewCASCADeUser.LeaseExpireDate.ToString
                                Else 'Valid
                                    lNewCASCADeUser.LastCheck = Now
                                    _CASCADeUsers.Add(lNewCASCADeUser)
                                    lTrace = "LeaseOK##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    lMessage = "Lease Valid"
                                End If
                                ' Saves after every leased outcome, including the valid case where
                                ' only LastCheck changed.
                                SaveUsers()
                            Else

                                ' A plain checkout for a computer that already holds a seat is
                                ' confirmed without using another seat; CheckInStatus is not
                                ' examined on this path.
                                lNewCASCADeUser.LastCheck = Now
                                _CASCADeUsers.Add(lNewCASCADeUser)

                                SaveUsers()
                                lTrace = "CheckOutExistingUserAdded##" & lComputerName & "##" & lUserName & "##<EOF>"
                                lMessage = "License Already Checked Out"

                            End If
                            WriteLogEvent(lMessage, CHECKOUT_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)

                        Else

                            'License Not Already Checked Out
                            If _CASCADeUsers.Count < _MaxConcurrentUsers Then 'Check Out new License

                                ' Reached only when Count is below _MaxConcurrentUsers: with a
                                ' limit of 5, four records allow this fifth checkout and five
                                ' records reject it. Leased and plain records count alike.
                                lNewCASCADeUser = New cCASCADeUser
                                lNewCASCADeUser.ComputerName = lComputerName
                                lNewCASCADeUser.UserName = lUserName
                                lNewCASCADeUser.CheckOutDate = Now
                                lNewCASCADeUser.LastCheck = Now
                                _CASCADeUsers.Add(lNewCASCADeUser)

                                SaveUsers()
                                lTrace = "CheckOutSuccessful##" & lComputerName & "##" & lUserName & "##<EOF>"
                                WriteLogEvent("License Checked Out", CHECKOUT_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)

                            Else
                                lTrace = "CheckOutFailedLicenseNotAvailable##" & lComputerName & "##" & lUserName & "##<EOF>"
                                WriteLogEvent("License Checkout Failed, Non Available", CHECKOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, lComputerName, lUserName)
                            End If
                        End If
                    Else
                        lTrace = "CheckOutFailedInvalidComputerName##<EOF>"
                        WriteLogEvent("License Checkout Failed, Invalid Computer Name", CHECKOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, lComputerName, lUserName)
                    End If
                Else
                    lTrace = "CheckOutFailedMissingParameters##<EOF>"
                    WriteLogEvent("License Checkout Failed, Missing Parameters", CHECKOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                End If

            Else
                lTrace = "CheckOutFailedInvalidParameters##<EOF>"
                WriteLogEvent("License Checkout Failed, Invalid Parameters", CHECKOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
            End If

            ' Kept equal to the collection size after every request, whatever the outcome.
            _CurrentUsers = _CASCADeUsers.Count
        End SyncLock

        Return lTrace

    End Function

    ''' <summary>
    ''' Returns a seat for fields [command, computer, user]. A plain record is removed outright. A
    ''' leased record gets the same four-way lease check as checkout, so a valid lease stays held
    ''' and the reply reports its expiry; only a terminated or expired lease is removed here,
    ''' whereas LeaseInLicenseRequest removes leases unconditionally.
    ''' </summary>
    Private Function CheckInLicenseRequest(ByVal pParameters() As String) As String

        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""
        Dim lMessage As String = ""


        SyncLock _CASCADeUsers
            If pParameters Is Nothing = False Then
                If pParameters.Count > 0 Then

                    Dim i As Integer = 0
                    For Each lParameter As String In pParameters
                        If i = 0 Then
                            lCommand = lParameter
                        ElseIf i = 1 Then
                            lComputerName = lParameter
                        ElseIf i = 2 Then
                            lUserName = lParameter
                        End If

                        lTrace = lTrace & "##" & lParameter


                        i = i + 1
                    Next

                    If lComputerName <> "" Then
                        lNewCASCADeUser = _CASCADeUsers.Item(lComputerName)
                        If lNewCASCADeUser Is Nothing = False Then
                            If lNewCASCADeUser.LeaseLicense = True Then
                                ' Same rule as in checkout: a zero-day limit or a pending forced
                                ' check-in releases the lease now.
                                If _MaximumLeaseDays = 0 Or lNewCASCADeUser.CheckInStatus = "Checkin Pending" Then
                                    'Zero Lease days give terminated license (Closes clients leaserenewals upon being returned.)

                                    lTrace = "CheckInLeaseReturned##" & lComputerName & "##" & lUserName & "##<EOF>"
                                    _CASCADeUsers.Remove(lNewCASCADeUser)
                                    lMessage = "Terminated Leased License Returned"

                                ElseIf lNewCASCADeUser.LeaseExpireDate <= Now Then
                                    'Expired License Returned
                                    lTrace = "CheckInLeaseExpired##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    _CASCADeUsers.Remove(lNewCASCADeUser)
                                    lMessage = "Expired Lease License Returned - " & lNewCASCADeUser.LeaseExpireDate.ToString


                                ElseIf lNewCASCADeUser.LeaseExpireDate > Now.AddDays(_MaximumLeaseDays) Then
                                    'Reduce lease time remaining to LeaseMax
                                    lNewCASCADeUser.LastCheck = Now
                                    ' With a 7-day limit, an expiry 10 days out becomes now plus 6
                                    ' days; the lease remains held.
                                    lNewCASCADeUser.LeaseExpireDate = Now.AddDays(_MaximumLeaseDays - 1)
                                    lTrace = "CheckInLeaseReset##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    _CASCADeUsers.Add(lNewCASCADeUser)
                                    lMessage = "Lease License Reduced to Expire On " & lNewCASCADeUser.LeaseExpireDate.ToString


                                Else
                                    'Still valid
                                    lNewCASCADeUser.LastCheck = Now
                                    lTrace = "CheckInLeaseCurrent##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                    _CASCADeUsers.Add(lNewCASCADeUser)
                                    lMessage = "Lease Valid, Expires on " & lNewCASCADeUser.LeaseExpireDate.ToString


                                End If
                                ' Every leased outcome is saved and logged as a successful
                                ' check-in, including the cases where the lease is kept.
                                SaveUsers()
                                WriteLogEvent(lMessage, CHECKIN_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)
                            Else
                                lTrace = "CheckInSuccessful##" & lComputerName & "##" & lUserName & "##<EOF>"
                                ' A plain checkout is released here whether or not a forced
                                ' check-in is pending.
                                _CASCADeUsers.Remove(lNewCASCADeUser)
                                SaveUsers()
                                WriteLogEvent("License Checkin Complete", CHECKIN_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)

                            End If
                        Else
                            ' An unknown computer is reported as a failure and the collection is
                            ' left unchanged.
                            lTrace = "CheckInFailedComputerNotFound##" & lComputerName & "##" & lUserName & "##<EOF>"
                            WriteLogEvent("License Checkin Failed, Computer ID not Found", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, lComputerName, lUserName)
                        End If
                    Else
                        lTrace = "CheckInFailedInvalidComputerName##<EOF>"
                        WriteLogEvent("Checkin Failed, Invaild Computer Name", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                    End If
                Else
                    lTrace = "CheckInFailedMissingParameters##<EOF>"
                    WriteLogEvent("Checkin Failed, Missing Parameters", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                End If

            Else
                lTrace = "CheckInFailedInvalidParameters##<EOF>"
                WriteLogEvent("Checkin Failed, Invalid Parameters", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
            End If

            _CurrentUsers = _CASCADeUsers.Count
        End SyncLock

        Return lTrace

    End Function

    ''' <summary>
    ''' Marks a computer's record "Checkin Pending" instead of removing it; the record is removed on
    ''' its next CheckUserStatus, and for a lease also on its next checkout or check-in, while
    ''' LeaseOutLicenseRequest refuses to renew it. The reply is
    ''' "ForcedCheckInPending##computer##user##&lt;EOF&gt;", or "ForcedCheckInFailed..." when the
    ''' name is empty or not found.
    ''' </summary>
    Private Function CheckInForceRequest(ByVal pParameters() As String) As String

        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""

        Dim lCheckForced As Boolean = False

        SyncLock _CASCADeUsers
            If pParameters Is Nothing = False Then
                If pParameters.Count > 0 Then

                    Dim i As Integer = 0
                    For Each lParameter As String In pParameters
                        If i = 0 Then
                            lCommand = lParameter
                        ElseIf i = 1 Then
                            lComputerName = lParameter
                        ElseIf i = 2 Then
                            lUserName = lParameter
                        End If

                        lTrace = lTrace & "##" & lParameter


                        i = i + 1
                    Next
                    If lComputerName <> "" Then
                        lNewCASCADeUser = _CASCADeUsers.Item(lComputerName)
                        If lNewCASCADeUser Is Nothing = False Then

                            lNewCASCADeUser.LastCheck = Now
                            ' This exact string is what CheckUserStatus, the lease branches of
                            ' checkout and check-in, and LeaseOutLicenseRequest compare against,
                            ' so it must stay identical in all of them.
                            lNewCASCADeUser.CheckInStatus = "Checkin Pending" 'License will Check in at next CheckUserStatus call

                            SaveUsers()
                            lCheckForced = True
                        End If
                    End If

                End If
                ' An empty computer name and an unknown one both end here with lCheckForced still
                ' False.
                If lCheckForced = True Then
                    lTrace = "ForcedCheckInPending##" & lComputerName & "##" & lUserName & "##<EOF>"
                    ' The log entry carries no computer or user name; they appear only in the
                    ' reply.
                    WriteLogEvent("Forced Checkin Pending", CHECKIN_PENDING, EventLogEntryType.Information, My.Resources.Source, "", "")
                Else
                    lTrace = "ForcedCheckInFailed##" & lComputerName & "##" & lUserName & "##<EOF>"
                    WriteLogEvent("Forced Checkin Failed", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                End If
            Else
                WriteLogEvent("Forced Check in Failed", CHECKIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                lTrace = "ForcedCheckInFailed##<EOF>"
            End If

            _CurrentUsers = _CASCADeUsers.Count

        End SyncLock

        Return lTrace
    End Function

    ''' <summary>
    ''' Periodic status call for fields [command, computer, user]. It refreshes LastCheck, enforces
    ''' pending forced check-ins and lease limits, and when the computer holds no seat but one is
    ''' free, checks one out on the spot. An exception is logged and whatever lTrace held at that
    ''' point is returned, possibly the raw "##field..." text.
    ''' </summary>
    Private Function CheckUserStatus(ByVal pParameters() As String) As String
        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""
        Dim lMessage As String = ""

        ' One timestamp for the whole call, so LastCheck, the expiry comparisons and any new
        ' expiry all use the same instant.
        Dim lCommTime As DateTime = Now


        Try
            SyncLock _CASCADeUsers


                If (pParameters Is Nothing) = False Then
                    If pParameters.Count > 0 Then

                        Dim i As Integer = 0
                        For Each lParameter As String In pParameters
                            If i = 0 Then
                                lCommand = lParameter
                            ElseIf i = 1 Then
                                lComputerName = lParameter
                            ElseIf i = 2 Then
                                lUserName = lParameter
                            End If

                            lTrace = lTrace & "##" & lParameter


                            i = i + 1
                        Next
                        If lComputerName <> "" Then
                            'Check to see if user is checked out

                            lNewCASCADeUser = _CASCADeUsers.Item(lComputerName)
                            If lNewCASCADeUser Is Nothing = False Then
                                'User Found, Check Lease License

                                lNewCASCADeUser.LastCheck = lCommTime

                                ' LastCheck was set just above for every found record; on the
                                ' valid plain path and the valid lease path that change stays in
                                ' memory, since SaveUsers runs here only when a record is removed,
                                ' added or given a new expiry.
                                If lNewCASCADeUser.LeaseLicense = True Then 'Leased License
                                    ' A zero-day limit ends every lease at its next status call,
                                    ' as does a forced check-in set by CheckInForceRequest.
                                    If (lNewCASCADeUser.CheckInStatus = "Checkin Pending") Or (_MaximumLeaseDays = 0) Then
                                        'Closes clients leaserenewals upon being returned. Clients should be forced into leaserenewal checkins 
                                        'if renewal is set for longer than expiration period
                                        'and _MaximumLeaseDays = 0
                                        lTrace = "StatusLeaseCheckInForced##" & lComputerName & "##" & lUserName & "##<EOF>"
                                        lMessage = "Status: Lease Terminated" 'Attempt Checkin to close lease

                                        _CASCADeUsers.Remove(lNewCASCADeUser)
                                        SaveUsers()
                                    Else
                                        'Check lease expire date
                                        If lNewCASCADeUser.LeaseExpireDate <= lCommTime Then
                                            'Expired Lease License - Checkin User
                                            lTrace = "StatusLeaseExpired##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                            lMessage = "Status: Lease Expired on " & lNewCASCADeUser.LeaseExpireDate.ToString


                                            _CASCADeUsers.Remove(lNewCASCADeUser)

                                            SaveUsers()
                                        ElseIf lNewCASCADeUser.LeaseExpireDate > lCommTime.AddDays(_MaximumLeaseDays) Then
                                            'Reduce lease time remaining to LeaseMax
                                            lNewCASCADeUser.LeaseExpireDate = lCommTime.AddDays(_MaximumLeaseDays - 1)
                                            ' The reply carries the shortened expiry, e.g. now
                                            ' plus 6 days when the limit is 7.
                                            lTrace = "StatusLeaseReset##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                            lMessage = "Status: Lease Reduced to " & lNewCASCADeUser.LeaseExpireDate.ToString


                                            SaveUsers()
                                        Else
                                            'Leased License Valid
                                            lTrace = "StatusLeaseOK##" & lComputerName & "##" & lUserName & "##" & lNewCASCADeUser.LeaseExpireDate.ToString & "##<EOF>"
                                            lMessage = "Status: Lease Valid until " & lNewCASCADeUser.LeaseExpireDate.ToString

                                        End If

                                    End If
                                Else

                                    ' For a plain seat, only a pending forced check-in releases it
                                    ' here; otherwise the call just confirms the seat.
                                    If lNewCASCADeUser.CheckInStatus = "Checkin Pending" Then
                                        lTrace = "StatusCheckInForced##" & lComputerName & "##" & lUserName & "##<EOF>"
                                        _CASCADeUsers.Remove(lNewCASCADeUser)
                                        lMessage = "Status: License Checkout Terminated"
                                        SaveUsers()
                                    Else
                                        'No pending checkin
                                        lTrace = "StatusCheckSuccessful##" & lComputerName & "##" & lUserName & "##<EOF>"
                                        ' A "Timeout" mark is cleared to "" as soon as the
                                        ' computer calls in, and the log records that the timeout
                                        ' was averted.
                                        If lNewCASCADeUser.CheckInStatus = "Timeout" Then
                                            lNewCASCADeUser.CheckInStatus = ""
                                            lMessage = "Status: Timeout Averted, License Still Valid"
                                        Else
                                            lMessage = "Status: License Valid"
                                        End If

                                    End If
                                End If
                                WriteLogEvent(lMessage, CHECKSTATUS_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)

                            Else

                                'Check for License Availability
                                If _CASCADeUsers.Count < _MaxConcurrentUsers Then
                                    ' Implicit checkout: a status call from a computer with no
                                    ' record takes a free seat just as CheckOutLicenseRequest
                                    ' would, with the reply
                                    ' "StatusCheckAddUser##computer##user##<EOF>".
                                    lNewCASCADeUser = New cCASCADeUser
                                    lNewCASCADeUser.ComputerName = lComputerName
                                    lNewCASCADeUser.UserName = lUserName
                                    lNewCASCADeUser.CheckOutDate = lCommTime
                                    lNewCASCADeUser.LastCheck = lCommTime
                                    lTrace = "StatusCheckAddUser##" & lComputerName & "##" & lUserName & "##<EOF>"
                                    _CASCADeUsers.Add(lNewCASCADeUser)

                                    SaveUsers()

                                    lMessage = "Status: User License Not found, License Available, License Checked out"
                                Else
                                    ' No record and no free seat: nothing is added and the reply
                                    ' reports the computer as not found.
                                    lTrace = "StatusCheckComputerNotFound##" & lComputerName & "##" & lUserName & "##<EOF>"
                                    lMessage = "Status: User License Not found, License Not Available, License Request Rejected"
                                End If
                                WriteLogEvent(lMessage, CHECKSTATUS_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)
                            End If
                        Else
                            lTrace = "StatusCheckInvalidComputerName##<EOF>"
                            lMessage = "Status: Invalid computer name"
                            WriteLogEvent(lMessage, CHECKSTATUS_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")

                        End If
                    Else
                        lTrace = "StatusCheckMissingParameters##<EOF>"
                        lMessage = "Status: Missing Parameters"
                        WriteLogEvent(lMessage, CHECKSTATUS_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                    End If

                Else
                    lTrace = "StatusCheckInvalidParameters##<EOF>"
                    lMessage = "Status: Invalid Parameters"
                    WriteLogEvent(lMessage, CHECKSTATUS_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
                End If

                _CurrentUsers = _CASCADeUsers.Count
            End SyncLock
        Catch ex As Exception
            ' The lock is released when the exception leaves the SyncLock block, so a failure here
            ' does not block later requests.
            WriteLogEvent("Status Check Error: " & ex.Message, CHECKSTATUS_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
        End Try

        Return lTrace

    End Function

    ''' <summary>
    ''' Grants or renews a lease until a client-chosen date, taking the three fields directly. The
    ''' date must parse and fall no later than now plus _MaximumLeaseDays; a new computer also needs
    ''' a free seat, and an existing one must have no forced check-in pending. On success the record
    ''' becomes leased with that expiry and the reply is only the expiry text; failures return
    ''' "LeaseOutFailed - ..." without &lt;EOF&gt;.
    ''' </summary>
    Private Function LeaseOutLicenseRequest(ByVal pMachineID As String, ByVal pUserName As String, ByVal pLeaseExpireDate As String) As String
        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCheckedOut As Boolean = False

        SyncLock _CASCADeUsers
            Dim lDateLeaseExpireDate As Date
            Dim lCommDate As Date
            Dim lMaxExpireDate As Date


            If pLeaseExpireDate <> "" Then
                ' IsDate and CDate parse with the current culture, so the client's date text must
                ' match the server's date format.
                If IsDate(pLeaseExpireDate) Then
                    lDateLeaseExpireDate = CDate(pLeaseExpireDate)
                    lCommDate = Now
                    lMaxExpireDate = lCommDate.AddDays(_MaximumLeaseDays)
                    ' E.g. with a 30-day limit a date 20 days out passes and one 31 days out
                    ' fails; with a zero-day limit only dates up to now pass.
                    If lDateLeaseExpireDate <= lMaxExpireDate Then


                        If pMachineID <> "" Then
                            'Check to see if user exists
                            lNewCASCADeUser = _CASCADeUsers.Item(pMachineID)
                            If lNewCASCADeUser Is Nothing = True Then
                                If _CASCADeUsers.Count < _MaxConcurrentUsers Then
                                    ' New record built with the shared version; UserName,
                                    ' LastCheck and the lease fields are set below, along the same
                                    ' path as for an existing record.
                                    lNewCASCADeUser = New cCASCADeUser(mServiceVersion)

                                    lNewCASCADeUser.ComputerName = pMachineID
                                    lCheckedOut = True

                                    lNewCASCADeUser.CheckOutDate = lCommDate
                                Else
                                    lTrace = "LeaseOutFailed - License Not Available"
                                End If
                            Else 'Existing User
                                ' Renewal is refused while a forced check-in is pending; the
                                ' record is left as it is for the next status call to release.
                                If (lNewCASCADeUser.CheckInStatus = "Checkin Pending") Then
                                    lCheckedOut = False
                                    lTrace = "LeaseOutFailed - Forced Checkin Pending"
                                Else
                                    lCheckedOut = True
                                End If

                            End If
                            If lCheckedOut = True Then
                                ' An existing plain checkout is turned into a lease here, and its
                                ' user name is overwritten with the one in the request.
                                lNewCASCADeUser.UserName = pUserName
                                lNewCASCADeUser.LastCheck = lCommDate

                                lNewCASCADeUser.LeaseLicense = True
                                lNewCASCADeUser.LeaseExpireDate = lDateLeaseExpireDate
                                _CASCADeUsers.Add(lNewCASCADeUser)
                                SaveUsers()
                                _CurrentUsers = _CASCADeUsers.Count
                                ' The reply is only the stored expiry, formatted by ToString in
                                ' the server's culture, with no "##" or <EOF>.
                                lTrace = lNewCASCADeUser.LeaseExpireDate.ToString
                                WriteLogEvent("Lease Out Until " & lTrace, LEASEOUT_SUCCESS, EventLogEntryType.Information, My.Resources.Source, pMachineID, pUserName)
                            Else
                                WriteLogEvent(lTrace, LEASEOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, pMachineID, pUserName)
                            End If
                        Else
                            lTrace = "LeaseOutFailed - Null Computer Name"
                            WriteLogEvent(lTrace, LEASEOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, pMachineID, pUserName)
                        End If
                    Else
                        lTrace = "LeaseOutFailed - Expire Date Exceeds Max Lease Time: " & pLeaseExpireDate
                        WriteLogEvent(lTrace, LEASEOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, pMachineID, pUserName)
                    End If
                Else
                    lTrace = "LeaseOutFailed - Invalid Expire Date: " & pLeaseExpireDate
                    WriteLogEvent(lTrace, LEASEOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, pMachineID, pUserName)
                End If

            Else
                lTrace = "LeaseOutFailed - Null Expire Date"
                WriteLogEvent(lTrace, LEASEOUT_FAILED, EventLogEntryType.Error, My.Resources.Source, pMachineID, pUserName)
            End If

        End SyncLock

        Return lTrace

    End Function

    ''' <summary>
    ''' Ends a lease by removing the computer's record unconditionally, without the expiry checks
    ''' that CheckInLicenseRequest applies, and works on plain checkouts too. The reply is the
    ''' message followed by the raw fields, e.g. "LeaseInSuccessful
    ''' ##LEASEINLICENSEREQUEST##PC7##ann".
    ''' </summary>
    Private Function LeaseInLicenseRequest(ByVal pParameters() As String) As String

        Dim lTrace As String = Nothing
        Dim lNewCASCADeUser As cCASCADeUser

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""

        Dim lCheckedOut As Boolean = False
        Dim lMessage As String = Nothing

        SyncLock _CASCADeUsers
            If pParameters Is Nothing = False Then
                If pParameters.Count > 0 Then

                    Dim i As Integer = 0
                    For Each lParameter As String In pParameters
                        If i = 0 Then
                            lCommand = lParameter
                        ElseIf i = 1 Then
                            lComputerName = lParameter
                        ElseIf i = 2 Then
                            lUserName = lParameter
                        End If

                        lTrace = lTrace & "##" & lParameter


                        i = i + 1
                    Next
                    If lComputerName <> "" Then
                        lNewCASCADeUser = _CASCADeUsers.Item(lComputerName)
                        If lNewCASCADeUser Is Nothing = False Then
                            _CASCADeUsers.Remove(lNewCASCADeUser)
                            SaveUsers()
                            lCheckedOut = True
                            lMessage = "LeaseInSuccessful "
                        Else
                            lMessage = "LeaseInFailed: User not found "
                        End If
                        ' Refreshed only when a computer name was given; on the other paths the
                        ' collection has not changed.
                        _CurrentUsers = _CASCADeUsers.Count
                    End If


                End If
                ' With an empty computer name lMessage is still Nothing, so the reply is just the
                ' raw "##field..." text, logged as a failure.
                If lCheckedOut = True Then
                    lTrace = lMessage & lTrace
                    WriteLogEvent(lTrace, LEASEIN_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)
                Else
                    lTrace = lMessage & lTrace
                    WriteLogEvent(lTrace, LEASEIN_FAILED, EventLogEntryType.Error, My.Resources.Source, lComputerName, lUserName)
                End If
            Else
                lTrace = "LeaseInFailed"
                WriteLogEvent(lTrace, LEASEIN_FAILED, EventLogEntryType.Error, My.Resources.Source, "", "")
            End If

        End SyncLock

        Return lTrace

    End Function

    ''' <summary>
    ''' Changes the lease-day limit from field 3, e.g. "UPDATEMAXLEASEDAYS##PC7##ann##14", and saves
    ''' it to the application settings. Existing leases meet the new limit on their next checkout,
    ''' check-in or status call, which shorten any lease beyond it. The reply is
    ''' "LeaseMaxUpdateSuccessful" followed by the raw fields, or "LeaseMaxUpdateFailed".
    ''' </summary>
    Private Function UpdateMaxLeaseDays(ByVal pParameters() As String) As String

        Dim lTrace As String = Nothing

        Dim lAttemptedValue As Integer

        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""
        Dim lTryValue As String = Nothing

        SyncLock _CASCADeUsers
            If pParameters Is Nothing = False Then
                If pParameters.Count > 0 Then

                    Dim i As Integer = 0
                    For Each lParameter As String In pParameters
                        If i = 0 Then
                            lCommand = lParameter
                        ElseIf i = 1 Then
                            lComputerName = lParameter
                        ElseIf i = 2 Then
                            lUserName = lParameter
                        ElseIf i = 3 Then
                            lTryValue = lParameter
                        End If

                        lTrace = lTrace & "##" & lParameter


                        i = i + 1
                    Next

                    ' IsNumeric also accepts decimals, which CInt rounds to a whole number; a
                    ' missing fourth field leaves Nothing, which fails this test.
                    If IsNumeric(lTryValue) Then
                        lAttemptedValue = CInt(lTryValue)
                        ' Settings are written and saved only when the value differs; an unchanged
                        ' value still reports success.
                        If lAttemptedValue <> _MaximumLeaseDays Then
                            _MaximumLeaseDays = lAttemptedValue

                            My.Settings.MaxLeaseDays = lAttemptedValue
                            My.Settings.Save()
                        End If
                        lTrace = "LeaseMaxUpdateSuccessful" & lTrace
                        WriteLogEvent(" Lease Maximum Days Changed to " & lAttemptedValue.ToString, LEASE_MAXUPDATE_SUCCESS, EventLogEntryType.Information, My.Resources.Source, lComputerName, lUserName)

                    Else
                        lTrace = "LeaseMaxUpdateFailed"
                        WriteLogEvent("Lease Maximum Days Update Failure", LEASE_MAXUPDATE_FAILURE, EventLogEntryType.Error, My.Resources.Source, lComputerName, lUserName)
                    End If

                End If
            End If

        End SyncLock

        Return lTrace

    End Function


    ''' <summary>
    ''' Returns the user collection's own ToString text, read without the lock; "No Users" is
    ''' substituted only when that text is Nothing.
    ''' </summary>
    Private Function GetCurrentUsers() As String

        Dim lUsers As String = Nothing

        lUsers = _CASCADeUsers.ToString()

        If lUsers Is Nothing Then lUsers = "No Users"

        Return lUsers

    End Function


    ''' <summary>
    ''' Server's local time as Now.ToString in the current culture, so a client comparing clocks
    ''' must parse that format.
    ''' </summary>
    Private Function GetDateTime() As String
        Try
            Return Now.ToString

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reports the state of a Windows service named in field 3 as one of the
    ''' ServiceControllerStatus names. lStatusCode becomes CHECKSTATUS_FAILED for an unrecognised
    ''' status, an empty name or any exception. The failure replies are "Unknown" or "UnKnown"
    ''' depending on the path, so a caller comparing them must allow for both spellings.
    ''' </summary>
    Private Function GetServiceStatus(ByVal pParameters() As String) As String
        Dim lStatusCode As Integer = 0
        Dim lCommand As String = ""
        Dim lComputerName As String = ""
        Dim lUserName As String = ""
        Dim lServiceName As String = ""
        Dim lStatus As String = Nothing

        Dim lServiceController As ServiceController

        Try
            SyncLock _CASCADeUsers

                lStatusCode = CHECKSTATUS_SUCCESS


                If pParameters Is Nothing = False Then
                    If pParameters.Count > 0 Then
                        Dim i As Integer = 0
                        For Each lParameter As String In pParameters
                            If i = 0 Then
                                lCommand = lParameter
                            ElseIf i = 1 Then
                                lComputerName = lParameter
                            ElseIf i = 2 Then
                                lUserName = lParameter
                            ElseIf i = 3 Then
                                lServiceName = lParameter
                            End If


                            ' lStatus first collects the raw fields; every later branch overwrites
                            ' it, except that an empty parameter array leaves it Nothing.
                            lStatus = lStatus & "##" & lParameter
                            i = i + 1
                        Next
                        If lServiceName <> "" Then
                            ' ServiceController queries the local machine; a name with no matching
                            ' service throws InvalidOperationException when Status is read, and
                            ' the outer Catch turns that into "UnKnown".
                            lServiceController = New ServiceController(lServiceName)
                            Select Case lServiceController.Status
                                Case ServiceControllerStatus.ContinuePending
                                    lStatus = "ContinuePending"
                                Case ServiceControllerStatus.Paused
                                    lStatus = "Paused"
                                Case ServiceControllerStatus.PausePending
                                    lStatus = "PausePending"
                                Case ServiceControllerStatus.Running
                                    lStatus = "Running"
                                Case ServiceControllerStatus.StartPending
                                    lStatus = "StartPending"
                                Case ServiceControllerStatus.Stopped
                                    lStatus = "Stopped"
                                Case ServiceControllerStatus.StopPending
                                    lStatus = "StopPending"
                                Case Else
                                    lStatusCode = CHECKSTATUS_FAILED
                                    lStatus = "Unknown"
                            End Select
                            ' Close and Dispose are guarded, so a failure while releasing the
                            ' controller does not change the reported status.
                            Try
                                lServiceController.Close()
                                lServiceController.Dispose()
                                lServiceController = Nothing
                            Catch

                            End Try

                        Else
                            lStatusCode = CHECKSTATUS_FAILED
                            lStatus = "Unknown"
                        End If

                    End If
                Else
                    lStatusCode = CHECKSTATUS_FAILED
                    lStatus = "UnKnown"
                End If

            End SyncLock


        Catch ex As Exception
            lStatus = "UnKnown"
            lStatusCode = CHECKSTATUS_FAILED
        End Try

        ' Logged on every path with lStatusCode as the second argument; the entry type stays
        ' Information even when the code is CHECKSTATUS_FAILED.
        WriteLogEvent(lComputerName & "-" & lUserName & ": " & lServiceName & " Status=" & lStatus, lStatusCode, EventLogEntryType.Information, My.Resources.Source, "", "")

        Return lStatus

    End Function

    ''' <summary>
    ''' Packs eight logging switches from the application settings into one bit mask, e.g. Comm,
    ''' Error and Lease on gives 1 + 2 + 32 = 35; SetLogSettings reads the same bit layout. "False"
    ''' is returned if the settings cannot be read.
    ''' </summary>
    Private Function GetLogSettings() As String
        Try
            Dim lLogValue As Integer
            With My.Settings
                lLogValue = 0
                If .LogCommMessages Then lLogValue = lLogValue Or 1
                If .LogErrorMessages Then lLogValue = lLogValue Or 2
                If .LogServiceMessages Then lLogValue = lLogValue Or 4
                If .LogFileMessages Then lLogValue = lLogValue Or 8
                If .LogCheckMessages Then lLogValue = lLogValue Or 16
                If .LogLeaseMessages Then lLogValue = lLogValue Or 32
                If .LogTimeoutMessages Then lLogValue = lLogValue Or 64
                If .LogStatusMessages Then lLogValue = lLogValue Or 128

                Return lLogValue.ToString
            End With


        Catch ex As Exception
            Return "False"

        End Try

    End Function

    ''' <summary>
    ''' Inverse of GetLogSettings: field 3 is a bit mask, e.g. "35" turns on Comm (1), Error (2) and
    ''' Lease (32) and turns the other five switches off, since every switch is assigned. Bits above
    ''' 128 have no effect. The reply echoes the mask text, or "False" for a missing or non-numeric
    ''' value or on error.
    ''' </summary>
    Private Function SetLogSettings(ByVal pParameters() As String) As String
        Try
            Dim lAttemptedValue As Integer
            Dim lTrace As String = Nothing
            Dim lCommand As String = ""
            Dim lComputer As String = ""
            Dim lUserName As String = ""
            Dim lTryValue As String = ""
            SyncLock _CASCADeUsers
                If pParameters Is Nothing = False Then
                    If pParameters.Count > 0 Then
                        Dim i As Integer = 0
                        For Each lParameter As String In pParameters
                            If i = 0 Then
                                lCommand = lParameter
                            ElseIf i = 1 Then
                                lComputer = lParameter
                            ElseIf i = 2 Then
                                lUserName = lParameter
                            ElseIf i = 3 Then
                                lTryValue = lParameter
                            End If
                            lTrace = lTrace & "##" & lParameter
                            i = i + 1
                        Next
                        If IsNumeric(lTryValue) Then
                            lAttemptedValue = CInt(lTryValue)
                            With My.Settings
                                ' CBool of the masked value is True for any non-zero result, e.g.
                                ' 35 And 2 = 2 gives True, 35 And 4 = 0 gives False.
                                .LogCommMessages = CBool(lAttemptedValue And 1)
                                .LogErrorMessages = CBool(lAttemptedValue And 2)
                                .LogServiceMessages = CBool(lAttemptedValue And 4)
                                .LogFileMessages = CBool(lAttemptedValue And 8)
                                .LogCheckMessages = CBool(lAttemptedValue And 16)
                                .LogLeaseMessages = CBool(lAttemptedValue And 32)
                                .LogTimeoutMessages = CBool(lAttemptedValue And 64)
                                .LogStatusMessages = CBool(lAttemptedValue And 128)

                            End With
                            ' The reply is the text as received, not the CInt value.
                            lTrace = lTryValue
                            WriteLogEvent("Log Settings Changed: " & lTrace & " = " & lAttemptedValue.ToString, LOG_SETTINGS_INFO, EventLogEntryType.Information, My.Resources.Source, lComputer, lUserName)
                        Else
                            lTrace = "False"
                            WriteLogEvent("Log Settings Change Error", LOG_SETTINGS_ERROR, EventLogEntryType.Error, My.Resources.Source, lComputer, lUserName)
                        End If
                    End If
                End If
            End SyncLock

            Return lTrace

        Catch ex As Exception
            WriteLogEvent("Log Settings Change Error", LOG_SETTINGS_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
            Return "False"

        End Try
    End Function

    ''' <summary>
    ''' Names of all processes on this machine joined with "##", e.g. "svchost##explorer"; a name
    ''' appears once per running process. Returns Nothing when enumeration fails, which leaves
    ''' StartListener with nothing to send.
    ''' </summary>
    Private Function GetProcessList() As String
        Try
            Dim lProcess As Process
            Dim lProcessList As String = Nothing

            For Each lProcess In Process.GetProcesses
                If lProcessList Is Nothing Then
                    lProcessList = lProcess.ProcessName
                Else
                    lProcessList = lProcessList & "##" & lProcess.ProcessName
                End If
            Next

            Return lProcessList

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' StartListener reads this once per binding pass, so a change takes effect only when the
    ''' listener next binds, after a pause or an error.
    ''' </summary>
    Public Property Port() As Integer
        Get
            Return mPort
        End Get
        Set(ByVal value As Integer)
            mPort = value

        End Set
    End Property

    ''' <summary>
    ''' Listen backlog used the next time StartListener binds.
    ''' </summary>
    Public Property MaxConnections() As Integer
        Get
            Return mMaxConnections
        End Get
        Set(ByVal value As Integer)
            mMaxConnections = value
        End Set
    End Property

    ''' <summary>
    ''' Same thread as the public mIncoming field; Nothing until Start is called.
    ''' </summary>
    Public ReadOnly Property Incoming() As Threading.Thread
        Get
            Return mIncoming

        End Get
    End Property


End Class
