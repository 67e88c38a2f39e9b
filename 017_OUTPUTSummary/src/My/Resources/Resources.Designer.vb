Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("OUTPUT___Summary.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property CompanyLogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CompanyLogo", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Database2014() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Database2014", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Solratix() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Solratix", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Eap() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Eap", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Frequency() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Frequency", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Rotating_Spinner_44() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Rotating_Spinner_44", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string.
        '''</summary>
        Friend ReadOnly Property Spinner() As String
            Get
                Return ResourceManager.GetString("Spinner", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property User() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("User", resourceCulture)
                Return New System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(obj, Byte())))
            End Get
        End Property
    End Module
End Namespace
