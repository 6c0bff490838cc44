Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Bootloader.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property M300_150v102() As String
            Get
                Return ResourceManager.GetString("M300_150v102", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M300_150v79() As String
            Get
                Return ResourceManager.GetString("M300_150v79", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M300_150v80() As String
            Get
                Return ResourceManager.GetString("M300_150v80", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M300_95v102() As String
            Get
                Return ResourceManager.GetString("M300_95v102", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M300_95v77() As String
            Get
                Return ResourceManager.GetString("M300_95v77", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M300_95v78() As String
            Get
                Return ResourceManager.GetString("M300_95v78", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M305_150v76() As String
            Get
                Return ResourceManager.GetString("M305_150v76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M305_95v76() As String
            Get
                Return ResourceManager.GetString("M305_95v76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M306_95v63() As String
            Get
                Return ResourceManager.GetString("M306_95v63", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M320_150v102() As String
            Get
                Return ResourceManager.GetString("M320_150v102", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M320_150v76() As String
            Get
                Return ResourceManager.GetString("M320_150v76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M320_95v102() As String
            Get
                Return ResourceManager.GetString("M320_95v102", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M320_95v76() As String
            Get
                Return ResourceManager.GetString("M320_95v76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M400_160v74() As String
            Get
                Return ResourceManager.GetString("M400_160v74", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M400_95v76() As String
            Get
                Return ResourceManager.GetString("M400_95v76", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M420_160v74() As String
            Get
                Return ResourceManager.GetString("M420_160v74", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property M420_95v76() As String
            Get
                Return ResourceManager.GetString("M420_95v76", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
