Imports System.IO

''' <summary>
''' The rules that the commands rest on: the seat limit, lease expiry and reduction, forced
''' check-ins, empty computer names and the users file.
''' </summary>
Public Class RuleTests

    Public Sub New()
        ' The failures below are measured against Reset's limits of two seats and ten lease days.
        Reset()
    End Sub

    <Fact>
    Public Sub NoSeatIsGivenPastMaxConcurrentUsers()
        ' With one seat, the second computer is refused by checkout, by a status check that would
        ' otherwise add it, and by lease-out, and only the first seat is counted.
        _MaxConcurrentUsers = 1
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Assert.Equal("CheckOutFailedLicenseNotAvailable##pc2##al##<EOF>", Send("CHECKOUTLICENSEREQUEST##pc2##al<EOF>"))
        Assert.Equal("StatusCheckComputerNotFound##pc2##al##<EOF>", Send("USERCHECKSTATUS##pc2##al<EOF>"))
        Assert.Equal("LeaseOutFailed - License Not Available", Send("LEASEOUTLICENSEREQUEST##pc2##al##" & Now.AddDays(1).ToString & "<EOF>"))
        Assert.Equal(1, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub LeaseOutRefusesDatesPastTheMaximumOrNotDates()
        ' Eleven days is one past Reset's ten-day maximum; the refusal echoes the date sent.
        Dim lTooLate As String = Now.AddDays(11).ToString
        Assert.Equal("LeaseOutFailed - Expire Date Exceeds Max Lease Time: " & lTooLate, Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & lTooLate & "<EOF>"))
        ' A date that does not parse gets its own refusal with the text echoed, and neither
        ' request adds a user.
        Assert.Equal("LeaseOutFailed - Invalid Expire Date: soon", Send("LEASEOUTLICENSEREQUEST##pc1##bob##soon<EOF>"))
        Assert.Equal("No Users", Send("GETCURRENTUSERS<EOF>"))
    End Sub

    <Fact>
    Public Sub ALeaseLongerThanANewMaximumIsReduced()
        ' An 8-day lease fits under the 10-day maximum. Lowering the maximum to 2 days leaves the
        ' lease alone until the computer's next status check, which resets it.
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & Now.AddDays(8).ToString & "<EOF>")
        Send("UPDATEMAXLEASEDAYS##pc1##bob##2<EOF>")
        Assert.StartsWith("StatusLeaseReset##pc1##bob##", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        Dim lExpire As Date = _CASCADeUsers.Item("pc1").LeaseExpireDate
        Assert.True(lExpire > Now.AddHours(23) AndAlso lExpire <= Now.AddDays(1), lExpire.ToString)
        ' A check-in while the lease is still current is answered CheckInLeaseCurrent, not
        ' CheckInSuccessful.
        Assert.StartsWith("CheckInLeaseCurrent##pc1##bob##", Send("CHECKINLICENSEREQUEST##pc1##bob<EOF>"))
    End Sub

    <Fact>
    Public Sub AnExpiredLeaseIsReturnedAtTheNextRequest()
        ' Leases dated a minute in the past are still taken. The seat is freed only when the
        ' computer next calls, whether by status check or by checkout, so both seats are free at
        ' the end.
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & Now.AddMinutes(-1).ToString & "<EOF>")
        Send("LEASEOUTLICENSEREQUEST##pc2##al##" & Now.AddMinutes(-1).ToString & "<EOF>")
        Assert.StartsWith("StatusLeaseExpired##pc1##bob##", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        Assert.StartsWith("LeaseExpired##pc2##al##", Send("CHECKOUTLICENSEREQUEST##pc2##al<EOF>"))
        Assert.Equal(0, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub AForcedCheckInEndsALeaseAndBlocksItsRenewal()
        Dim lExpire As String = Now.AddDays(3).ToString
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & lExpire & "<EOF>")
        ' Once a forced check-in is pending, renewing the lease is refused. The next status check
        ' then ends the lease and frees its seat.
        Send("CHECKINFORCEREQUEST##pc1##bob<EOF>")
        Assert.Equal("LeaseOutFailed - Forced Checkin Pending", Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & lExpire & "<EOF>"))
        Assert.Equal("StatusLeaseCheckInForced##pc1##bob##<EOF>", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        Assert.Equal(0, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub AnEmptyComputerNameIsRefused()
        ' Nothing between the "##" separators gives an empty computer name, which each command
        ' refuses with a reply that carries no names.
        Assert.Equal("CheckOutFailedInvalidComputerName##<EOF>", Send("CHECKOUTLICENSEREQUEST####bob<EOF>"))
        Assert.Equal("StatusCheckInvalidComputerName##<EOF>", Send("USERCHECKSTATUS####bob<EOF>"))
        Assert.Equal("CheckInFailedInvalidComputerName##<EOF>", Send("CHECKINLICENSEREQUEST####bob<EOF>"))
        Assert.Equal("LeaseOutFailed - Null Computer Name", Send("LEASEOUTLICENSEREQUEST####bob##" & Now.AddDays(1).ToString & "<EOF>"))
        Assert.Equal("No Users", Send("GETCURRENTUSERS<EOF>"))
    End Sub

    <Fact>
    Public Sub TheUsersFileIsReadBackAfterASave()
        Dim lExpire As Date = Now.AddDays(3)
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & lExpire.ToString & "<EOF>")
        Send("CHECKOUTLICENSEREQUEST##pc2##al<EOF>")
        Dim lIdle As Date = Now.AddHours(-1)
        ' pc2 is put in "Timeout" with its last call an hour back, to show what the file keeps for
        ' a timed-out user.
        _CASCADeUsers.Item("pc2").CheckInStatus = "Timeout"
        _CASCADeUsers.Item("pc2").LastCheck = lIdle
        Dim lFile As String = Path.GetTempFileName()
        ' A successful save answers with the name of the file it wrote, and Load answers True when
        ' the file reads back.
        Assert.Equal(lFile, _CASCADeUsers.SaveCASCADeUsersToFile(lFile))

        Dim lUsers As New colCASCADeUsers
        Using lReader As New BinaryReader(File.OpenRead(lFile))
            Assert.True(lUsers.Load(lReader))
        End Using
        File.Delete(lFile)

        Assert.Equal(2, lUsers.Count)
        Assert.Equal("bob", lUsers.Item("pc1").UserName)
        Assert.True(lUsers.Item("pc1").LeaseLicense)
        ' The expiry is compared in ToString form, which leaves out fractions of a second.
        Assert.Equal(lExpire.ToString, lUsers.Item("pc1").LeaseExpireDate.ToString)
        ' A user in "Timeout" keeps its LastCheck; the others get the load time.
        Assert.Equal(lIdle, lUsers.Item("pc2").LastCheck)
        ' pc1, which was not in "Timeout", gets a LastCheck later than an hour ago.
        Assert.True(lUsers.Item("pc1").LastCheck > lIdle)

        ' A user name that UTF-8 cannot encode fails the save, which answers no file name.
        _CASCADeUsers.Item("pc2").UserName = ChrW(&HD800)
        Assert.Equal("", _CASCADeUsers.SaveCASCADeUsersToFile(lFile))
        ' This deletes the file that the successful save left behind.
        File.Delete(lFile)
    End Sub

End Class
