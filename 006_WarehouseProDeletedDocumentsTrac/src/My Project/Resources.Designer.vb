' My.Resources of this part: the report templates it installs (blank placeholders in Resources.resx).

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("WarehouseProDeletedDocumentsTrace.WarehouseProDeletedDocumentsTrace.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsBG() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("template100_DeletedEditedDocumentsBG", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsEN() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("template100_DeletedEditedDocumentsEN", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsRU() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("template100_DeletedEditedDocumentsRU", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsRO() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("template100_DeletedEditedDocumentsRO", resourceCulture)
                Return CType(obj, Byte())
            End Get
        End Property
    End Module
End Namespace
