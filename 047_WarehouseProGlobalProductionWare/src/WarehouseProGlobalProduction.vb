' Runs automatic production for recipe goods whose stock has gone negative, as a scheduled device
' server. StartWorking picks localized messages, initializes the shared WHPro data and starts a
' timer, and each Elapsed tick checks the configured start type and calls GlobalProduction.
' GlobalProduction refuses to run for work methods above 1 or for duplicated group names, and
' builds its group filter through FindGoodsGroups. It then saves, for every object, one production
' document covering the negative-stock recipe goods whose inputs are not themselves negative
' there. Afterwards it recalculates input prices for the saved documents when working without
' lots, reports the count and may repeat the whole pass.
Imports System.Data
Imports System.Threading
Imports System.Text
Imports JalreTia

Public Class WarehouseProGlobalProduction
    Inherits DeviceServer

    'Server Information
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Global Production"

#Region "PrivateVariables"
    ''' <summary>
    ''' Set in StartWorking from the ServerEncoding setting through GlobalData.EncodingDictionary.
    ''' </summary>
    Private Shared defString As Encoding
    Private DS As DataSet = New DataSet
    ''' <summary>
    ''' Declared WithEvents so myTimer_Tick can handle its Elapsed event; StartWorking sets the
    ''' interval, and GlobalProduction stops and restarts it around each run.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer

    'Defined messages
    Private MsgString As String = ""
    ''' <summary>
    ''' StartWorking copies one of these four into MsgString according to the UI culture, and
    ''' GlobalProduction shows it when AlternativeUnload is on.
    ''' </summary>
    Private MsgStringBG As String = "Глобалното производство беше извършено успешно."
    Private MsgStringEN As String = "Global production was carried out successfully."
    Private MsgStringRO As String = "Producția globală a fost efectuat cu succes."
    Private MsgStringRU As String = "Глобальное производство было выполнено успешно"

    'Defined DOCS messages
    Private MsgDocsString As String = ""
    ''' <summary>
    ''' Appended after the document count, so with English and three saved documents ServerMessage
    ''' becomes the success line, a line break, then "3 document(s)".
    ''' </summary>
    Private MsgDocsStringBG As String = " документ(а)"
    Private MsgDocsStringEN As String = " document(s)"
    Private MsgDocsStringRO As String = " document(e)"
    Private MsgDocsStringRU As String = " документ(ы)"

    ''' <summary>
    ''' Both stay empty until StartWorking fills them for the current UI culture, and
    ''' GlobalProduction shows them when it refuses to run.
    ''' </summary>
    Private MsgNoSupportMethod As String = ""
    Private MsgDublicatedGroups As String = ""

    'Filter groups
    Private GlobalGoodsGroupsIDs As String = " and "
#End Region

#Region "ServerTypes"


#End Region

