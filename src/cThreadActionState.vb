''' <summary>
''' Holds pause and stop request flags for a thread action; each property only reads or stores its
''' backing field, with no locking or waiting.
''' </summary>
Public Class cThreadActionState
    Public Property Pause() As Boolean
        Get
            Return mPause
        End Get
        Set(ByVal value As Boolean)
            mPause = value
        End Set
    End Property
    Private mPause As Boolean

    Public Property StopThread() As Boolean
        Get
            Return mStop
        End Get
        Set(ByVal value As Boolean)
            mStop = value
        End Set
    End Property
    Private mStop As Boolean
End Class
