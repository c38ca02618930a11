Imports System.IO
Imports System.ServiceProcess


''' <summary>
''' The Windows service that hosts the licence listener.
''' </summary>
Public Class VelmeVioService : Inherits ServiceBase

    ''' <summary>
    ''' The same cThreadActionState is passed to both the listener and the watchdog. The watchdog's
    ''' loop reads its StopThread and Pause flags, which OnStop and OnPause set here.
    ''' </summary>
    Private mThreadAction As cThreadActionState
    Private mListener As cListener
    Private mWatchdog As cUserWatchdog

    ''' <summary>
    ''' ServiceBase.Run blocks for the life of the service while the service control manager calls
    ''' OnStart, OnStop, OnPause and OnContinue.
    ''' </summary>
    <MTAThread()> _
    Shared Sub Main()
        ServiceBase.Run(New VelmeVioService)
    End Sub

    Public Sub New()
        ServiceName = "VelmeVio"
        ' Without CanPauseAndContinue set to True, the service control manager would never call
        ' OnPause or OnContinue.
        CanPauseAndContinue = True
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            WriteLogEvent(My.Resources.LM_Starting, ONSTART_INFO, EventLogEntryType.Information, My.Resources.Source, "", "")

            ' The limits are copied into the shared globals before the users are loaded and before
            ' either thread starts.
            _MaximumLeaseDays = My.Settings.MaxLeaseDays
            _MaxConcurrentUsers = My.Settings.MaxConcurrentUsers

            ' Users checked out before the last stop keep their seats.
            If File.Exists("CASCAD-eLM.clm") Then
                ' The user list is filled before any thread that locks it is running, so it is
                ' read here without a SyncLock, and _CurrentUsers then starts from its count.
                Using lReader As New BinaryReader(File.OpenRead("CASCAD-eLM.clm"))
                    _CASCADeUsers.Load(lReader)
                End Using
            End If
            _CurrentUsers = _CASCADeUsers.Count
            WriteLogEvent(My.Resources.LM_ConcurrentUsers & _CurrentUsers.ToString, CONCURRENT_USERS, EventLogEntryType.Information, My.Resources.Source, "", "")

            mThreadAction = New cThreadActionState
            mListener = New cListener(mThreadAction)
            mListener.Port = My.Settings.Port
            mListener.MaxConnections = My.Settings.MaxConnections
            mListener.Start()

            mWatchdog = New cUserWatchdog(mThreadAction)
            mWatchdog.UserTimeout = My.Settings.UserTimeout
            mWatchdog.Start()
        Catch ex As Exception
            ' A failure anywhere in start-up is only logged. OnStart still returns normally, and
            ' any objects created before the failure stay in place.
            WriteLogEvent(ex.ToString, ONSTART_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        Try
            ' StopThread is set first so that the watchdog's loop ends after its current pass. The
            ' users are then saved under the same lock CheckUsers takes, so no pass can change the
            ' list while it is written.
            mThreadAction.StopThread = True
            SyncLock _CASCADeUsers
                SaveUsers()
            End SyncLock
            WriteLogEvent(My.Resources.LM_Stopping, ONSTOP_INFO, EventLogEntryType.Information, My.Resources.Source, "", "")
        Catch ex As Exception
            WriteLogEvent(ex.ToString, ONSTOP_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
        End Try
    End Sub

    Protected Overrides Sub OnPause()
        ' The watchdog skips CheckUsers while Pause is set, so no user times out or is removed
        ' during a pause.
        mThreadAction.Pause = True
        WriteLogEvent(My.Resources.LM_Pausing, ONPAUSE_INFO, EventLogEntryType.Information, My.Resources.Source, "", "")
    End Sub

    Protected Overrides Sub OnContinue()
        Try
            ' Users are updated while Pause is still set. The watchdog makes no pass until the
            ' flag is cleared after this update.
            SyncLock _CASCADeUsers
                _CASCADeUsers.UpdateUserCheckInStatusAfterPause()
            End SyncLock
            mThreadAction.Pause = False
            WriteLogEvent(My.Resources.LM_Continuing, ONCONTINUE_INFO, EventLogEntryType.Information, My.Resources.Source, "", "")
        Catch ex As Exception
            WriteLogEvent(ex.ToString, ONCONTINUE_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
        End Try
    End Sub

End Class
