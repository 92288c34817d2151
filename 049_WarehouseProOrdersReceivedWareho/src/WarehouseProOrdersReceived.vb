' Polls a SQL database for recent, not yet handled warehouse documents of one configured type
' (order, request, sale or transfer). It announces each one by message box or server message, can
' print it through a Crystal Reports template on chosen printers, and then marks it as handled.
' The constructor sets the base settings flags, picks language texts from the UI culture,
' registers option captions and writes the report template to disk. StartWorking sets the timer by
' start mode. Each Elapsed tick decides whether to call WorkWithOrders, which stops the timer for
' its pass and restarts it only after a pass that ends normally. Errors are logged and stop the
' server.
Imports System.Drawing.Printing
Imports System.Timers
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions
Imports System.Threading
Imports System.Windows.Forms
Imports CrystalDecisions.ReportAppServer.Controllers
Imports JalreTia
Imports JalreTia.Managers


''' <summary>
''' Server that reports and prints newly received orders, receipts and transfers
''' </summary>

Public Class WarehouseProOrdersReceived
    Inherits DeviceServer

#Region "Declarations"

    ''' <summary>
    ''' ToString returns this name, and the constructor keys GlobalTranslateManager by ToString, so
    ''' renaming it moves the option captions to a different entry.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Orders Received"
    ''' <summary>
    ''' Shared across instances, so it holds the encoding picked by whichever StartWorking call ran
    ''' last; StartWorking looks it up from ServerEncoding through GlobalData.EncodingDictionary.
    ''' </summary>
    Private Shared defString As Text.Encoding
    ''' <summary>
    ''' Message prefix chosen at the start of each WorkWithOrders pass from Culture and
    ''' DocumentType; it stays empty when Culture matches none of the four languages, so the message
    ''' then begins with the document number.
    ''' </summary>
    Private OrderNumString As String = ""
    ''' <summary>
    ''' Joins the document number to the object name in every message built by WorkWithOrders.
    ''' </summary>
    Private FromString As String = ""

    ''' <summary>
    ''' Declared WithEvents so myTimer_Tick can take Elapsed through Handles; StartWorking sets its
    ''' interval and starts it, WorkWithOrders stops it for each pass, and StopWorking stops it for
    ''' good.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer

    Dim ds As New DataSet
    ''' <summary>
    ''' Holds the line rows of the document being handled: WorkWithOrders fills it as Me.ds1, so the
    ''' transfer message and the printed report read this field, not the local of the same name.
    ''' </summary>
    Dim ds1 As New DataSet
    ''' <summary>
    ''' Two-letter language code set once in the constructor; it chooses both the report template
    ''' written to disk and the OrderNumString texts, and stays empty for any other UI culture.
    ''' </summary>
    Private Culture As String = ""
    Private NoSupportServerMsg As String = ""
    Private Errormsg As String = ""
    ''' <summary>
    ''' NoSupportServerMsg is shown when the database type is 0; ErrorCopyFile and Errormsg head
    ''' ServerMessage when the report template cannot be written.
    ''' </summary>
    Private ErrorCopyFile As String = ""
