' Stand-in for the Windows Service Control Manager, as System.ServiceProcess.ServiceController
' reaches it; compiled into VelmeVio only where the build is not on Windows. A service hosted here
' runs under mono-service, whose lock file (NAME.exe.lock in the temp folder) holds the id of the
' hosting process while it runs.
Imports System.IO
Imports System.ServiceProcess


Public Class ServiceController
    Private mServiceName As String

    Public Sub New(ByVal pServiceName As String)
        mServiceName = pServiceName
    End Sub

    ''' <summary>
    ''' Running while the service's lock file names a live process, Stopped otherwise.
    ''' </summary>
    Public ReadOnly Property Status() As ServiceControllerStatus
        Get
            Try
                Dim lLockFile As String = Path.Combine(Path.GetTempPath(), mServiceName & ".exe.lock")
                ' Throws when there is no lock file or no process with its id.
                Process.GetProcessById(CInt(File.ReadAllText(lLockFile).Trim))
                Return ServiceControllerStatus.Running
            Catch ex As Exception
                Return ServiceControllerStatus.Stopped
            End Try
        End Get
    End Property

    ' Nothing is held open, so there is nothing to release.
    Public Sub Close()
    End Sub

    Public Sub Dispose()
    End Sub
End Class
