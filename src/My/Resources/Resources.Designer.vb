Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PelvaVel.MySqlServer.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to error in connection to Sql server.
        '''  Please check the sql server.
        '''</summary>
        Friend ReadOnly Property CnnTestNotSuccess() As String
            Get
                Return ResourceManager.GetString("CnnTestNotSuccess", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Your connection to sql server is successful Do you want to save new connection settings.
        '''</summary>
        Friend ReadOnly Property CnnTestSuccess() As String
            Get
                Return ResourceManager.GetString("CnnTestSuccess", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Error in connecting to server
        '''</summary>
        Friend ReadOnly Property ConnectionErrorMsg() As String
            Get
                Return ResourceManager.GetString("ConnectionErrorMsg", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No Rows affected on the commmand.
        '''</summary>
        Friend ReadOnly Property EXPNoRowAffected() As String
            Get
                Return ResourceManager.GetString("EXPNoRowAffected", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DataBase changes is updated.
        '''</summary>
        Friend ReadOnly Property MsgUploadSuccessforScripts() As String
            Get
                Return ResourceManager.GetString("MsgUploadSuccessforScripts", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to DataBase changes is updated  but some changes is not successful .
        '''</summary>
        Friend ReadOnly Property MsgUploadSuccessforScriptsButSomeErrors() As String
            Get
                Return ResourceManager.GetString("MsgUploadSuccessforScriptsButSomeErrors", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Do you want to exit with no connection.
        '''</summary>
        Friend ReadOnly Property NoConnectionExitMsg() As String
            Get
                Return ResourceManager.GetString("NoConnectionExitMsg", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