#End Region


    ''' <summary>
    ''' Each underscore flag is a DeviceServer field set on or off here. The later steps depend on
    ''' their order: the culture block must come before CheckForCrystalDocuments, which reads
    ''' Culture and ErrorCopyFile to pick the template and word its error.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _FileType = False
        _AutoStart = True
        _BaudRate = False
        _Clients = True
        _DataBits = False
        _Enabled = True
        _Interface = False
        _Parity = False
        _Permission = True
        _PortNumber = False
        _RequestInterval = False
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StopBit = False
        _SupportedInterfaces = False
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = True
        _RecordId = False
        _DecimalPlaces = False
        _ServerEncoding = False
        _ServerObject = True
        _ServerPartner = True
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = True
        _StartDate = False
        _PartnersGroupsList = True
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _BoolOption0 = True
        _BoolOption1 = True
        _BoolOption2 = True
        _OptionList = True
        _SendDataInterval = True
        _StartTypeSendData = True
        _TimeToSendData = True
        _OnlyTimeToSendData = True
        LicenseRequired = True

        ' The parent name of the UI culture picks the message language. For any culture other than
        ' bg, en, ru or ro, these strings and Culture stay empty, and the English report is installed.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            FromString = " от "
            Culture = "bg"
            NoSupportServerMsg = "Тази функция работи само с бази данни тип MSDE,MS SQL Server и MySQL Server"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            ErrorCopyFile = "Отказан достъп до файловата система."

        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            FromString = " from "
            Culture = "en"
            NoSupportServerMsg = "This function work only with database type MSDE,MS SQL Server and MySql Server"
            Errormsg = "An error has occurred, a description of the error:"
            ErrorCopyFile = "Denied access to the file system."

        End If


        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            FromString = " от "
            Culture = "ru"
            NoSupportServerMsg = "Эта функция работает только с базами данных  MSDE,MS SQL Server и MySQL Server"
            Errormsg = "Произошла ошибка, описание ошибки:"
            ErrorCopyFile = "Отказан доступ к файловой системе."

        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            FromString = " de la "
            Culture = "ro"
            NoSupportServerMsg = "Această lucrare funcție numai cu tipul de bază de date MSDE, MSSQL Server si MySQL server"
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            ErrorCopyFile = "Refuzat accesul la sistemul de fișiere."
        End If

        ' WorkWithOrders maps these four values to OperType codes 12, 19, 2 and 7; a DocumentType
        ' outside them leaves the code at 0 and no OrderNumString.
        DocumentTypes = New List(Of MIOperation) From {MIOperation.Order, MIOperation.Request, MIOperation.Sale, MIOperation.Transfer}
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.SQLInterfaceDB}
        SetCulture()
        ' WorkWithOrders takes its database type from GlobalData.WHPro.dbApp and runs every query
        ' through it; StartWorking calls WHProInit(True) again before the timer starts.
        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString

        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.Documents}

        'List Option Printers
        Initialize()
        ' Each key is removed before it is added again, so rebuilding the captions replaces an
        ' existing entry instead of adding the same key twice; the entry used is the one keyed by
        ' ToString, which is SERVER_TYPE_NAME.
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption1")
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("BoolOption2")
        GlobalData.GlobalTranslateManager(ToString).bg.Remove("OptionList")

        ' WorkWithOrders reads these options as follows: BoolOption0 shows a message box,
        ' BoolOption1 sets ServerMessage, BoolOption2 prints, and OptionList holds the printer
        ' names separated by ';'.
        GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption0", "Информация в MSGBox")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption1", "Информация в Tray")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("BoolOption2", "Автоматичен печат")
        GlobalData.GlobalTranslateManager(ToString).bg.Add("OptionList", "Печат на принтер")

        GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption1")
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("BoolOption2")
        GlobalData.GlobalTranslateManager(ToString).ru.Remove("OptionList")

        GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption0", "Показать сообщение")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption1", "Информация o сообщений")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("BoolOption2", "Автоматическая печать")
        GlobalData.GlobalTranslateManager(ToString).ru.Add("OptionList", "Принтеры для печати")

        GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption1")
        GlobalData.GlobalTranslateManager(ToString).en.Remove("BoolOption2")
        GlobalData.GlobalTranslateManager(ToString).en.Remove("OptionList")

        GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption0", "Show info in MSGBox")
        GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption1", "Show info in Tray")
        GlobalData.GlobalTranslateManager(ToString).en.Add("BoolOption2", "Automatic print")
        GlobalData.GlobalTranslateManager(ToString).en.Add("OptionList", "Print to printer")

        GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption1")
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("BoolOption2")
        GlobalData.GlobalTranslateManager(ToString).ro.Remove("OptionList")

        GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption0", "Afișa informații în MsgBox")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption1", "Afișa informații în Tava")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("BoolOption2", "Automată de imprimare")
        GlobalData.GlobalTranslateManager(ToString).ro.Add("OptionList", "Imprimanta Print")

        ' Runs last because it needs Culture and the error texts; if writing fails it only sets
        ' ServerMessage, so the constructor still completes.
        CheckForCrystalDocuments()

    End Sub

    ''' <summary>
    ''' Add all installed printers to the option list view
    ''' </summary>
    Public Overrides Sub Initialize()

        Dim Prt As String
        ' A new list view is built on each call and replaces GlobalData.ListViewOption, so the
        ' list shows the printers installed at that moment; with no printers it is empty.
        Dim lv1 As New System.Windows.Forms.ListView
        For Each Prt In PrinterSettings.InstalledPrinters

            lv1.Items.Add(Prt)
        Next
        lv1.CheckBoxes = True
        lv1.MultiSelect = True
        lv1.Scrollable = True
        lv1.Height = 200
        lv1.View = View.List
        GlobalData.ListViewOption = lv1

    End Sub

    ''' <summary>
    ''' Copy the print document from the resources to the Documents folder of the program
    ''' </summary>
    Private Sub CheckForCrystalDocuments()
        ' Folder the template is written to; the checks below choose it in order, and each
        ' CreateDirectory makes the Documents subfolder on first run.
        Dim dir As String = ""
        Try
            ' Program Files is tried before Program Files (x86). If neither install folder exists,
            ' the template goes to Documents under the working folder, where printing reads it.
            If System.IO.Directory.Exists("C:\Program Files\Telbebex\Utility Center\") Then
                If Not System.IO.Directory.Exists("C:\Program Files\Telbebex\Utility Center\Documents") Then
                    System.IO.Directory.CreateDirectory("C:\Program Files\Telbebex\Utility Center\Documents")
                End If
                dir = "C:\Program Files\Telbebex\Utility Center\Documents"
            ElseIf System.IO.Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\") Then
                If Not System.IO.Directory.Exists("C:\Program files (x86)\Telbebex\Utility Center\Documents") Then
                    System.IO.Directory.CreateDirectory("C:\Program files (x86)\Telbebex\Utility Center\Documents")
                End If
                dir = "C:\Program files (x86)\Telbebex\Utility Center\Documents"
            Else
                dir = Environment.CurrentDirectory & "\Documents"
                System.IO.Directory.CreateDirectory(dir)
            End If

            ' An existing PrintDoc.rpt is kept as it is, so a later change of UI culture or an
            ' edited template on disk does not replace it.
            If Not System.IO.File.Exists(dir & "\PrintDoc.rpt") Then
                ' English is the starting choice; each matching culture check replaces it, and any
                ' culture other than the four leaves the English bytes.
                Dim tmp_bytes() As Byte = My.Resources.PrintDocEN
                If Culture = "bg" Then

                    tmp_bytes = My.Resources.PrintDocBG


                End If
                If Culture = "ru" Then

                    tmp_bytes = My.Resources.PrintDocRU


                End If
                If Culture = "en" Then

                    tmp_bytes = My.Resources.PrintDocEN


                End If
                If Culture = "ro" Then

                    tmp_bytes = My.Resources.PrintDocRO


                End If

                System.IO.File.WriteAllBytes(dir & "\PrintDoc.rpt", tmp_bytes)
            End If
        Catch ex As Exception
            ' Any failure in choosing, creating or writing lands here, including a denied write to
            ' the install folder; the template is then absent and the constructor goes on.
            ServerMessage = ErrorCopyFile & vbCrLf & Errormsg & vbCrLf & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' WithServerStart and Cycle run a pass on every tick, while the two time modes run only when
    ''' the formatted clock equals TimeToSendData. WorkWithOrders catches errors from its own
    ''' queries and printing; errors raised before its Try, such as reading the database type or
    ''' trimming the group list, come out here.
    ''' </summary>
    Private Sub myTimer_Tick(sender As Object, e As System.EventArgs) Handles myTimer.Elapsed
        Try

            Select Case StartTypeSendData
                Case StartTypes.WithServerStart
                    WorkWithOrders()
                Case StartTypes.Cycle
                    WorkWithOrders()
                Case StartTypes.EveryDayAtExactTime
                    Dim dt As Date = Date.Now
                    ' The timer ticks every second in this mode, so a tick lands in the second of
                    ' TimeToSendData.
                    If dt.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        WorkWithOrders()
                    End If
                Case StartTypes.ExactDateTime
                    Dim dt As Date = Date.Now
                    ' Date and time are matched to the second, so this mode runs once, in the one
                    ' tick that lands in that second, and never again after it passes.
                    If dt.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        WorkWithOrders()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            ' After logging and setting ServerMessage to the error text, the server is stopped
            ' through the base class only, and the state is shown as Stopped.
            Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = Errormsg & vbNewLine & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            Me.ServerActiveState = ServerActiveState.Stopped

        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal: A'B becomes A''B. %
    ''' and _ are left alone, so in LIKE tests they still act as wildcards; Nothing is returned as
    ''' Nothing.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    Private Sub WorkWithOrders()
        ' The timer is stopped for the whole pass. System.Timers.Timer raises Elapsed on pool
        ' threads, so a long pass or an open message box would otherwise let a second pass run
        ' over the same unmarked documents. It is restarted only at the end of a pass that did not
        ' throw, while the server is still started.
        myTimer.Stop()
        ' 0 stops the server below; 1 runs the SQL Server form of each query (getdate(), [names])
        ' and 2 the MySQL form (CURDATE(), backtick names); with any other value no listing query
        ' runs and ds stays an empty DataSet.
        Dim dbType As Integer = GlobalData.WHPro.dbApp.DatabaseType
        Dim ds As New DataSet
        Dim ds1 As New DataSet
        Dim objectFilter As String
        Dim partnerFilter As String
        Dim operation As Integer = 0
        Dim groupFilter As String

        objectFilter = ServerObject
        Dim dr As DataRow
        ' A blank object setting becomes the LIKE pattern %, which matches every object name; any
        ' other value is used as a pattern as given, so it can hold % or _ wildcards.
        If ServerObject = " " Or ServerObject = "" Then
            objectFilter = "%"
        End If
        partnerFilter = ServerPartner

        ' The partner follows the same rule: blank means every company.
        If ServerPartner.ToString = " " Or ServerPartner.ToString = "" Then
            partnerFilter = "%"
        End If

        ' PartnersGroupsIDList holds ids wrapped in and separated by ";". For example ";3;7;"
        ' becomes ",3,7,", then "3,7" once the first and last characters are dropped, giving " and
        ' pg.id in (3,7)". A single space means no group filter; groupFilter then stays " " and only
        ' adds a space to the query.
        groupFilter = PartnersGroupsIDList
        If groupFilter = " " Then
            PartnersGroupsList = " "
        Else

            groupFilter = groupFilter.Replace(";", ",")
            groupFilter = groupFilter.Remove(0, 1)
            groupFilter = groupFilter.Remove(Len(groupFilter) - 1, 1)
            groupFilter = " and pg.id in (" & groupFilter & ")"
        End If

        ' Database type 0 ends the pass before any query: both StopWorking calls run first, so the
        ' timer is not restarted, then the message box waits on this thread until closed.
        If dbType = 0 Then
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            MsgBox(NoSupportServerMsg, MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            GC.Collect()
            Exit Sub
        End If

        ' Working is set only once the database type is accepted; a pass that ends normally sets
        ' Idle, and the catch below leaves the state to StopWorking.
        Me.ServerActiveState = ServerActiveState.Working
        ' The prefix depends on both Culture and DocumentType; the Russian texts for Request and
        ' Order are the same.
        If Culture = "bg" Then


            If DocumentType = JalreTia.MIOperation.Request Then OrderNumString = "Получена заявка №"

            If DocumentType = JalreTia.MIOperation.Order Then OrderNumString = "Получена поръчка №"

            If DocumentType = JalreTia.MIOperation.Sale Then OrderNumString = "Издадена стокова разписка за продажба №"
            If DocumentType = JalreTia.MIOperation.Transfer Then OrderNumString = "Получен трансфер №"

        End If
        If Culture = "en" Then

            If DocumentType = JalreTia.MIOperation.Request Then OrderNumString = "Received request №"

            If DocumentType = JalreTia.MIOperation.Order Then OrderNumString = "Received order №"

            If DocumentType = JalreTia.MIOperation.Sale Then OrderNumString = "Issued sale receipt №"
            If DocumentType = JalreTia.MIOperation.Transfer Then OrderNumString = "Received transfer №"
        End If

        If Culture = "ru" Then

            If DocumentType = JalreTia.MIOperation.Request Then OrderNumString = "Получен клиентский заказ №"

            If DocumentType = JalreTia.MIOperation.Order Then OrderNumString = "Получен клиентский заказ №"

            If DocumentType = JalreTia.MIOperation.Sale Then OrderNumString = "Выдана товарная накладная №"
            If DocumentType = JalreTia.MIOperation.Transfer Then OrderNumString = "Получено перемещение №"

        End If

        If Culture = "ro" Then

            If DocumentType = JalreTia.MIOperation.Request Then OrderNumString = "Primit solicitarea №"

            If DocumentType = JalreTia.MIOperation.Order Then OrderNumString = "Primit comanda №"

            If DocumentType = JalreTia.MIOperation.Sale Then OrderNumString = "Eliberat de vânzare primirea №"
            If DocumentType = JalreTia.MIOperation.Transfer Then OrderNumString = "Primite de transfer №"
        End If

        ' These are OperType values in the operations table, used both by the listing and by the
        ' update that marks documents as handled.
        If DocumentType = JalreTia.MIOperation.Request Then operation = 12
        If DocumentType = JalreTia.MIOperation.Order Then operation = 19
        If DocumentType = JalreTia.MIOperation.Sale Then operation = 2
        If DocumentType = JalreTia.MIOperation.Transfer Then operation = 7


        Dim ReportFileName As String
        ' Relative to the working folder; the full path is built just before printing.
        ReportFileName = "\Documents\PrintDoc.rpt"
        ' Document number of the row being handled; it keys the line queries and the update that
        ' marks the document.
        Dim acct As String = " "

        Try


            ' Transfers are listed by object name only, with no partner or group test; the other
            ' types also filter by partner company and group. Both listings take rows not yet
            ' marked (srcdocid<>1) from the date cut getdate()-30 or CURDATE()-30 on, grouped to
            ' one row per document number and object.
            If operation = 7 Then 'Получено перемещение/Incomming Movement
                If dbType = 1 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name FROM Operations o left join Objects ob on o.ObjectID=ob.ID where o.OperType = 7 and ob.name like '" & EscapeSql(objectFilter.ToString) & "' and date>=getdate()-30 and srcdocid<>1 group by o.Acct,ob.name ")
                End If

                If dbType = 2 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name FROM Operations o left join Objects ob on o.ObjectID=ob.ID where o.OperType = 7 and ob.name like '" & EscapeSql(objectFilter.ToString) & "' and date>=CURDATE()-30 and srcdocid<>1 group by o.Acct,ob.name ")
                End If
            Else 'new Order/Поръчка, заявка, фактура

                If dbType = 1 Then
                    ' Because the LIKE tests sit in the WHERE clause, rows whose partner or object
                    ' has no match in the joined table fail them even with the % pattern and are
                    ' not listed.
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id left join partnersgroups pg on p.groupid=pg.id where o.OperType=" & operation.ToString & " and p.Company like '" & EscapeSql(partnerFilter.ToString) & "' and ob.name like '" & EscapeSql(objectFilter.ToString) & "' " & groupFilter.ToString & " and o.date>=getdate()-30 and o.srcdocid<>1 group by o.Acct,ob.name,p.company")
                End If

                If dbType = 2 Then
                    ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o left join Objects ob on o.ObjectID=ob.ID left join partners p on o.PartnerID=p.id left join partnersgroups pg on p.groupid=pg.id where o.OperType=" & operation.ToString & " and p.Company like '" & EscapeSql(partnerFilter.ToString) & "' and ob.name like '" & EscapeSql(objectFilter.ToString) & "' " & groupFilter.ToString & " and o.date>=CURDATE()-30 and o.srcdocid<>1 group by o.Acct,ob.name,p.company")
                End If
            End If

            ' Column 0 is the document number and column 1 the object name; for non-transfers
            ' column 2, the company, is not read.
            For Each dr In ds.Tables(0).Rows

                acct = dr(0).ToString
                ' For a transfer the object shown in the message comes from the first line of
                ' OperType 8 with the same document number; if no such line exists, Rows(0) throws
                ' and the catch below stops the server.
                If operation = 7 Then

                    If dbType = 1 Then
                        ' Besides the joined goods, group, partner, object and user data, the two
                        ' CROSS JOINs add the registration row with isdefault = -1 and the
                        ' configuration row whose key matches configkey20 to every line; InObject
                        ' carries the configured object name.
                        Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT objects.Name AS [Object], operations.Acct AS [Acct], operations.Date AS [Date],goods.Code AS [Code],goods.Name AS [GoodName],goods.Barcode1 AS [Barcode1],goods.Barcode2 AS [Barcode2],goods.Barcode3 AS [Barcode3],goods.Catalog1 AS [Catalog1],goods.Catalog2 AS [Catalog2],goods.Catalog3 AS [Catalog3],goodsgroups.name AS [GroupName],goods.Measure1 AS [Measure1],goods.Measure2 AS [Measure2],goods.Ratio AS [Ratio],partners.Company AS [PartnerCompany],partners.City AS [PartnerCity],partners.Address AS [PartnerAddress],partners.MOL AS [PartnerMOL],partners.Phone AS [PartnerPhone],users.Name AS [UserName], goods.Measure1 AS Measure1, operations.Qtty AS [Qtty],operations.PriceOut AS [Price], operations.VatOut AS [VAT], (operations.Qtty * operations.PriceOut) AS [Sum], (operations.Qtty * operations.VatOut) AS [VAT1], operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as [MyCompany],Registration.City as [MyCity],Registration.Address as [MyAddress],Registration.MOL  as [MyMol],Registration.Phone as [MyPhone],Registration.Bulstat as [MyBulstat],configuration.value as [PricesWithVat],'" & EscapeSql(ServerObject.ToString) & "' as [InObject] FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & EscapeSql(acct.ToString) & "' AND operations.OperType = 8 and registration.isdefault = -1 and configuration.[key] like 'configkey20' ORDER BY operations.ID")
                    End If
                    If dbType = 2 Then
                        Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT objects.Name AS `Object`, operations.Acct AS `Acct`, operations.Date AS `Date`,goods.Code AS `Code`,goods.Name AS `GoodName`,goods.Barcode1 AS `Barcode1`,goods.Barcode2 AS `Barcode2`,goods.Barcode3 AS `Barcode3`,goods.Catalog1 AS `Catalog1`,goods.Catalog2 AS `Catalog2`,goods.Catalog3 AS `Catalog3`,goodsgroups.name AS `GroupName`,goods.Measure1 AS `Measure1`,goods.Measure2 AS `Measure2`,goods.Ratio AS `Ratio`,partners.Company AS `PartnerCompany`,partners.City AS `PartnerCity`,partners.Address AS `PartnerAddress`,partners.MOL AS `PartnerMOL`,partners.Phone AS `PartnerPhone`,users.Name AS `UserName`, goods.Measure1 AS Measure1, operations.Qtty AS `Qtty`,operations.PriceOut AS `Price`, operations.VatOut AS `VAT`, (operations.Qtty * operations.PriceOut) AS `Sum`, (operations.Qtty * operations.VatOut) AS `VAT1`, operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as `MyCompany`,Registration.City as `MyCity`,Registration.Address as `MyAddress`,Registration.MOL  as `MyMol`,Registration.Phone as `MyPhone`,Registration.Bulstat as `MyBulstat`,configuration.value as `PricesWithVat`,'" & EscapeSql(ServerObject.ToString) & "' as `InObject` FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & EscapeSql(acct.ToString) & "' AND operations.OperType = 8 and registration.isdefault = -1 and configuration.`key` like 'configkey20' ORDER BY operations.ID")
                    End If


                    ' MsgBox holds this thread until closed, so the pass, and with it the marking
                    ' of this document, waits for the user.
                    If BoolOption0 = True Then MsgBox(OrderNumString & dr(0).ToString & FromString & Me.ds1.Tables(0).Rows(0).Item(0).ToString, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Telbebex Warehouse Pro Received orders")
                    ' Each document overwrites ServerMessage, so after a pass with several
                    ' documents it shows only the last one.
                    If BoolOption1 = True Then Me.ServerMessage = OrderNumString & dr(0).ToString & FromString & Me.ds1.Tables(0).Rows(0).Item(0).ToString
                Else

                    ' Example with Culture en, DocumentType Order, and a row of number 105 and
                    ' object Store 1: the text is "Received order №105 from Store 1".
                    If BoolOption0 = True Then MsgBox(OrderNumString & dr(0).ToString & FromString & dr(1).ToString, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Telbebex Warehouse Pro Received orders")
                    If BoolOption1 = True Then Me.ServerMessage = OrderNumString & dr(0).ToString & FromString & dr(1).ToString
                End If
                ' For transfers ds1 already holds the type-8 lines loaded for the message, so
                ' printing reuses them; other types reload ds1 below with the lines of their own
                ' OperType.
                If BoolOption2 = True Then
                    If Not (operation = 7) Then

                        If dbType = 1 Then
                            ' Same column aliases as the transfer query with GoodName2 added and
                            ' InObject set to the literal '1'; both feed the one PrintDoc.rpt
                            ' template.
                            Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS [Acct], operations.Date AS [Date],goods.Code AS [Code],goods.Name AS [GoodName],goods.Name2 AS [GoodName2],goods.Barcode1 AS [Barcode1],goods.Barcode2 AS [Barcode2],goods.Barcode3 AS [Barcode3],goods.Catalog1 AS [Catalog1],goods.Catalog2 AS [Catalog2],goods.Catalog3 AS [Catalog3],goodsgroups.name AS [GroupName],goods.Measure1 AS [Measure1],goods.Measure2 AS [Measure2],goods.Ratio AS [Ratio],partners.Company AS [PartnerCompany],partners.City AS [PartnerCity],partners.Address AS [PartnerAddress],partners.MOL AS [PartnerMOL],partners.Phone AS [PartnerPhone],objects.Name AS [Object], users.Name AS [UserName], goods.Measure1 AS Measure1, operations.Qtty AS [Qtty],operations.PriceOut AS [Price],  operations.VatOut AS [VAT], (operations.Qtty * operations.PriceOut) AS [Sum], (operations.Qtty * operations.VatOut) AS [VAT1], operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as [MyCompany],Registration.City as [MyCity],Registration.Address as [MyAddress],Registration.MOL  as [MyMol],Registration.Phone as [MyPhone],Registration.Bulstat as [MyBulstat],configuration.value as [PricesWithVat],'1' as [InObject] FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & EscapeSql(acct.ToString) & "' AND operations.OperType = " & operation.ToString & " and registration.isdefault = -1 and configuration.[key] like 'configkey20' ORDER BY operations.id")
                        End If

                        If dbType = 2 Then
                            Me.ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS `Acct`, operations.Date AS `Date`,goods.Code AS `Code`,goods.Name AS `GoodName`,goods.Name2 AS `GoodName2`,goods.Barcode1 AS `Barcode1`,goods.Barcode2 AS `Barcode2`,goods.Barcode3 AS `Barcode3`,goods.Catalog1 AS `Catalog1`,goods.Catalog2 AS `Catalog2`,goods.Catalog3 AS `Catalog3`,goodsgroups.name AS `GroupName`,goods.Measure1 AS `Measure1`,goods.Measure2 AS `Measure2`,goods.Ratio AS `Ratio`,partners.Company AS `PartnerCompany`,partners.City AS `PartnerCity`,partners.Address AS `PartnerAddress`,partners.MOL AS `PartnerMOL`,partners.Phone AS `PartnerPhone`,objects.Name AS `Object`, users.Name AS `UserName`, goods.Measure1 AS `Measure1`, operations.Qtty AS `Qtty`,operations.PriceOut AS `Price`,  operations.VatOut AS `VAT`, (operations.Qtty * operations.PriceOut) AS `Sum`, (operations.Qtty * operations.VatOut) AS `VAT1`, operations.Note, operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO,Registration.Company as `MyCompany`,Registration.City as `MyCity`,Registration.Address as `MyAddress`,Registration.MOL  as `MyMol`,Registration.Phone as `MyPhone`,Registration.Bulstat as `MyBulstat`,configuration.value as `PricesWithVat`,'1' as `InObject` FROM (((((((operations  LEFT JOIN goods ON operations.GoodID=goods.ID) LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID) LEFT JOIN partners ON operations.PartnerID=partners.ID) LEFT JOIN objects ON operations.ObjectID=objects.ID) LEFT JOIN users ON operations.OperatorID=users.ID) CROSS JOIN Registration) CROSS JOIN Configuration) LEFT JOIN operationtype ON operations.OperType = operationtype.ID WHERE operations.PartnerID <> 0 AND operations.acct = '" & EscapeSql(acct.ToString) & "' AND operations.OperType = " & operation.ToString & " and registration.isdefault = -1 and configuration.`key` like 'configkey20' ORDER BY operations.id")

                        End If

                    End If

                    Dim vals() As String = OptionList.Split(";")
                    ' The report is read from the process working directory, which the host sets
                    ' to its install folder, where CheckForCrystalDocuments writes it.
                    Dim fileName As String = System.Environment.CurrentDirectory & ReportFileName
                    Dim report As New ReportDocument
                    ' The last split piece is skipped, so OptionList is read as names each ending
                    ' in ';': "P1;P2;" splits into P1, P2 and an empty piece, and prints on P1 and
                    ' P2. An empty OptionList gives one piece and prints nothing.
                    For i = 0 To vals.Length - 2
                        ' The template is loaded again and given the same rows for each printer,
                        ' so every copy starts from a fresh load rather than the state left by the
                        ' previous printer.
                        report.Load(fileName)
                        report.SetDataSource(Me.ds1.Tables(0))
                        report.PrintOptions.PrinterName = vals.GetValue(i).ToString
                        Dim printController As PrintOutputController
                        Dim printOptions As PrintReportOptions
                        printController = New PrintOutputControllerClass
                        ' PrintReport goes through the controller of the report client document
                        ' behind the loaded report, with the printer taken from printOptions.
                        printController = report.ReportClientDocument.PrintOutputController
                        printOptions = New PrintReportOptionsClass
                        printOptions.PrinterName = vals.GetValue(i).ToString
                        printController.PrintReport(printOptions)
                    Next
                    ' The document's report is released once it is printed on every printer.
                    report.Close()
                    report.Dispose()
                End If

                ' Setting SrcDocID to 1 keeps this document out of the next listing, which selects
                ' only srcdocid<>1. It runs after the message and the printing, so if either
                ' throws, the document stays unmarked. It is then reported again on a later run,
                ' while it is still within the 30-day window. The partner pattern gets a trailing
                ' % added, so "ABC" also marks rows of "ABC Ltd", and "%" becomes "%%", which
                ' matches every partner. Transfers are listed whatever their partner, so they are
                ' marked whatever it is too.
                If dbType = 1 Then
                    ' No object or group test is used when marking, so every unmarked row with
                    ' this document number and OperType whose company matches is marked, whatever
                    ' its object.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.SrcDocID=1 from operations left join partners on operations.partnerid=partners.id where operations.Opertype=" & operation.ToString & " and partners.company like '" & EscapeSql(If(operation = 7, "%", partnerFilter.ToString)) & "%' and operations.srcdocid<>1 and operations.acct like '" & EscapeSql(acct.ToString) & "'")
                End If
                If dbType = 2 Then
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations,partners set operations.SrcDocID=1 where operations.partnerid=partners.id and operations.Opertype=" & operation.ToString & " and partners.company like '" & EscapeSql(If(operation = 7, "%", partnerFilter.ToString)) & "%' and operations.srcdocid<>1 and operations.acct like '" & EscapeSql(acct.ToString) & "'")
                End If
            Next
            If Me.Started Then myTimer.Start()

            Me.ServerActiveState = ServerActiveState.Idle
            GC.Collect()

        Catch ex As Exception
            ' An error in any query, message or print ends the pass; StopWorking clears Started
            ' and stops the timer, so nothing restarts it, and the current and later documents
            ' stay unmarked until the server is started again.
            Logger.RegisterMessage(Me, ex.Message)
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            GC.Collect()
        End Try
    End Sub


    ''' <summary>
    ''' Start server
    ''' </summary>
    Public Overrides Sub StartWorking()
        ' The base start and the encoding lookup run on every call, even when the server is
        ' already started; only the block below is guarded by Started.
        MyBase.StartWorking()
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try


            ' A second StartWorking while Started is True neither resets the interval nor starts
            ' another pass.
            If Me.Started = False Then
                Me.Started = True
                GlobalData.WHProInit(True)
                If StartTypeSendData = StartTypes.Cycle Then
                    ' SendDataInterval is in minutes; 5 gives 300000 ms. All other modes tick
                    ' every second, and the Elapsed handler decides whether to run.
                    myTimer.Interval = SendDataInterval * 60000
                Else
                    myTimer.Interval = 1000
                End If
                myTimer.Enabled = True
                myTimer.Start()
                Logger.RegisterMessage(Me, "Started")
                ' In WithServerStart mode the pass runs at once on the calling thread; its end
                ' restarts the timer because Started is still True, and StopWorking right after
                ' clears Started and stops it again, so documents are handled once per start.
                Select Case StartTypeSendData
                    Case StartTypes.WithServerStart
                        WorkWithOrders()
                        StopWorking()
                    Case Else
                        ' Other modes wait for timer ticks, with the server shown as Idle
                        ' meanwhile.
                        Me.ServerActiveState = ServerActiveState.Idle
                End Select
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stop server
    ''' </summary>
    Public Overrides Sub StopWorking()

        Try
            ' The Started check makes repeated stops harmless: WorkWithOrders and the
            ' WithServerStart path both call this, and only the first call logs and sets Stopped.
            If Me.Started = True Then
                Me.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
