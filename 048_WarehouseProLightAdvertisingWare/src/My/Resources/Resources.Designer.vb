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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WarehouseProLightAdvertising.Resources", GetType(Resources).Assembly)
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

        Friend ReadOnly Property Client997_ReportLightAdvertisingBG() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client997_ReportLightAdvertisingBG", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client997_ReportLightAdvertisingEN() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client997_ReportLightAdvertisingEN", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client997_ReportLightAdvertisingRO() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client997_ReportLightAdvertisingRO", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client997_ReportLightAdvertisingRU() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client997_ReportLightAdvertisingRU", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client998_LightAdvertisingBG() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client998_LightAdvertisingBG", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client998_LightAdvertisingEN() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client998_LightAdvertisingEN", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client998_LightAdvertisingRO() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client998_LightAdvertisingRO", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property

        Friend ReadOnly Property Client998_LightAdvertisingRU() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("Client998_LightAdvertisingRU", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
    End Module
End Namespace
