Imports JalreTia

Namespace WarehouseProAlcoholicDeclaration
''' <summary>
''' Start of the alcohol declarations in the host: StartWorking connects to the warehouse database, hands
''' Main the database type and the export folder (GlobalExchangeFolder) and shows it.
''' </summary>
Public Class WarehouseProAlcoholicDeclaration
    Inherits JalreTia.DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Alcoholic Declaration"

    Public Sub New()
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Enabled = True
        _AutoStart = True
        _Interface = True
        _GlobalExchangeFolder = True
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.WarehousePro}
    End Sub

    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        GlobalData.WHProInit(True)
        Dim frm As New Main
        frm.DatabaseType = GlobalData.WHPro.dbApp.DatabaseType
        frm.ExportFolder = GlobalExchangeFolder
        frm.Show()
    End Sub

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
End Namespace
