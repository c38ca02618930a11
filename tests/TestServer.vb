Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The tests share the program's globals and one listener, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One cListener for the test run, started as the service's OnStart starts it, on a free
''' loopback port, with the event log written to a folder of its own.
''' </summary>
Friend Module TestServer

    Friend ReadOnly EventLogFolder As String = Path.Combine(Path.GetTempPath(), "VelmeVio.Tests." & Process.GetCurrentProcess.Id)
    Private mPort As Integer

    ''' <summary>Empties the users and sets the limits that the tests expect.</summary>
    Friend Sub Reset()
        If mPort = 0 Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogFolder)
            Dim lProbe As New TcpListener(IPAddress.Loopback, 0)
            lProbe.Start()
            mPort = CType(lProbe.LocalEndpoint, IPEndPoint).Port
            lProbe.Stop()

            Dim lListener As New cListener(New cThreadActionState)
            lListener.Port = mPort
            lListener.MaxConnections = 10
            lListener.Start()
        End If
        SyncLock _CASCADeUsers
            _CASCADeUsers.Clear()
        End SyncLock
        _MaxConcurrentUsers = 2
        _MaximumLeaseDays = 10
    End Sub

    ''' <summary>Sends one request, in the parts given with a pause between them, and returns the whole reply.</summary>
    Friend Function Send(ByVal ParamArray pRequestParts() As String) As String
        For lTry As Integer = 1 To 50
            Try
                Using lClient As TcpClient = Connect()
                    ' A listener that never answers fails the test instead of hanging it.
                    lClient.ReceiveTimeout = 60000
                    Dim lStream As NetworkStream = lClient.GetStream()
                    For lPart As Integer = 0 To pRequestParts.Length - 1
                        If lPart > 0 Then Threading.Thread.Sleep(200)
                        Dim lBytes() As Byte = Text.Encoding.ASCII.GetBytes(pRequestParts(lPart))
                        lStream.Write(lBytes, 0, lBytes.Length)
                    Next
                    Return New StreamReader(lStream, Text.Encoding.ASCII).ReadToEnd()
                End Using
            Catch ex As SocketException
                ' The listener thread may not be bound yet.
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("No listener on port " & mPort)
    End Function

    Friend Function Connect() As TcpClient
        Return New TcpClient("localhost", mPort)
    End Function

    Friend Function EventLogEntries() As Integer
        If Not Directory.Exists(EventLogFolder) Then Return 0
        Return Directory.GetFiles(EventLogFolder, "*.log", SearchOption.AllDirectories).Length
    End Function

End Module
