Imports System.Threading


''' <summary>
''' Frees the seats of computers that stopped calling and of leases that ran out.
''' </summary>
Public Class cUserWatchdog

    Public mWatchdog As Threading.Thread
    Private mThreadAction As cThreadActionState
    Private mUserTimeout As Integer

    Public Sub New(ByVal pThreadAction As cThreadActionState)

        mThreadAction = pThreadAction

    End Sub

    Public Sub Start()

        mWatchdog = New Threading.Thread(AddressOf WatchUsers)
        mWatchdog.IsBackground = True
        mWatchdog.Start()

    End Sub

    Private Sub WatchUsers()
        While mThreadAction.StopThread = False
            If mThreadAction.Pause = False Then CheckUsers()

            If mThreadAction.StopThread = False Then Thread.Sleep(THREAD_WAIT_USERTIMEOUT)
        End While
    End Sub

    ''' <summary>
    ''' One pass over the users: a user without a lease that has not called for UserTimeout
    ''' minutes goes to "Timeout", and is removed once it has not called for twice that; a
    ''' leased user is removed when its lease has expired.
    ''' </summary>
    Public Sub CheckUsers()
        Dim lChanged As Boolean = False
        Dim lNow As Date = Now

        SyncLock _CASCADeUsers
            Try
                ' A copy, because users are removed while it is walked.
                For Each lUser As cCASCADeUser In _CASCADeUsers.CASCADeUserList.ToList
                    If lUser.LeaseLicense = True Then
                        If lUser.LeaseExpireDate <= lNow Then
                            _CASCADeUsers.Remove(lUser)
                            WriteLogEvent(My.Resources.LeaseExpiredMessage & lUser.LeaseExpireDate.ToString, LEASE_EXPIRED, EventLogEntryType.Information, My.Resources.Source, lUser.ComputerName, lUser.UserName)
                            lChanged = True
                        End If
                    ElseIf lUser.CheckInStatus <> "Timeout" Then
                        If lUser.LastCheck.AddMinutes(mUserTimeout) < lNow Then
                            lUser.CheckInStatus = "Timeout"
                            WriteLogEvent(My.Resources.UserTimeOutErrorMessage & lUser.LastCheck.ToString, USER_TIMEOUT, EventLogEntryType.Warning, My.Resources.Source, lUser.ComputerName, lUser.UserName)
                            lChanged = True
                        End If
                    ElseIf lUser.LastCheck.AddMinutes(2 * mUserTimeout) < lNow Then
                        _CASCADeUsers.Remove(lUser)
                        WriteLogEvent(My.Resources.UserTerminatedMessage & lUser.LastCheck.ToString, USER_TERMINATED, EventLogEntryType.Warning, My.Resources.Source, lUser.ComputerName, lUser.UserName)
                        lChanged = True
                    End If
                Next

                If lChanged = True Then
                    SaveUsers()
                    _CurrentUsers = _CASCADeUsers.Count
                End If
            Catch ex As Exception
                WriteLogEvent(My.Resources.ThreadErrorMessage & "_" & ex.ToString & "_" & Now.ToString, USER_TIMEOUT_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
            End Try
        End SyncLock
    End Sub

    ''' <summary>Minutes without a status check before a user goes to "Timeout".</summary>
    Public Property UserTimeout() As Integer
        Get
            Return mUserTimeout
        End Get
        Set(ByVal value As Integer)
            mUserTimeout = value
        End Set
    End Property

End Class
