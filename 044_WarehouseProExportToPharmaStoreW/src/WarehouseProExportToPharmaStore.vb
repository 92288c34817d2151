' Exports the operation lines of one WarehousePro invoice to a caret-delimited text file, running
' once per start. StartWorking first rejects the run by date and by database type. It then queries
' operations joined to goods, documents, lots and objects, filtered by ServerObject and by the
' invoice number held in StringOption0. Each row is written to GlobalExchangeFolder, named after
' that number with the .S$$ extension. StartWorking then stops itself through StopWorking, which
' acts only while Started is True. ToString returns SERVER_TYPE_NAME, which also keys the
' translation entries set in the constructor.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Timers
Imports System.Windows.Forms
Imports JalreTia
Imports JalreTia.Interfaces
Imports JalreTia.Managers
Imports System.IO
Public Class WarehouseProExportToPharmaStore
    Inherits DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To Pharma Store"
    Shared defString As Encoding
    Dim WithEvents myTimer As New System.Timers.Timer
    Public Sub New()
        MyBase.New()
        _FileType = True
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = True
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = True
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = True
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _DocumentTypesList = False
        _GlobalExchangeFolder = True
        _StringOption0 = True
        ' Restricts the server to the WarehousePro interface, matching the GlobalData.WHPro
        ' database used for the export.
        Me.SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WarehousePro}
        MyBase.SetCulture()
        GlobalData.WHProInit(True)

        Me.FileFilter = "Export To Pharma Store|*.S$$"
        Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString

        Me.FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.TXT}

        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption0", "Фактура №")
        Me.LicenseRequired = False
        Me.ExtendedLicenseRequired = False

    End Sub

    Public Overrides Sub StartWorking()
        Dim YearPR As Integer = 2013
        Dim Korekciq As New Double
        Dim Korekciq2 As New Double
        Korekciq = 0
        Korekciq2 = 1

        Dim IsLicenceExpired As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim VATLB As Boolean = GlobalData.WHPro.config.VATPrice

        MsgBox("Тестова версия!")

        ' The date gate passes in January to March of any year. From April onward in YearPR or
        ' later, it shows the warning, sets ServerActiveState to 10 and returns before any query.
        ' For example, February 2024 passes, but May 2024 stops here.
        If DateTime.Now.Month > 3 And DateTime.Now.Year >= YearPR Then
            If DateTime.Now.Day >= 1 Then
                MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." & vbCrLf & "За повече информация се свържете с support@company.example", MsgBoxStyle.Exclamation, "Внимание")
                ServerActiveState = 10
                StopWorking()
                Exit Sub
            End If
        End If

        ' Any DatabaseType value above 1 ends the run here, before MyBase.StartWorking is called.
        If IsLicenceExpired > 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." & vbCrLf & "За повече информация се свържете с support@company.example", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "Внимание")
            ServerActiveState = 10
            StopWorking()
            Exit Sub
        End If

        MyBase.StartWorking()
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))
        Try
            ' Started guards re-entry: a second call while an export is running skips all work.
            If Not Me.Started Then
                Me.Started = True
                GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = ServerActiveState.Working

                Dim ds As DataSet = New DataSet

                ' With VAT-inclusive prices, Korekciq becomes 1 so vatout is taken off priceout in
                ' the SQL. With 0, priceout is used as is.
                If VATLB = True Then
                    Korekciq = 1
                    Korekciq2 = 0
                End If

                ' Single quotes are doubled so the value stays inside the SQL string literal; LIKE
                ' still treats % and _ in it as wildcards.
                Dim NomerF As String = " and d.invoicenumber like '" & Me.StringOption0.Replace("'", "''") & "'"

                ' A discount of 100 yields 0 instead of dividing by zero. Example with priceout
                ' 12, vatout 2, discount 20 and Korekciq 1: the undiscounted net price is
                ' (12-2)/0.8 = 12.5, the discounted net price is 10, and prodcena is
                ' (12+2)/0.8*1.25 = 21.88.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("select g.code as [GCode],g.name as [Gname],o.qtty as [Kvo],g.measure1 as [Опаковка],(case o.discount when 100 then 0 else round((o.priceout-o.vatout*" & Korekciq & ")/(1-o.discount/100),2) end) as [Цена без ДДС без отстъпка],(case o.discount when 100 then 0 else round(o.priceout-o.vatout*" & Korekciq & ",2) end) as [Цена с отстъпка без ДДС],l.EndDate as [Срок Годност],o.lot as [Партида],'' as [Разрешение],(case o.discount when 100 then 0 else round(((o.priceout+o.vatout*" & Korekciq & ")/(1-o.discount/100)*1.25),2) end) as prodcena from ((((operations o left join goods g on o.goodid=g.id) left join documents d on (d.acct=o.acct and d.opertype=o.opertype)) left join lots l on o.lotid=l.id) left join objects ob on o.objectid=ob.id) where o.opertype in (2,16) and ob.name like '" & Me.ServerObject.Replace("'", "''") & "' " & NomerF.ToString & "")

                ' The invoice number becomes the file name, and False in the writer overwrites an
                ' existing file of the same name.
                Dim filePath As String = Me.GlobalExchangeFolder.ToString & "\" & StringOption0 & ".S$$"
                Using ExportWriter As New StreamWriter(filePath, False, System.Text.Encoding.Default)

                ' Every field, the last included, is followed by "^", and each row ends with a
                ' newline. For example, values A and B give the line "A^B^".
                For Each dr As DataRow In ds.Tables(0).Rows
                    For Each dc As DataColumn In ds.Tables(0).Columns
                        ExportWriter.Write(dr(dc).ToString & "^")
                    Next
                    ExportWriter.Write(vbNewLine)
                Next

                ExportWriter.Close()
                End Using
                ds = Nothing
                ServerActiveState = ServerActiveState.Stopped
                ' Started is still True here, so StopWorking runs the base stop and logs
                ' "Stopped" before the flag is cleared.
                Me.StopWorking()
                Me.Started = False
                MsgBox("Успешен експорт в файл: " + filePath, vbOKOnly + vbInformation, "Информация")
            End If
        Catch ex As Exception
            ' Any failure in the query or the write is logged, and the server is put back to
            ' stopped with Started cleared.
            Logger.RegisterMessage(Me, ex)
            Me.ServerActiveState = ServerActiveState.Stopped
            Me.StopWorking()
            Me.Started = False
            Exit Sub
        End Try
    End Sub


    ''' <summary>
    ''' Acts only while Started is True, so repeated calls after the first do nothing beyond the
    ''' final GC.Collect. Started is cleared before the base stop runs.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                Me.myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            ' Rethrows to the caller; the base stop and the "Stopped" log are then skipped.
            Throw
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' This name is also the key passed to GlobalTranslateManager in the constructor.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
