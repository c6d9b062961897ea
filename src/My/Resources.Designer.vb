Option Strict On
Option Explicit On


Namespace My.Resources

    ''' <summary>
    ''' Strings embedded from My/Resources.resx: the record templates that Logger fills.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AutoUpdater.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Log_DEBUG_Template() As String
            Get
                Return ResourceManager.GetString("Log_DEBUG_Template")
            End Get
        End Property

        Friend ReadOnly Property Log_INFO_Template() As String
            Get
                Return ResourceManager.GetString("Log_INFO_Template")
            End Get
        End Property

        Friend ReadOnly Property Log_WARN_Template() As String
            Get
                Return ResourceManager.GetString("Log_WARN_Template")
            End Get
        End Property

        Friend ReadOnly Property Log_ERROR_Template() As String
            Get
                Return ResourceManager.GetString("Log_ERROR_Template")
            End Get
        End Property
    End Module
End Namespace
