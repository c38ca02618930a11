''' <summary>
''' One test a command, sent over TCP to the started listener.
''' </summary>
Public Class CommandTests

    Public Sub New()
        ' Every test starts from an empty user list with two seats and ten lease days, so replies
        ' and _CurrentUsers do not depend on the order the tests run in.
        Reset()
    End Sub

    <Fact>
    Public Sub GetDateTimeAnswersTheServerTime()
        Dim lReply As String = Send("GETDATETIME<EOF>")
        ' The reply must parse as a date within a minute of the test's clock; the assert message
        ' shows the reply when it does not.
        Assert.True(Math.Abs((CDate(lReply) - Now).TotalMinutes) < 1, lReply)
    End Sub

    <Fact>
    Public Sub GetProcessListNamesThisProcess()
        ' Process names come back joined by "##", the same separator the requests use.
        Dim lNames() As String = Split(Send("GETPROCESSLIST<EOF>"), "##")
        Assert.Contains(Process.GetCurrentProcess.ProcessName, lNames)
    End Sub

    <Fact>
    Public Sub SetLogSettingsClearsTheFlagsThatWriteLogEventReads()
        ' 255 is the setting the run starts with, and the Finally puts it back so later tests log
        ' as before.
        Assert.Equal("255", Send("GETLOGSETTINGS<EOF>"))
        Try
            ' 6 keeps errors (2) and service messages (4) and clears the rest.
            Assert.Equal("6", Send("SETLOGSETTINGS##pc1##bob##6<EOF>"))
            Assert.Equal("6", Send("GETLOGSETTINGS<EOF>"))

            ' EventLogEntries counts the .log files under the folder set for the event log; the
            ' test expects one more file for each entry actually written.
            Dim lBefore As Integer = EventLogEntries()
            WriteLogEvent("Mesg:test", 15, EventLogEntryType.Information, My.Resources.Source, "", "")
            WriteLogEvent("check", CHECKOUT_SUCCESS, EventLogEntryType.Information, My.Resources.Source, "pc1", "bob")
            ' With the setting at 6, the two information entries, an id-15 message and a checkout,
            ' write nothing, while the error entry below adds one.
            Assert.Equal(lBefore, EventLogEntries())
            WriteLogEvent("error", THREAD_ERROR, EventLogEntryType.Error, My.Resources.Source, "pc1", "bob")
            Assert.Equal(lBefore + 1, EventLogEntries())
        Finally
            Send("SETLOGSETTINGS##pc1##bob##255<EOF>")
        End Try
        ' A value that is not a number is refused with "False", and the setting stays at 255.
        Assert.Equal("False", Send("SETLOGSETTINGS##pc1##bob##all<EOF>"))
    End Sub

    <Fact>
    Public Sub CheckOutTakesASeatOnce()
        ' Replies echo the computer and user names between "##" separators and end with "##<EOF>".
        Assert.Equal("CheckOutSuccessful##pc1##bob##<EOF>", Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>"))
        Assert.Equal("bob", _CASCADeUsers.Item("pc1").UserName)
        ' A second checkout from the same computer is answered as an existing user and takes no
        ' second seat, so _CurrentUsers stays 1.
        Assert.Equal("CheckOutExistingUserAdded##pc1##bob##<EOF>", Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>"))
        Assert.Equal(1, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub UserCheckStatusConfirmsOrAddsTheComputer()
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Assert.Equal("StatusCheckSuccessful##pc1##bob##<EOF>", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        ' A status check from an unknown computer adds it, taking the second of the two seats that
        ' Reset allows.
        Assert.Equal("StatusCheckAddUser##pc2##al##<EOF>", Send("USERCHECKSTATUS##pc2##al<EOF>"))
        Assert.Equal(2, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub CheckInFreesTheSeat()
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Assert.Equal("CheckInSuccessful##pc1##bob##<EOF>", Send("CHECKINLICENSEREQUEST##pc1##bob<EOF>"))
        Assert.Equal(0, _CurrentUsers)
        ' After the check-in the computer is gone, so a repeated check-in reports it not found.
        Assert.Equal("CheckInFailedComputerNotFound##pc1##bob##<EOF>", Send("CHECKINLICENSEREQUEST##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub CheckInForceIsCarriedOutByTheNextStatusCheck()
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        ' A forced check-in only marks the user, and the seat stays taken. That computer's next
        ' status check is told the check-in was forced and frees the seat, after which forcing
        ' again fails.
        Assert.Equal("ForcedCheckInPending##pc1##bob##<EOF>", Send("CHECKINFORCEREQUEST##pc1##bob<EOF>"))
        Assert.Equal(1, _CurrentUsers)
        Assert.Equal("StatusCheckInForced##pc1##bob##<EOF>", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        Assert.Equal(0, _CurrentUsers)
        Assert.Equal("ForcedCheckInFailed##pc1##bob##<EOF>", Send("CHECKINFORCEREQUEST##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub LeaseOutLeasesUntilTheDateGiven()
        ' The expiry is sent and compared in Date.ToString form; a successful lease-out replies
        ' with just that date.
        Dim lExpire As String = Now.AddDays(3).ToString
        Assert.Equal(lExpire, Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & lExpire & "<EOF>"))
        Assert.True(_CASCADeUsers.Item("pc1").LeaseLicense)
        Assert.Equal("StatusLeaseOK##pc1##bob##" & lExpire & "##<EOF>", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        ' A lease-out with no date field is refused with this fixed text.
        Assert.Equal("Invalid Lease Renewal Information", Send("LEASEOUTLICENSEREQUEST##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub LeaseInReturnsTheLease()
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & Now.AddDays(3).ToString & "<EOF>")
        ' Lease-in replies, unlike the others, repeat the command and names and carry no <EOF>.
        Assert.Equal("LeaseInSuccessful ##LEASEINLICENSEREQUEST##pc1##bob", Send("LEASEINLICENSEREQUEST##pc1##bob<EOF>"))
        Assert.Equal(0, _CurrentUsers)
        Assert.Equal("LeaseInFailed: User not found ##LEASEINLICENSEREQUEST##pc1##bob", Send("LEASEINLICENSEREQUEST##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub UpdateMaxLeaseDaysChangesWhatGetMaxLeaseDaysAnswers()
        ' 10 is the maximum Reset sets. The update is also written to My.Settings, and a count
        ' that is not a number fails.
        Assert.Equal("10", Send("GETMAXLEASEDAYS<EOF>"))
        Assert.Equal("LeaseMaxUpdateSuccessful##UPDATEMAXLEASEDAYS##pc1##bob##12", Send("UPDATEMAXLEASEDAYS##pc1##bob##12<EOF>"))
        Assert.Equal("12", Send("GETMAXLEASEDAYS<EOF>"))
        Assert.Equal(12, My.Settings.MaxLeaseDays)
        Assert.Equal("LeaseMaxUpdateFailed", Send("UPDATEMAXLEASEDAYS##pc1##bob##many<EOF>"))
    End Sub

    <Fact>
    Public Sub GetCurrentUsersListsTheCheckedOutComputers()
        ' "No Users" is also what an unknown command and the split request below receive.
        Assert.Equal("No Users", Send("GETCURRENTUSERS<EOF>"))
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Assert.StartsWith("pc1##bob##", Send("GETCURRENTUSERS<EOF>"))
    End Sub

    <Fact>
    Public Sub GetServiceStatusAnswersStoppedForAServiceThatDoesNotRun()
        ' A service name with no running process behind it is answered "Stopped".
        Assert.Equal("Stopped", Send("GETSERVICESTATUS##pc1##bob##NoSuchService<EOF>"))
    End Sub

    <Fact>
    Public Sub AnUnknownCommandAnswersNoUsers()
        Assert.Equal("No Users", Send("FOO##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub ARequestSplitAcrossPacketsIsAnswered()
        ' The request arrives in two writes 200 ms apart, so the listener must keep reading until
        ' "<EOF>" before it answers.
        Assert.Equal("No Users", Send("GETCURRENT", "USERS<EOF>"))
    End Sub

    <Fact>
    Public Sub AClientThatResetsOrSendsNothingDoesNotStopTheListener()
        Dim lReset As Net.Sockets.TcpClient = Connect()
        Threading.Thread.Sleep(200)
        ' A zero linger time makes Close send a TCP reset instead of a normal close; the sleep
        ' lets the listener accept the connection first.
        lReset.Client.LingerState = New Net.Sockets.LingerOption(True, 0)
        lReset.Close()
        Assert.Equal("No Users", Send("GETCURRENTUSERS<EOF>"))

        ' The silent client is dropped after 30 seconds; the request behind it is answered then.
        Using lSilent As Net.Sockets.TcpClient = Connect()
            ' This reply can wait out the silent client, and that wait stays within the 60-second
            ' receive timeout that Send sets.
            Assert.Equal("No Users", Send("GETCURRENTUSERS<EOF>"))
        End Using
    End Sub

End Class
