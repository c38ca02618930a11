Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("VelmeVio.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property FileType1 As String
            Get
                Return ResourceManager.GetString("FileType1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileType2 As String
            Get
                Return ResourceManager.GetString("FileType2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileType3 As String
            Get
                Return ResourceManager.GetString("FileType3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileType4 As String
            Get
                Return ResourceManager.GetString("FileType4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FileType5 As String
            Get
                Return ResourceManager.GetString("FileType5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncomingPath As String
            Get
                Return ResourceManager.GetString("IncomingPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncomingPath2 As String
            Get
                Return ResourceManager.GetString("IncomingPath2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncomingPath3 As String
            Get
                Return ResourceManager.GetString("IncomingPath3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncomingPath4 As String
            Get
                Return ResourceManager.GetString("IncomingPath4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IncomingPath5 As String
            Get
                Return ResourceManager.GetString("IncomingPath5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property InvalidLicenseFile As String
            Get
                Return ResourceManager.GetString("InvalidLicenseFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeaseExpiredMessage As String
            Get
                Return ResourceManager.GetString("LeaseExpiredMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeaseReduced As String
            Get
                Return ResourceManager.GetString("LeaseReduced", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LeaseRenewed As String
            Get
                Return ResourceManager.GetString("LeaseRenewed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LM_ConcurrentUsers As String
            Get
                Return ResourceManager.GetString("LM_ConcurrentUsers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LM_Continuing As String
            Get
                Return ResourceManager.GetString("LM_Continuing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LM_Pausing As String
            Get
                Return ResourceManager.GetString("LM_Pausing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LM_Starting As String
            Get
                Return ResourceManager.GetString("LM_Starting", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LM_Stopping As String
            Get
                Return ResourceManager.GetString("LM_Stopping", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property OutgoingPath As String
            Get
                Return ResourceManager.GetString("OutgoingPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Source As String
            Get
                Return ResourceManager.GetString("Source", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ThreadAbortMessage As String
            Get
                Return ResourceManager.GetString("ThreadAbortMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ThreadErrorMessage As String
            Get
                Return ResourceManager.GetString("ThreadErrorMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ThreadIOError As String
            Get
                Return ResourceManager.GetString("ThreadIOError", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ThreadMessage As String
            Get
                Return ResourceManager.GetString("ThreadMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ThreadName As String
            Get
                Return ResourceManager.GetString("ThreadName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserFormatErrorMessage As String
            Get
                Return ResourceManager.GetString("UserFormatErrorMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserIOErrorMessage As String
            Get
                Return ResourceManager.GetString("UserIOErrorMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserLoadErrorMessage As String
            Get
                Return ResourceManager.GetString("UserLoadErrorMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserSaveErrorMessage As String
            Get
                Return ResourceManager.GetString("UserSaveErrorMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserTerminatedMessage As String
            Get
                Return ResourceManager.GetString("UserTerminatedMessage", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UserTimeOutErrorMessage As String
            Get
                Return ResourceManager.GetString("UserTimeOutErrorMessage", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
