Imports System.IO
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Este objeto es el que representa a cada computadora que comparte las licencias.
''' Se usa el nombre de la computadora como identificador único para compartir licencias
''' One object will exist for each computer that uses the shared licenses through this server
''' It is a really simple object
''' </summary>
Public Class cCASCADeUser
    Private mComputerName As String 'The computer name works as the identification
    'code beacuse it is suposed that each computer has a unique name 
    '(Btw cant be repited in the same subnetwork)
    Private mUserName As String
    'The current System.User that is using the licence. It is unverifiable so even when 
    'this value gives good support is less reliable than the computer name. That is 
    'suposed to identify each station individually
    Private mCheckOutDate As Date
    Private mLastCheck As Date
    Private mCheckInStatus As String
    'Checkin status is the state 
    'when the user asks for a licence it is put to "Trying", when granted it is "OK" and
    'if the user closes properly this passes to "CheckedIn". In any case if something fails
    'the licence will not be available and the user must request inmediately a verification of it
    Private mLeaseLicense As Boolean
    Private mLeaseExpireDate As Date
    Private mServiceVersion As Version = Nothing

    Public Sub New()
        'Here we do not set any value
    End Sub

    Public Sub New(ByVal pServiceVersion As Version)
        mServiceVersion = pServiceVersion
    End Sub

    Public Property ComputerName() As String
        Get
            Return mComputerName
        End Get
        Set(ByVal Value As String)
            mComputerName = Value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Fields are joined with "##", and the single record ends in "##<EOF>". Dates are
        ' turned into text with the current culture's format.
        Return mComputerName & "##" & _
                mUserName & "##" & _
                mCheckOutDate & "##" & _
                mLastCheck & "##" & _
                mCheckInStatus & "##" & _
                mLeaseLicense.ToString & "##" & _
                mLeaseExpireDate & "##<EOF>"
    End Function

    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal Value As String)
            mUserName = Value
        End Set
    End Property

    Public Property CheckOutDate() As Date
        Get
            If IsDate(mCheckOutDate) Then
                Return mCheckOutDate
            Else
                Return Date.MinValue
            End If
        End Get
        Set(ByVal Value As Date)
            mCheckOutDate = Value
        End Set
    End Property

    Public Property LastCheck() As Date
        Get
            If IsDate(mLastCheck) Then
                Return mLastCheck
            Else
                Return Date.MinValue
            End If
        End Get
        Set(ByVal Value As Date)
            mLastCheck = Value
        End Set
    End Property

    Public Property CheckInStatus() As String
        Get
            Return mCheckInStatus
        End Get
        Set(ByVal Value As String)
            mCheckInStatus = Value
        End Set
    End Property

    Public Property LeaseLicense() As Boolean
        Get
            Return mLeaseLicense
        End Get
        Set(ByVal Value As Boolean)
            mLeaseLicense = Value
        End Set
    End Property

    Public Property LeaseExpireDate() As Date
        Get
            If IsDate(mLeaseExpireDate) Then
                Return mLeaseExpireDate
            Else
                Return Date.MinValue
            End If
        End Get
        Set(ByVal Value As Date)
            mLeaseExpireDate = Value
        End Set
    End Property

    Public Function Save(ByVal pBF As BinaryWriter) As Boolean
        Try
            ' The field order here is the record format. Load must read the same fields in the
            ' same order and with the same types.
            SaveString(pBF, mComputerName)
            SaveString(pBF, mUserName)
            ' ToBinary keeps the Kind of the date along with its ticks, so LoadDate restores
            ' local or UTC times as they were.
            pBF.Write(mCheckOutDate.ToBinary)
            pBF.Write(mLastCheck.ToBinary)
            SaveString(pBF, mCheckInStatus)
            pBF.Write(mLeaseLicense)
            pBF.Write(mLeaseExpireDate.ToBinary)

            Return True
        Catch ex As Exception
            WriteLogEvent(My.Resources.UserSaveErrorMessage & Now.ToString, _
                USER_SAVE_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
            Return False
        End Try
    End Function

    Public Function Load(ByVal pServiceVersion As Version, ByVal pFileBuildVersion As Integer, ByVal pBF As BinaryReader) As Boolean
        Try

            mComputerName = LoadString(pBF)
            mUserName = LoadString(pBF)
            mCheckOutDate = LoadDate(pBF)
            mLastCheck = LoadDate(pBF)
            mCheckInStatus = LoadString(pBF)
            mLeaseLicense = pBF.ReadBoolean
            mLeaseExpireDate = LoadDate(pBF)

            Return True
        Catch ex As Exception
            WriteLogEvent(My.Resources.UserLoadErrorMessage & Now.ToString, _
                USER_LOAD_ERROR, EventLogEntryType.Error, My.Resources.Source, "", "")
            Return False
        End Try

    End Function

    Public Sub SaveString(ByVal pBF As BinaryWriter, ByVal tString As String)
        ' Nothing and "" are both written as the marker, because BinaryWriter cannot write a
        ' null string. After a reload both come back as "".
        If tString Is Nothing Then
            pBF.Write("_NULL_")
        ElseIf tString = "" Then
            pBF.Write("_NULL_")
        Else
            pBF.Write(tString)
        End If
    End Sub

    Public Function LoadString(ByVal pBF As BinaryReader) As String
        Dim tString As String
        tString = pBF.ReadString

        ' A stored value that really equals "_NULL_" also loads as "".
        If tString = "_NULL_" Then
            Return ""
        Else
            Return tString
        End If

    End Function

    Public Function LoadDate(ByVal pBF As BinaryReader) As Date
        Return Date.FromBinary(pBF.ReadInt64)
    End Function

End Class

#Region "CASCADeUsers collection"

'''<summary>
'''This is the list of Computers that are Using the Licence Shared on this server.
'''Each computer only renews its presence in this list; it is not written down in this
'''service if it goes offline without advertising it.
'''So their presence in the list is just informational.
'''</summary>
Public Class colCASCADeUsers
    ''' <summary>
    ''' The list is keyed by computer name, so a computer appears at most once and the list
    ''' stays sorted by that name. The default string comparer treats names that differ only in
    ''' case as separate keys.
    ''' </summary>
    Private mCASCADeUsers As SortedList(Of String, cCASCADeUser)
    Private mCASCADeUserList As IList(Of cCASCADeUser)
    Private mMaxID As Long

    Public Sub New()
        mCASCADeUsers = New SortedList(Of String, cCASCADeUser)
        ' Values is a live view of the sorted list, not a copy. Adds and removes show up here,
        ' and index order matches key order.
        mCASCADeUserList = mCASCADeUsers.Values
    End Sub

    Public Function Save(ByVal pBF As BinaryWriter) As Boolean
        Dim CASCADeUser As cCASCADeUser
        Try
            ' File layout: build number (Int32), user count (Int32), then MaxID (Int64) and
            ' the user records only when the count is above zero. An empty list is therefore 8
            ' bytes, and Load must read the same values in exactly this order.
            pBF.Write(_ServiceVersion.Build)

            If mCASCADeUsers.Count > 0 Then
                pBF.Write(mCASCADeUsers.Count)
                pBF.Write(mMaxID)

                For Each CASCADeUser In mCASCADeUserList
                    ' Stops at the first record that fails to save; the bytes already written
                    ' stay in the stream.
                    If Not CASCADeUser.Save(pBF) Then Return False
                Next
            Else
                pBF.Write(0)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function Load(ByVal pBF As BinaryReader) As Boolean
        Dim NuUsers As Integer
        Dim fileBuildVersion As Integer
        Dim i As Integer

        Dim CASCADeUser As cCASCADeUser
        Dim RightNow As DateTime = Now

        Try
            fileBuildVersion = pBF.ReadInt32
            NuUsers = pBF.ReadInt32

            If NuUsers > 0 Then
                mMaxID = pBF.ReadInt64

                For i = 1 To NuUsers
                    CASCADeUser = New cCASCADeUser
                    If CASCADeUser.Load(_ServiceVersion, fileBuildVersion, pBF) Then

                        ' Loaded users get their LastCheck moved to load time, so the time the
                        ' service was down does not count against them. Users already in
                        ' "Timeout" keep their stored time.
                        If CASCADeUser.CheckInStatus <> "Timeout" Then
                            CASCADeUser.LastCheck = RightNow

                        End If
                        ' Add replaces an entry with the same computer name, so a name
                        ' repeated in the file keeps the last record read.
                        Add(CASCADeUser)

                    Else
                        ' Records loaded before the failing one stay in the collection.
                        Return False
                    End If
                Next i
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    '''<summary>
    '''After running this function every machine 
    '''will think that the server was not making checks
    '''or never shutdown down.
    '''Because of that the next check will be almost instant.
    '''Probably everyone will have to wait once after checking 
    '''off-line licenses... then the waiting time will disappear
    '''as everyone is using it
    '''</summary>
    Public Function UpdateUserCheckInStatusAfterPause() As Boolean
        Dim User As cCASCADeUser
        Dim RightNowDate As Date

        Try
            RightNowDate = Now

            ' Same rule as Load: every user not in "Timeout" gets LastCheck set to one shared
            ' time, so the pause does not count as missed checks.
            For Each User In mCASCADeUserList
                If Not User.CheckInStatus = "Timeout" Then
                    User.LastCheck = RightNowDate
                End If
            Next

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    '''<summary>
    '''Saves the users to a file and returns the file name, or an empty string on failure.
    '''</summary>
    Public Function SaveCASCADeUsersToFile(Optional ByVal pFileName As String = "") As String
        Dim aFS As FileStream = Nothing
        Dim BF As BinaryWriter
        Dim tFileName As String

        Try
            If pFileName = "" Then
                ' Without a path the file goes to the current working directory. File.Create
                ' overwrites an existing file.
                tFileName = "CASCAD-eLM.clm"
            Else
                tFileName = pFileName
            End If

            aFS = File.Create(tFileName)
            BF = New BinaryWriter(aFS)

            If Not Save(BF) Then
                tFileName = ""
            End If

            aFS.Close()

            Return tFileName

        Catch ex As Exception
            If Not aFS Is Nothing Then aFS.Close()
        End Try

        Return ""
    End Function

    Public Sub Clear()
        If mCASCADeUsers.Count > 0 Then
            mCASCADeUsers.Clear()
        End If
    End Sub

    Public Function Add(ByRef Value As cCASCADeUser) As Boolean
        With Value
            ' A computer name that is empty or Nothing cannot serve as the key, so such users
            ' are refused.
            If .ComputerName = "" Then Return False

            Try
                If mCASCADeUsers.ContainsKey(.ComputerName) Then
                    ' Removing first lets a newer record replace the old one, since
                    ' SortedList.Add throws on a duplicate key.
                    Remove(Value)
                End If
                mCASCADeUsers.Add(.ComputerName, Value)

                Return True
            Catch ex As Exception
                Return False
            End Try
        End With

    End Function

    Public Function Contains(ByVal pComputerName As String) As Boolean
        If mCASCADeUsers.ContainsKey(pComputerName) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return mCASCADeUsers.Count
        End Get
    End Property

    Public Sub Remove(ByVal Value As cCASCADeUser)
        Try
            With Value
                If mCASCADeUsers.ContainsKey(Value.ComputerName) Then
                    mCASCADeUsers.Remove(Value.ComputerName)
                End If
            End With
        Catch ex As Exception
        End Try

    End Sub

    Default Public ReadOnly Property ItemWithZeroIndexOf(ByVal pZeroIndex As Integer) As cCASCADeUser
        Get
            Try
                ' An out-of-range index returns Nothing instead of throwing.
                Return mCASCADeUserList(pZeroIndex)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property Item(ByVal pKey As String) As cCASCADeUser
        Get
            Dim tUser As cCASCADeUser = Nothing
            If mCASCADeUsers.TryGetValue(pKey, tUser) Then
                Return tUser
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public Function ItemWithCASCADeUserName(ByVal pUserName As String) As cCASCADeUser
        Dim User As cCASCADeUser

        For Each User In mCASCADeUserList
            ' UserName is not a key, so this is a linear scan. It returns the first match in
            ' computer-name order, or Nothing.
            If User.UserName = pUserName Then
                Return User
            End If
        Next

        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Dim res As String = ""
        Dim currentUser As cCASCADeUser

        ' An empty collection gives the text "No Users" rather than an empty string.
        If mCASCADeUsers.Count = 0 Then
            res = "No Users"
        Else
            For Each currentUser In mCASCADeUserList
                res &= currentUser.ComputerName & "##" & _
                        currentUser.UserName & "##" & _
                        currentUser.CheckOutDate & "##" & _
                        currentUser.LastCheck & "##" & _
                        currentUser.CheckInStatus & "##" & _
                        currentUser.LeaseLicense.ToString & "##" & _
                        currentUser.LeaseExpireDate & "##"
                ' In the collection text each record ends in "##<EOF>##", which differs from
                ' the ending of the single-user ToString.
                res &= "<EOF>##"
            Next
        End If
        Return res
    End Function

    Public ReadOnly Property ZeroIndexOfItem(ByVal pCASCADeUser As cCASCADeUser) As Long
        Get
            Try
                ' IndexOfKey gives -1 for an unknown name. A Nothing name throws, and that
                ' also yields -1.
                Return mCASCADeUsers.IndexOfKey(pCASCADeUser.ComputerName)
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    Public ReadOnly Property NextCASCADeUser(ByVal pCASCADeUser As cCASCADeUser) As cCASCADeUser
        Get
            Dim lIndex As Long

            If mCASCADeUsers.Count = 0 Then
                Return Nothing
            Else
                ' Navigation wraps around. With 3 users, Next of index 2 returns index 0. An
                ' unknown user has index -1, so Next returns the first user and Prev the last.
                lIndex = ZeroIndexOfItem(pCASCADeUser)
                If lIndex < mCASCADeUsers.Count - 1 Then
                    Return ItemWithZeroIndexOf(CInt(lIndex + 1))
                Else
                    Return FirstCASCADeUser
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PrevCASCADeUser(ByVal pCASCADeUser As cCASCADeUser) As cCASCADeUser
        Get
            Dim lIndex As Long

            If mCASCADeUsers.Count = 0 Then
                Return Nothing
            Else
                lIndex = ZeroIndexOfItem(pCASCADeUser)
                ' Prev of index 0 wraps to the last user.
                If lIndex > 0 Then
                    Return ItemWithZeroIndexOf(CInt(lIndex - 1))
                Else
                    Return LastCASCADeUser
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property FirstCASCADeUser() As cCASCADeUser
        Get
            If mCASCADeUsers.Count = 0 Then
                Return Nothing
            Else
                Return mCASCADeUserList.Item(0)
            End If
        End Get
    End Property

    Public ReadOnly Property LastCASCADeUser() As cCASCADeUser
        Get
            If mCASCADeUsers.Count = 0 Then
                Return Nothing
            Else
                Return mCASCADeUserList.Item(mCASCADeUsers.Count - 1)
            End If
        End Get
    End Property

    Public ReadOnly Property CASCADeUserList() As IList(Of cCASCADeUser)
        Get
            Return mCASCADeUserList
        End Get
    End Property

    Public Function ConvertUsersToXML(ByVal CASCADeUserlist As IList(Of cCASCADeUser)) As String
        Dim xmlusers As XElement

        ' LastCheck and CheckInStatus are left out of the XML. An empty list gives "<Users
        ' />", and dates use the current culture's ToString format.
        xmlusers = <Users>
                           <%= From oCASCADeUser In CASCADeUserlist _
                               Select <Computer Name=<%= oCASCADeUser.ComputerName %>>
                                          <UserName><%= oCASCADeUser.UserName %></UserName>
                                          <CheckOutDate><%= oCASCADeUser.CheckOutDate.ToString %></CheckOutDate>
                                          <LeaseLicense><%= oCASCADeUser.LeaseLicense.ToString %></LeaseLicense>
                                          <LeaseExpireDate><%= oCASCADeUser.LeaseExpireDate.ToString %></LeaseExpireDate>
                                      </Computer> %>
                       </Users>

        Return xmlusers.ToString
    End Function

End Class
#End Region
