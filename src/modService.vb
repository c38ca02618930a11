''' <summary>
''' Codes are grouped by thousands: 1xxx errors, 2xxx service events, 3xxx file events, and 6xxx to
''' 9xxx licence, lease and timeout events. Each value must stay unique.
''' </summary>
Module modService

#Region "Global Constants"
    Public Const THREAD_WAIT_LISTEN = 5000
    Public Const THREAD_WAIT_USERTIMEOUT = 30000
#End Region

#Region "Global Variables"
    ' The one list of checked-out computers; every request locks it.
    Public _CASCADeUsers As New colCASCADeUsers
    Public _CurrentUsers As Integer
    Public _MaximumLeaseDays As Integer
    Public _MaxConcurrentUsers As Integer
    ' Its Build is written at the head of the users file.
    Public _ServiceVersion As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
#End Region

#Region "Error Returns"
    'General
    Public Const ONSTART_ERROR = 1000
    Public Const ONSTOP_ERROR = 1001
    Public Const ONCONTINUE_ERROR = 1002
    Public Const THREAD_ERROR = 1003
    Public Const THREAD_ABORT_ERROR = 1004

    Public Const FILE_WRITE_ERROR = 1005
    Public Const CONFIG_READ_ERROR = 1006
    Public Const USER_SAVE_ERROR = 1007
    Public Const USER_LOAD_ERROR = 1008

    Public Const USER_TIMEOUT_ERROR = 1009
    Public Const LOG_SETTINGS_ERROR = 1010
#End Region

#Region "General Events"
    'General
    Public Const ONSTART_INFO = 2000
    Public Const ONSTOP_INFO = 2001
    Public Const THREAD_INFO = 2002
    Public Const ONPAUSE_INFO = 2003
    Public Const ONCONTINUE_INFO = 2004

    'Files
    Public Const FILE_WRITE_INFO = 3000
    Public Const LOG_SETTINGS_INFO = 3001

    ' License Status 6xxx
    Public Const CONCURRENT_USERS = 6000
    ' Checkout 61xx
    Public Const CHECKOUT_SUCCESS = 6100
    ''' <summary>
    ''' Within a band, xx00 marks success and xx50 failure, which leaves room between them for codes
    ''' such as 6225.
    ''' </summary>
    Public Const CHECKOUT_FAILED = 6150
    ' Checkin 62xx
    Public Const CHECKIN_SUCCESS = 6200
    Public Const CHECKIN_PENDING = 6225
    Public Const CHECKIN_FAILED = 6250

    ' Lease License 70xx
    Public Const LEASEOUT_SUCCESS = 7000
    Public Const LEASEOUT_FAILED = 7050
    ' Lease License 71xx
    Public Const LEASEIN_SUCCESS = 7100
    Public Const LEASEIN_FAILED = 7150
    ' Lease MaxUsage Update 72xx
    Public Const LEASE_MAXUPDATE_SUCCESS = 7200
    Public Const LEASE_MAXUPDATE_FAILURE = 7250

    ' Watchdog 73xx
    Public Const LEASE_EXPIRED = 7301
    Public Const LEASE_REDUCED = 7302
    Public Const LEASE_RENEWED = 7303

    ' LicenseID 80xx
    Public Const CHECKSTATUS_SUCCESS = 8000
    Public Const CHECKSTATUS_FAILED = 8100

    ' User Timeout
    Public Const USER_TIMEOUT = 9001
    Public Const USER_TIMEOUT_OK = 9002
    Public Const USER_TERMINATED = 9003

#End Region

    ''' <summary>
    ''' Writes one entry to the event log when the settings flag of the id's band is on. A
    ''' failure to write is dropped, so logging never breaks a request.
    ''' </summary>
    Public Sub WriteLogEvent(ByVal pMessage As String, ByVal pEventID As Integer, ByVal pEntryType As EventLogEntryType, _
                             ByVal pSource As String, ByVal pComputerName As String, ByVal pUserName As String)
        Try
            Dim lLog As Boolean = False
            With My.Settings
                Select Case pEventID \ 1000
                    Case 0 : lLog = .LogCommMessages
                    Case 1 : lLog = .LogErrorMessages
                    Case 2 : lLog = .LogServiceMessages
                    Case 3 : lLog = .LogFileMessages
                    Case 6 : lLog = .LogCheckMessages
                    Case 7 : lLog = .LogLeaseMessages
                    Case 8 : lLog = .LogStatusMessages
                    Case 9 : lLog = .LogTimeoutMessages
                End Select
            End With
            If Not lLog Then Return

            If pComputerName <> "" Then pMessage = pMessage & " Computer: " & pComputerName
            If pUserName <> "" Then pMessage = pMessage & " User: " & pUserName
            EventLog.WriteEntry(pSource, pMessage, pEntryType, pEventID)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves the users to CASCAD-eLM.clm in the working directory.
    ''' </summary>
    Public Sub SaveUsers()
        If _CASCADeUsers.SaveCASCADeUsersToFile() = "" Then
            WriteLogEvent(My.Resources.UserSaveErrorMessage & Now.ToString, FILE_WRITE_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
        End If
    End Sub
End Module
