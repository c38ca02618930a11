''' <summary>
''' Passes of the user watchdog over users that the listener checked out.
''' </summary>
Public Class WatchdogTests

    ''' <summary>
    ''' This watchdog is never started. The tests call CheckUsers directly, so each pass happens
    ''' exactly when a test asks for it.
    ''' </summary>
    Private mWatchdog As New cUserWatchdog(New cThreadActionState)

    Public Sub New()
        Reset()
        ' With a 10-minute timeout, 11 idle minutes is past it, 15 is past it but under twice it,
        ' and 21 is past twice it.
        mWatchdog.UserTimeout = 10
    End Sub

    <Fact>
    Public Sub AnIdleUserTimesOutUntilItsNextStatusCheck()
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Send("CHECKOUTLICENSEREQUEST##pc2##al<EOF>")
        ' Backdating LastCheck makes pc1 look like a computer that stopped calling; pc2 keeps a
        ' fresh LastCheck, so its status stays Nothing.
        _CASCADeUsers.Item("pc1").LastCheck = Now.AddMinutes(-11)
        mWatchdog.CheckUsers()
        Assert.Equal("Timeout", _CASCADeUsers.Item("pc1").CheckInStatus)
        Assert.Null(_CASCADeUsers.Item("pc2").CheckInStatus)

        Assert.Equal("StatusCheckSuccessful##pc1##bob##<EOF>", Send("USERCHECKSTATUS##pc1##bob<EOF>"))
        ' A status check from a timed-out computer sets its status to "".
        Assert.Equal("", _CASCADeUsers.Item("pc1").CheckInStatus)
    End Sub

    <Fact>
    Public Sub ATimedOutUserIsRemovedPastTwiceTheTimeout()
        Send("CHECKOUTLICENSEREQUEST##pc1##bob<EOF>")
        Send("CHECKOUTLICENSEREQUEST##pc2##al<EOF>")
        _CASCADeUsers.Item("pc1").LastCheck = Now.AddMinutes(-21)
        _CASCADeUsers.Item("pc2").LastCheck = Now.AddMinutes(-15)
        ' The first pass only marks both users "Timeout", since removal needs a user already in
        ' that state. The second pass removes pc1 (21 > 20) and keeps pc2 (15 < 20).
        mWatchdog.CheckUsers()
        Assert.Equal(2, _CASCADeUsers.Count)
        mWatchdog.CheckUsers()
        Assert.False(_CASCADeUsers.Contains("pc1"))
        Assert.Equal("Timeout", _CASCADeUsers.Item("pc2").CheckInStatus)
        Assert.Equal(1, _CurrentUsers)
    End Sub

    <Fact>
    Public Sub AnExpiredLeaseIsRemovedAndALiveOneKeptHowEverIdle()
        Send("LEASEOUTLICENSEREQUEST##pc1##bob##" & Now.AddMinutes(-1).ToString & "<EOF>")
        Send("LEASEOUTLICENSEREQUEST##pc2##al##" & Now.AddDays(3).ToString & "<EOF>")
        ' The live lease is kept though its last call was a day ago, because a leased user is
        ' judged only by its expiry.
        _CASCADeUsers.Item("pc2").LastCheck = Now.AddDays(-1)
        mWatchdog.CheckUsers()
        Assert.False(_CASCADeUsers.Contains("pc1"))
        Assert.Null(_CASCADeUsers.Item("pc2").CheckInStatus)
        Assert.Equal(1, _CurrentUsers)
    End Sub

End Class
