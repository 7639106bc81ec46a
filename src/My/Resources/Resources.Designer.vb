Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"), _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WELVANEX.Configurator.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property AboutWindowDescription() As String
            Get
                Return ResourceManager.GetString("AboutWindowDescription", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AnyDeviceFilter() As String
            Get
                Return ResourceManager.GetString("AnyDeviceFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfirmResetDefaults() As String
            Get
                Return ResourceManager.GetString("ConfirmResetDefaults", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EYFR02NFileFilter() As String
            Get
                Return ResourceManager.GetString("EYFR02NFileFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EYFR03FileFilter() As String
            Get
                Return ResourceManager.GetString("EYFR03FileFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property EYFR04FileFilter() As String
            Get
                Return ResourceManager.GetString("EYFR04FileFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property RestartPrompt() As String
            Get
                Return ResourceManager.GetString("RestartPrompt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HelpIo_MultibitInput_tt() As String
            Get
                Return ResourceManager.GetString("HelpIo_MultibitInput_tt", resourceCulture)
            End Get
        End Property

        Public ReadOnly Property HelpIo_Board_tt() As String
            Get
                Return ResourceManager.GetString("HelpIo_Board_tt", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