#Region "Constructor"
    ''' <summary>
    ''' Sets the base class's underscore flags for this server type; _GoodsGroupList is set twice,
    ''' and the later True is the value that stays.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Сommon Properties
        _AutoStart = True
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StartTypeSendData = True
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = True
        _SendDataInterval = True
        _GetDataInterval = False
        _GlobalExchangeFolder = False
        _HTTPAddress = False
        _GoodsGroupList = False
        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True

        'Specific Properties
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _FileType = False
        _AlternativeUnload = True
        _StringOption0 = False
        _PortNumber = False
        _GoodsGroupList = True
        _BoolOption0 = True

        'Server Licence Required
        LicenseRequired = True

        'Server Supported Interfaces
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.FolderOrTCPIP}

        'Set Culture
        MyBase.SetCulture()

        'Initialize GlobalData
        GlobalData.WHProInit(True)

        'Server Version
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        'Server Supported File Types
        FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.Any}

        'Filter ShortcutKeys to translate
        GlobalData.GlobalTranslateManager(ToString).en.Remove("AlternativeUnload")
        ' Each key is removed before it is added, so the label text given here replaces any
        ' existing one. AlternativeUnload is relabelled because it gates the success message, and
        ' BoolOption0 because it repeats production passes.
        GlobalData.GlobalTranslateManager(ToString).en.Add("AlternativeUnload", "Show message after production")

        GlobalData.GlobalTranslateManager(ToString).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("AlternativeUnload", "Сообщение после производства")

        GlobalData.GlobalTranslateManager(ToString).bg.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("AlternativeUnload", "Съобщение след производството")

        GlobalData.GlobalTranslateManager(ToString).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("AlternativeUnload", "Mesaj după producere")

        GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption0", "Nested production")

        GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption0", "Вложенное производство")

        GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Вложено производство")

        GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption0", "Imbricate de producție")

    End Sub
#End Region

#Region "StartStop"
    ''' <summary>
    ''' Runs on every Elapsed event. For Cycle the interval is the full period, so each tick
    ''' produces at once; the other start types tick every 500 ms and compare formatted times. Any
    ''' exception is logged, stops the server and is shown in ServerMessage.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
        Try
            Dim _Now As Date
            Select Case StartTypeSendData
                Case StartTypes.WithServerStart

                Case StartTypes.EveryDayAtExactTime
                    _Now = Date.Now
                    ' Comparison is to the second, so with TimeToSendData at 06:30:00 production
                    ' starts on a tick whose clock reads "06:30:00"; the 500 ms interval makes
                    ' sure some tick falls inside that second.
                    If _Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        GlobalProduction()
                    End If
                Case StartTypes.Cycle
                    GlobalProduction()
                Case StartTypes.ExactDateTime
                    _Now = Date.Now
                    ' Same second-level match, but the date must also agree, so this fires only on
                    ' that single day.
                    If _Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        GlobalProduction()
                    End If
            End Select
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Started = False
            ServerMessage = "Error: " & vbCrLf & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' A Do loop with Exit Do on every ending lets the error paths leave early and lets nested
    ''' production rerun the full pass through Continue Do.
    ''' </summary>
    Private Sub GlobalProduction()
        ServerActiveState = ServerActiveState.DataProcessing

        ' Stopped first so no further Elapsed event starts another run while this one works. The
        ' timer is restarted only on the normal exit at the end, and only if Started is still
        ' true.
        myTimer.Stop()

        Do
            ' Any work method above 1 ends the run here with the lot-method message and stops the
            ' server.
            If GlobalData.WHPro.config.WorkMethod > 1 Then
                MsgBox(MsgNoSupportMethod, MsgBoxStyle.Information)
                MyBase.StopWorking()
                StopWorking()
                myTimer.Stop()
                GC.Collect()
                Exit Do
            End If

            'Check the number of groups (method WITHOUT lots only)
            Dim TableGroups As New DataTable
            ' Group names must be unique because FindGoodsGroups turns each configured name into a
            ' single id with a scalar query; any name found more than once stops the server.
            TableGroups = GlobalData.WHPro.dbApp.ExecuteDataset("select name,count(name) from goodsgroups group by name having count(name)>1").Tables(0)
            If TableGroups.Rows.Count > 0 Then
                ServerMessage = MsgDublicatedGroups
                TableGroups = Nothing
                StopWorking()
                Exit Do
            End If

            FindGoodsGroups()

            Dim toDate As Date
            Dim WHPro_dbproduction = New Telbebex.Operations.ProductionStandard(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config)
            Dim List_dbproduction As New ArrayList
            toDate = Date.Today
            Dim ObjectID As Integer = 0
            Dim WHPro_dbobj = New DataTable("Objects")
            WHPro_dbobj = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID FROM objects").Tables(0)
            ' GlobalGoodsGroupsIDs is either " and " or a fragment ending in "and" from
            ' FindGoodsGroups. The query picks recipe goods with negative stock in the object
            ' passed as the parameter.
            Dim strexp_prod As String = "SELECT goods.ID AS GoodID, store.Qtty AS Qtty, store.Price AS PriceIn, store.Lot AS Lot,goods.Priceout2 as PriceOut" &
                                        " FROM store, goods WHERE store.GoodID = goods.ID " & GlobalGoodsGroupsIDs &
                                        "  goods.IsRecipe = -1 AND ObjectID = ? AND Qtty < 0"
            Dim GoodID As Integer
            Dim PriceIn As Double
            Dim PriceOut As Double
            Dim Lot As String
            Dim Qtty As Double
            Dim QueryObjectsParams() As Object
            For Each row As DataRow In WHPro_dbobj.Rows
                ObjectID = row("ID")
                QueryObjectsParams = New Object() {ObjectID}

                ' A fresh production object is made for each object, so each saved document holds
                ' only that object's goods.
                WHPro_dbproduction = New Telbebex.Operations.ProductionStandard(GlobalData.WHPro.dbApp, GlobalData.WHPro.dbApp, GlobalData.WHPro.config)
                WHPro_dbproduction.ObjectID = ObjectID
                WHPro_dbproduction.OperatorID = GlobalData.WHPro.config.ActiveUserID
                Dim WHPro_dbdata_prod As DataTable
                WHPro_dbdata_prod = GlobalData.WHPro.dbApp.ExecuteDataset(strexp_prod, QueryObjectsParams).Tables(0)
                ' One OperationRow is made per object, and its fields are rewritten for each
                ' accepted row. Its GoodID stays 0 unless at least one row was added, which the
                ' check after the inner loop relies on.
                Dim OperationRow As New Telbebex.Operations.OperationData
                For Each r As DataRow In WHPro_dbdata_prod.Rows
                    GoodID = r("GoodID")
                    ' Store quantity is negative here, so a Qtty of -3 gives 3 units to produce.
                    Qtty = Math.Abs(CDbl(r("Qtty")))
                    PriceIn = r("PriceIn")
                    PriceOut = r("PriceOut")
                    Lot = r("Lot")
                    ' Finds input goods (ProductionInput) in the accounts where this good was
                    ' fixed that also have negative stock in the same object. For example, if
                    ' recipe 12 uses good 30 and good 30 stands at -2 here, the scalar returns 30
                    ' and good 12 is skipped in this pass.
                    Dim strsql As String = "SELECT operations.GoodID FROM operations, store" &
                                           " WHERE Acct IN (SELECT Acct FROM operations WHERE GoodID = " & GoodID & " AND OperType = " & Telbebex.Common.CommonModule.TOperType.Fixing & " GROUP BY Acct)" &
                                           " AND OperType = " & Telbebex.Common.CommonModule.TOperType.ProductionInput & " AND operations.GoodID = store.GoodID" &
                                           " AND store.ObjectID = " & ObjectID & " AND store.Qtty < 0 "
                    Dim result_dbsql As Object = GlobalData.WHPro.dbApp.ExecuteScalar(strsql)
                    ' Only when no negative input exists is the good added, at its store prices,
                    ' in currency 1 at rate 1 and with no discount.
                    If result_dbsql Is Nothing Then
                        OperationRow.Barcode1 = String.Empty
                        OperationRow.Catalog1 = String.Empty
                        OperationRow.Code = String.Empty
                        OperationRow.Currency = String.Empty
                        OperationRow.Measure = String.Empty
                        OperationRow.CurrencyRate = 1
                        OperationRow.Name = String.Empty
                        OperationRow.GoodID = CInt(r("GoodID"))
                        OperationRow.CurrencyID = 1
                        OperationRow.Discount = 0
                        OperationRow.PriceIn = CDbl(r("PriceIn"))
                        OperationRow.PriceOut = CDbl(r("PriceOut"))
                        OperationRow.Quantity = Math.Abs(CDbl(r("Qtty")))
                        WHPro_dbproduction.AddOperationRow(OperationRow)
                    End If
                Next
                ' A document is saved only for objects that got rows (OperationRow took a good). Leaving
                ' the loop on failed validation also skips the timer restart below.
                If OperationRow.GoodID <> 0 Then
                    ' Every document is dated today, taken once before the object loop.
                    WHPro_dbproduction.DocDate = toDate
                    If Not WHPro_dbproduction.Validate Then
                        MsgBox("Error during production...", MsgBoxStyle.OkOnly, "Error")
                        'did not create doc
                        Exit Do
                    End If
                    WHPro_dbproduction.Save()
                    ' Document numbers are gathered so the price recalculation and the count
                    ' message below can use them.
                    List_dbproduction.Add(WHPro_dbproduction.DocNumber)
                End If
            Next

            ' Input prices are recalculated for every saved document, as ProductionOutput
            ' operations, only under the without-lots method.
            If GlobalData.WHPro.config.WorkMethod = Telbebex.Setup.Configuration.TWorkMethod.WithoutLots Then
                Dim RecalcPrIn As Telbebex.Operations.RecalculatePriceIn = New Telbebex.Operations.RecalculatePriceIn(GlobalData.WHPro.dbApp, GlobalData.WHPro.config)
                For Each gragID As Integer In List_dbproduction
                    RecalcPrIn.Recalculate(Telbebex.Common.CommonModule.TOperType.ProductionOutput, gragID)
                Next
            End If

            ' `And` evaluates both sides, and the message appears only when something was produced
            ' and AlternativeUnload is on.
            If List_dbproduction.Count > 0 And AlternativeUnload Then
                ServerMessage = MsgString & vbCrLf & List_dbproduction.Count.ToString & MsgDocsString
            End If

            ' With nested production, any pass that saved a document is followed by another full
            ' pass. The loop ends on the first pass that saves nothing, which then restarts the
            ' timer below.
            If List_dbproduction.Count > 0 And BoolOption0 Then
                Continue Do
            End If

            If Started Then myTimer.Start()
            ServerActiveState = ServerActiveState.Idle
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' Turns the ';'-separated GoodsGroupList into a SQL fragment for the production query; an
    ''' empty list leaves GlobalGoodsGroupsIDs as it is.
    ''' </summary>
    Private Sub FindGoodsGroups()
        If GoodsGroupList = "" Then Exit Sub
        Dim GoodsGroups() As String
        GoodsGroups = GoodsGroupList.Split(";")
        GlobalGoodsGroupsIDs = " and abs(goods.groupid) in ("
        Dim ParrentGroup As Integer
        ' Stops at Length - 2, so the part after the last ';' is skipped. "Drinks;Food;" splits
        ' into three parts, the lookups run for Drinks and Food, and the fragment becomes " and
        ' abs(goods.groupid) in (id1,id2) and ".
        For i = 0 To GoodsGroups.Length - 2
            ' Single quotes are doubled so a name containing ' stays inside the SQL literal;
            ' matching uses LIKE on the name.
            ParrentGroup = CInt(GlobalData.WHPro.dbApp.ExecuteScalar("select id from goodsgroups where name like '" & GoodsGroups.GetValue(i).ToString.Replace("'", "''") & "' "))
            If i = 0 Then
                GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & ParrentGroup.ToString
            Else
                GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & "," & ParrentGroup.ToString
            End If
        Next
        ' Ends with "and " because the production query puts the IsRecipe condition right after
        ' this fragment.
        GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs & ") and "
    End Sub


    ''' <summary>
    ''' Message fields are set on every call, even when already started. For a culture whose parent
    ''' is not bg, en, ru or ro, they keep their current values.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            'Initialize defined messages
            MsgString = MsgStringBG
            MsgDocsString = MsgDocsStringBG
            MsgNoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. " &
                                                "Приложението не работи с партиди!"
            MsgDublicatedGroups = "В базата данни са открити дублирани имена на групи/подгрупи. З" &
                                  "а коректната работа на модула трябва всички имена на групи/по" &
                                  "дгрупи да са уникални"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            'Initialize defined messages
            MsgString = MsgStringEN
            MsgDocsString = MsgDocsStringEN
            MsgNoSupportMethod = "For the current database is selected method of working with lots. " &
                                                "The application does not work with lots!"
            MsgDublicatedGroups = "In the database exists duplicated names of groups / subgroups. " &
                                  "For correct operation of the module has all the names of groups / " &
                                  "subgroups to be unique"
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            'Initialize defined messages
            MsgString = MsgStringRU
            MsgDocsString = MsgDocsStringRU
            MsgNoSupportMethod = "Для текущей базы данных выбран метод работы с партиями." &
                                                " Модуль не работает с партиями!"
            MsgDublicatedGroups = "В базе данных найдены дублирующиеся имена групп/подгрупп. Для пр" &
                                  "авильной работы модуля нужны уникальные наименования групп/под" &
                                  "групп."
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            'Initialize defined messages
            MsgString = MsgStringRO
            MsgDocsString = MsgDocsStringRO
            MsgDublicatedGroups = "In baza de date sunt deschise denumiri de grupe/subgrupe. Pentru lucrul corect al " &
                                  "modulului sunt necesare toate denumirile grupelor/subgrupelor sa fie unicate."
        End If

        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

        Try
            ' Setup runs only on the first start; a call while Started is true only refreshes
            ' messages and the encoding.
            If Not Started Then
                Started = True

                'Initialize GlobalData
                GlobalData.WHProInit(True)

                ' Cycle uses SendDataInterval in minutes, so 5 gives 300000 ms. Every other start
                ' type ticks every 500 ms for the time comparisons in myTimer_Tick.
                myTimer.Interval = If(StartTypeSendData = StartTypes.Cycle, SendDataInterval * 60000, 500)
                myTimer.Enabled = True
                myTimer.Start()

                Select Case StartTypeSendData
                    Case StartTypes.WithServerStart
                        ' WithServerStart produces once right away and then stops the server, so
                        ' its timer ticks do nothing.
                        GlobalProduction()
                        StopWorking()

                    Case StartTypes.EveryDayAtExactTime

                    Case StartTypes.Cycle

                End Select

                JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
            End If

        Catch e As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, e)
            StopWorking()

        End Try
        'Clearing used memory
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Acts only while Started is true, and Started is cleared first, so repeated calls stop the
    ''' timer and the base server just once.
    ''' </summary>
    Public Overrides Sub StopWorking()

        Try
            If Started Then
                'Stopping the application

                Started = False
                'Clearing the timer
                myTimer.Stop()
                'Clearing used memory
                GC.Collect()
                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Stopped
            End If

        Catch e As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, e)
        End Try
        'Clearing used memory
        GC.Collect()
    End Sub
#End Region

    ''' <summary>
    ''' The constructor uses this name as the key into GlobalTranslateManager, so changing
    ''' SERVER_TYPE_NAME also changes which translation set is edited.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
