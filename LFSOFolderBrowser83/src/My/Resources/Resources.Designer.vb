Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LFSOFolderBrowser83.Resources", GetType(Resources).Assembly)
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
        
        Friend ReadOnly Property arastr101() As String
            Get
                Return ResourceManager.GetString("arastr101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property arastr103() As String
            Get
                Return ResourceManager.GetString("arastr103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property arastr104() As String
            Get
                Return ResourceManager.GetString("arastr104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property arastr105() As String
            Get
                Return ResourceManager.GetString("arastr105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property engstr101() As String
            Get
                Return ResourceManager.GetString("engstr101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property engstr103() As String
            Get
                Return ResourceManager.GetString("engstr103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property engstr104() As String
            Get
                Return ResourceManager.GetString("engstr104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property engstr105() As String
            Get
                Return ResourceManager.GetString("engstr105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property espstr101() As String
            Get
                Return ResourceManager.GetString("espstr101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property espstr103() As String
            Get
                Return ResourceManager.GetString("espstr103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property espstr104() As String
            Get
                Return ResourceManager.GetString("espstr104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property espstr105() As String
            Get
                Return ResourceManager.GetString("espstr105", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property str101() As String
            Get
                Return ResourceManager.GetString("str101", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property str103() As String
            Get
                Return ResourceManager.GetString("str103", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property str104() As String
            Get
                Return ResourceManager.GetString("str104", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property str105() As String
            Get
                Return ResourceManager.GetString("str105", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
