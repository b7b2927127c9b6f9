Option Strict On
Option Explicit On

Imports RenleTro.GalaxyTrack.Ralnovio.Core
Imports System

Namespace Global.RenleTro.GalaxyTrack.Ralnovio.Core
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RenleTro.GalaxyTrack.Ralnovio.Core.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string similar to Core {0}: {1}.
        '''</summary>
        Friend ReadOnly Property Error_Message() As String
            Get
                Return ResourceManager.GetString("Error_Message", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Core login, token {0}.
        '''</summary>
        Friend ReadOnly Property Login_Message() As String
            Get
                Return ResourceManager.GetString("Login_Message", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to  | Order {0}.
        '''</summary>
        Friend ReadOnly Property Order_Info() As String
            Get
                Return ResourceManager.GetString("Order_Info", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Core reply {0}: {1}.
        '''</summary>
        Friend ReadOnly Property Standard_Message() As String
            Get
                Return ResourceManager.GetString("Standard_Message", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to  | Tag {0}.
        '''</summary>
        Friend ReadOnly Property Tag_Info() As String
            Get
                Return ResourceManager.GetString("Tag_Info", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
