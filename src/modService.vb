''' <summary>
''' Codes are grouped by thousands: 1xxx errors, 2xxx service events, 3xxx file events, and 6xxx to
''' 9xxx licence, lease and timeout events. Each value must stay unique.
''' </summary>
Module modService

#Region "Global Constants"
    Public Const THREAD_WAIT_LISTEN = 5000
    Public Const THREAD_WAIT_USERTIMEOUT = 30000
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
End Module
