Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CrmSynchAddIn.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property app_name() As String
            Get
                Return ResourceManager.GetString("app_name", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_0() As String
            Get
                Return ResourceManager.GetString("calendar_intro_0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_0a() As String
            Get
                Return ResourceManager.GetString("calendar_intro_0a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_1() As String
            Get
                Return ResourceManager.GetString("calendar_intro_1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_1a() As String
            Get
                Return ResourceManager.GetString("calendar_intro_1a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_2() As String
            Get
                Return ResourceManager.GetString("calendar_intro_2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_2a() As String
            Get
                Return ResourceManager.GetString("calendar_intro_2a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_3() As String
            Get
                Return ResourceManager.GetString("calendar_intro_3", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property calendar_intro_3a() As String
            Get
                Return ResourceManager.GetString("calendar_intro_3a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cancelling() As String
            Get
                Return ResourceManager.GetString("cancelling", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_about() As String
            Get
                Return ResourceManager.GetString("cbb_about", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_config() As String
            Get
                Return ResourceManager.GetString("cbb_config", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_log() As String
            Get
                Return ResourceManager.GetString("cbb_log", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_main() As String
            Get
                Return ResourceManager.GetString("cbb_main", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_main_tip() As String
            Get
                Return ResourceManager.GetString("cbb_main_tip", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_synch() As String
            Get
                Return ResourceManager.GetString("cbb_synch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property cbb_tech_support() As String
            Get
                Return ResourceManager.GetString("cbb_tech_support", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_0() As String
            Get
                Return ResourceManager.GetString("contacts_intro_0", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_0a() As String
            Get
                Return ResourceManager.GetString("contacts_intro_0a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_1() As String
            Get
                Return ResourceManager.GetString("contacts_intro_1", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_1a() As String
            Get
                Return ResourceManager.GetString("contacts_intro_1a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_2() As String
            Get
                Return ResourceManager.GetString("contacts_intro_2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_2a() As String
            Get
                Return ResourceManager.GetString("contacts_intro_2a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_3() As String
            Get
                Return ResourceManager.GetString("contacts_intro_3", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property contacts_intro_3a() As String
            Get
                Return ResourceManager.GetString("contacts_intro_3a", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property initial_synch() As String
            Get
                Return ResourceManager.GetString("initial_synch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property invalid_operation() As String
            Get
                Return ResourceManager.GetString("invalid_operation", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property logging_in() As String
            Get
                Return ResourceManager.GetString("logging_in", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property login_failure() As String
            Get
                Return ResourceManager.GetString("login_failure", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property processing_actions() As String
            Get
                Return ResourceManager.GetString("processing_actions", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property request_timeout() As String
            Get
                Return ResourceManager.GetString("request_timeout", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property requesting_calendar_data() As String
            Get
                Return ResourceManager.GetString("requesting_calendar_data", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property requesting_contact_data() As String
            Get
                Return ResourceManager.GetString("requesting_contact_data", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property RibbonExplorer() As String
            Get
                Return ResourceManager.GetString("RibbonExplorer", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property server_unavailable() As String
            Get
                Return ResourceManager.GetString("server_unavailable", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property synchronizing_calendar() As String
            Get
                Return ResourceManager.GetString("synchronizing_calendar", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property synchronizing_contacts() As String
            Get
                Return ResourceManager.GetString("synchronizing_contacts", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property try_later() As String
            Get
                Return ResourceManager.GetString("try_later", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property unknown_error() As String
            Get
                Return ResourceManager.GetString("unknown_error", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
