' Runs as a DeviceServer that scans recent order or request documents in the WarehousePro database
' and turns each one into a transfer from the server's own object to the object that placed it.
' StartWorking prepares the report templates and then either runs one pass at once or arms a
' timer. The timer's Elapsed handler uses StartTypeSendData to decide when WorkWithOrders runs.
' WorkWithOrders stops the timer for the whole pass, then builds and saves each transfer and can
' print it through a Crystal report. It prefixes the source document's note with "Marked" so later
' passes skip that document. StopWorking and every error path use the shared Started flag and the
' timer to end the cycle.
Imports JalreTia
Imports System.Text
Imports System.Timers
Imports Telbebex.Common
Imports System.IO
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Windows.Forms
Imports System.Threading

Imports JalreTia.Common
Imports JalreTia.Managers
Imports JalreTia.Operations
Imports JalreTia.DatabaseAccess.WarehousePro

''' <summary>
''' The constructor fixes the settings flags, translated labels and per-culture message strings; the
''' timer and the fields below carry all later state.
''' </summary>
Public Class WarehouseProAutomaticTransfers
    Inherits DeviceServer
    ''' <summary>
    ''' ToString returns this name, and the constructor passes ToString() as the key into
    ''' GlobalTranslateManager, so changing this name changes which translation entry gets edited.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Automatic Transfers"
    ''' <summary>
    ''' This field is shared by every instance, and StartWorking reassigns it from
    ''' GlobalData.EncodingDictionary on each call.
    ''' </summary>
    Private Shared defString As Encoding
    Dim OrderNumString As String = ""
    Dim FromString As String = ""
    ''' <summary>
    ''' WithEvents lets myTimer_Tick handle Elapsed. StartWorking sets the interval by start type,
    ''' and WorkWithOrders stops the timer for the length of a pass and restarts it afterwards.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    Private ds As New DataSet
    Private ds1 As New DataSet
    ''' <summary>
    ''' Holds BG, EN, RU or RO as set by the constructor, or stays empty for any other UI language;
    ''' WorkWithOrders uses it to pick StrOpertype and the report template.
    ''' </summary>
    Private Culture As String = ""
    Private NoSupportServerMsg As String = ""
    Private NoSupportMethod As String = ""
    Private Errormsg As String = ""
    ''' <summary>
    ''' Set at the start of each pass from Culture and DocumentType, and written into every
    ''' transfer's note.
    ''' </summary>
    Private StrOpertype As String = ""
    Private AutomaticTransferMsg As String = ""
    Private NewTransferStr As String = ""
    Private ToObjectStr As String = ""

    ''' <summary>
    ''' Sets each DeviceServer settings flag to true or false and relabels two translation keys. It
    ''' fills the message strings for the current UI language. It declares Order and Request as the
    ''' document types, FILE as the only interface and BACKUP as the only file type.
    ''' </summary>
    Public Sub New()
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
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = True
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = False
        _StringOption2 = False
        _SendDataInterval = False
        _GetDataInterval = True
        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = True
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False
        LicenseRequired = True

        ' Each key is removed before it is added again, so Add replaces a label that may already
        ' exist. AlternativeUnload is shown as an automatic-print option, which matches
        ' WorkWithOrders, where it gates printing and the stock check.
        GlobalData.GlobalTranslateManager.Item(ToString()).en.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString()).en.Add("AlternativeUnload", "Automatic print")
        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Add("AlternativeUnload", "Автоматическая печать")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Add("AlternativeUnload", "Автоматичен печат")
        GlobalData.GlobalTranslateManager.Item(ToString()).ro.Remove("AlternativeUnload")
        GlobalData.GlobalTranslateManager.Item(ToString()).ro.Add("AlternativeUnload", "Imprimarea automată")
        ' Only the RU and BG tables get a Request label here; the EN and RO tables keep whatever
        ' the translation manager already holds.
        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Remove("Request")
        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Add("Request", "Заказ поставщику")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Remove("Request")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Add("Request", "Заявка")

        ' CurrentUICulture.Parent of a specific culture such as bg-BG is the neutral culture bg,
        ' so these tests match by language alone. If none of the four languages matches, every
        ' message string stays empty and so does Culture.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Me.OrderNumString = "Получена заявка №"
            Me.FromString = " от "
            Me.Culture = "BG"
            Me.NoSupportServerMsg = "Тази функция работи само с бази данни тип MSDE,MS SQL Server и MySQL Server"
            Me.NoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. Приложението не работи с партиди!"
            Me.Errormsg = "Възникнала е грешка, описание на грешката:"
            Me.AutomaticTransferMsg = "Автоматичен трансфер по "
            Me.NewTransferStr = "Издаден нов трансфер "
            Me.ToObjectStr = " към обект: "
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Me.OrderNumString = "Received order №"
            Me.FromString = " from "
            Me.Culture = "EN"
            Me.NoSupportServerMsg = "This function work only with database type MSDE,MS SQL Server and MySql Server"
            Me.NoSupportMethod = "За текущата база от данни има избран метод за работа с партиди. Приложението не работи с партиди!"
            Me.Errormsg = "An error has occurred, a description of the error:"
            Me.AutomaticTransferMsg = "Automatic transfer "
            Me.NewTransferStr = "Released a new transfer "
            Me.ToObjectStr = " to object: "
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Me.OrderNumString = "Получен клиентский заказ №"
            Me.FromString = " от "
            Me.Culture = "RU"
            Me.NoSupportServerMsg = "Эта функция работает только с базами данных  MSDE,MS SQL Server и MySQL Server"
            Me.NoSupportMethod = "Для текущей базы данных выбран метод работы с партиями. Модуль не работает с партиями!"
            Me.Errormsg = "Произошла ошибка, описание ошибки:"
            Me.AutomaticTransferMsg = "Автоматическое перемещение по "
            Me.NewTransferStr = "Выполнено новое перемещение "
            Me.ToObjectStr = " на объект: "
        End If

        ' Romanian texts; WorkWithOrders later gives RO the English report template and the
        ' English operation words.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Me.FromString = " de la "
            Me.Culture = "RO"
            Me.NoSupportServerMsg = "Această lucrare funcție numai cu tipul de bază de date MSDE, MS SQL Server si MySQL server"
            Me.NoSupportMethod = "Baza de date curentă este selectată metoda de lucru cu părțile.Modulul nu a conlucra cu părțile!"
            Me.Errormsg = "O eroare a avut loc, o descriere a erorii:"
            Me.AutomaticTransferMsg = "Automată circulație "
            Me.NewTransferStr = "Realizat un nou transfer "
            Me.ToObjectStr = " de opoziție: "
        End If

        ' DocumentType is one of these two values and decides which operation type WorkWithOrders
        ' scans: Request maps to 12 and Order maps to 19.
        Me.DocumentTypes = New List(Of MIOperation)() From {MIOperation.Order, MIOperation.Request}
        Me.SupportedInterfaces = New List(Of Interfaces)() From {JalreTia.Interfaces.FILE}
        MyBase.SetCulture()

        ' WHProInit(True) is called here and again in StartWorking, before any pass reads
        ' GlobalData.WHPro.
        GlobalData.WHProInit(True)

        ' AssemblyName.ToString returns the full display name, which holds the name, version,
        ' culture and public key token.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        Me.FileTypes = New List(Of JalreTia.FileTypes)() From {JalreTia.FileTypes.BACKUP}
    End Sub

    ''' <summary>
    ''' Runs on every Elapsed event. In Cycle mode every tick runs a pass. The exact-time modes rely
    ''' on the one-second interval set in StartWorking and compare formatted strings to the second.
    ''' For example, a TimeToSendData of 14:30:00 fires only on the tick whose Date.Now also formats
    ''' as 14:30:00, and ExactDateTime also needs the date to match.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case Me.StartTypeSendData
                Case StartTypes.Cycle
                    WorkWithOrders()
                Case StartTypes.EveryDayAtExactTime
                    If Date.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        WorkWithOrders()
                    End If
                Case StartTypes.ExactDateTime
                    If Date.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        WorkWithOrders()
                    End If
            End Select
            GC.Collect()
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = "Error:" & vbNewLine & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = ServerActiveState.Stopped
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Writes the three embedded Crystal report templates into a Documents folder under the current
    ''' directory, but only for files that are missing, so a template already on disk is kept. Any
    ''' IO error is swallowed here and shows up only when ReportDocument.Load later fails to open
    ''' the file.
    ''' </summary>
    Private Sub CopyFilesToDocuments()
        Try
            If System.IO.Directory.Exists(Environment.CurrentDirectory & "\Documents") = False Then
                System.IO.Directory.CreateDirectory(Environment.CurrentDirectory & "\Documents")
            End If
            If System.IO.File.Exists(Environment.CurrentDirectory & "\Documents\" & "PrintDocBG.rpt") = False Then
                Dim fileByteArray() As Byte = My.Resources.RptPrintDocBG
                System.IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocBG.rpt", fileByteArray)
            End If
            If System.IO.File.Exists(Environment.CurrentDirectory & "\Documents\" & "PrintDocEN.rpt") = False Then
                Dim fileByteArray() As Byte = My.Resources.RptPrintDocEN
                System.IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocEN.rpt", fileByteArray)
            End If
            If System.IO.File.Exists(Environment.CurrentDirectory & "\Documents\" & "PrintDocRU.rpt") = False Then
                Dim fileByteArray() As Byte = My.Resources.RptPrintDocRU
                System.IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Documents\PrintDocRU.rpt", fileByteArray)
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a single-quoted SQL literal; for example,
    ''' O'Hara becomes O''Hara, and Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Performs one pass. It checks the database setup and lists the unmarked documents of the
    ''' chosen type from the last 30 days. For each document it builds a transfer of the lines from
    ''' ServerObject to the ordering object, saves it, may print it, and then marks the document.
    ''' The timer calls it, and StartWorking calls it once in WithServerStart mode.
    ''' </summary>
    Private Sub WorkWithOrders()
        Try
            ' Stopping the timer first keeps ticks from starting more work while this pass runs;
            ' the timer is restarted only on the success path further down.
            myTimer.Stop()
            ' StrOpertype is localized per Culture, and RO uses the English words; an unmatched
            ' culture keeps the value from the previous pass, which starts out empty.
            If Me.Culture = "BG" Then
                If Me.DocumentType = MIOperation.Request Then
                    StrOpertype = " заявка "
                End If
                If Me.DocumentType = MIOperation.Order Then
                    StrOpertype = " поръчка "
                End If
            End If

            If Me.Culture = "EN" Then
                If Me.DocumentType = MIOperation.Request Then
                    StrOpertype = " request "
                End If
                If Me.DocumentType = MIOperation.Order Then
                    StrOpertype = " order "
                End If
            End If

            If Me.Culture = "RU" Then
                If Me.DocumentType = MIOperation.Request Then
                    StrOpertype = " заказ поставщику "
                End If
                If Me.DocumentType = MIOperation.Order Then
                    StrOpertype = " клиентский заказ "
                End If
            End If

            If Me.Culture = "RO" Then
                If Me.DocumentType = MIOperation.Request Then
                    StrOpertype = " request "
                End If
                If Me.DocumentType = MIOperation.Order Then
                    StrOpertype = " order "
                End If
            End If

            ServerActiveState = ServerActiveState.Working
            ' typ picks the SQL dialect for every query below: 1 gets T-SQL syntax (getdate,
            ' ISNULL, bracketed names) and 2 gets MySQL syntax (CURDATE, IFNULL, backticks). A typ
            ' of 0 is refused. Any other value runs no query, so DtListOrders has no tables and
            ' Tables(0) throws into the catch.
            Dim typ As Integer = GlobalData.WHPro.dbApp.DatabaseType
            Dim WorkMethod As Integer = GlobalData.WHPro.Config.WorkMethod
            ' A WorkMethod above 1 gets a message box, and the server stops before anything is
            ' read.
            If WorkMethod > 1 Then
                MsgBox(Me.NoSupportMethod, MsgBoxStyle.Information)
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                GC.Collect()
                Exit Sub
            End If
            If (typ = 0) Then
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                MsgBox(Me.NoSupportServerMsg, MsgBoxStyle.Information)
                GC.Collect()
                Exit Sub
            End If

            Dim DtListOrders As New DataSet
            Dim DtListOrdersDoc As New DataSet
            ' operationType stays 0 when DocumentType is neither Request nor Order, and the
            ' queries then filter on OperType 0.
            Dim operationType As Integer = 0
            Dim RPTdoc As String = ""
            If Me.DocumentType = MIOperation.Request Then
                operationType = 12
            End If
            If Me.DocumentType = MIOperation.Order Then
                operationType = 19
            End If
            ' RPTdoc is relative to the current directory, where CopyFilesToDocuments writes the
            ' templates. RO reuses the English template, and an unmatched culture leaves the path
            ' empty.
            If Me.Culture = "BG" Then
                RPTdoc = "\Documents\PrintDocBG.rpt"
            End If
            If Me.Culture = "EN" Then
                RPTdoc = "\Documents\PrintDocEN.rpt"
            End If
            If Me.Culture = "RU" Then
                RPTdoc = "\Documents\PrintDocRU.rpt"
            End If
            If Me.Culture = "RO" Then
                RPTdoc = "\Documents\PrintDocEN.rpt"
            End If

            ' Carries the current document number from the listing into the transfer note and into
            ' the final mark update.
            Dim Acct As String = " "
            Try
                ' Lists documents of the chosen type that have a partner, are dated within the
                ' last 30 days and have no Marked in their note. The GROUP BY collapses their
                ' lines into one row per object and document number, with the object name and the
                ' partner company.
                If (typ = 1) Then
                    DtListOrders = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o " & _
                    "left join Objects ob on o.ObjectID=ob.ID " & _
                    "left join partners p on o.PartnerID=p.id " & _
                    "where o.partnerid<>0 " & _
                    "and o.OperType=" & operationType.ToString & " and o.date>=getdate()-30 and o.note not like '%Marked%' group by o.objectid,o.Acct,ob.name,p.company")
                End If
                If (typ = 2) Then
                    DtListOrders = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT o.Acct,ob.name,p.company FROM Operations o " & _
                                            "left join Objects ob on o.ObjectID=ob.ID " & _
                                            "left join partners p on o.PartnerID=p.id " & _
                                            "where o.partnerid<>0 " & _
                                            "and o.OperType=" & operationType.ToString & " and o.date>=CURDATE() - INTERVAL 30 DAY and o.note not like '%Marked%' group by o.objectid,o.Acct,ob.name,p.company")

                End If

                ' Each row is one document to convert. A failure in any row jumps to the catch,
                ' which stops the server, so the documents after it wait for the next start.
                For Each dr As DataRow In DtListOrders.Tables(0).Rows
                    Acct = dr(0).ToString
                    Dim dsw As New DataSet
                    ' Reads every line of the document in id order: good, quantity, partner and
                    ' ordering object. Column 4 holds the summed qtty*sign of that good over all
                    ' operations at objects whose name is LIKE ServerObject, or 0 when there are
                    ' none.
                    If (typ = 1) Then
                        dsw = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.goodid AS [GoodId], " _
                            & "operations.Qtty AS [Qtty]," _
                            & "partners.Company AS [PartnerCompany]," _
                            & "objects.Name AS [Object]," _
                            & "ISNULL((select sum(o.qtty*o.sign) from operations o left join objects ob on o.objectid=ob.id where o.goodid=operations.goodid and ob.name like '" & SqlText(Me.ServerObject.ToString) & "'),0) as [Nali4novobekta]" _
                            & " FROM ((operations " _
                            & "LEFT JOIN goods ON operations.GoodID=goods.ID) " _
                            & "LEFT JOIN partners ON operations.PartnerID=partners.ID) " _
                            & "LEFT JOIN objects ON operations.ObjectID=objects.ID  WHERE " _
                            & "operations.PartnerID <> 0 AND operations.acct = '" & SqlText(dr(0).ToString) & "' AND " _
                            & "operations.OperType = " & operationType.ToString & "  ORDER BY operations.id")
                    End If
                    If (typ = 2) Then
                        dsw = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.goodid AS `GoodID`, " _
                            & "operations.Qtty AS `Qtty`," _
                            & "partners.Company AS `PartnerCompany`," _
                            & "objects.Name AS `Object`," _
                            & "IFNULL((select sum(o.qtty*o.sign) from operations o left join objects ob on o.objectid=ob.id where o.goodid=operations.goodid and ob.name like '" & SqlText(Me.ServerObject.ToString) & "'),0) as `Nali4novobekta`" _
                            & " FROM ((operations " _
                            & "LEFT JOIN goods ON operations.GoodID=goods.ID) " _
                            & "LEFT JOIN partners ON operations.PartnerID=partners.ID) " _
                            & "LEFT JOIN objects ON operations.ObjectID=objects.ID  WHERE " _
                            & "operations.PartnerID <> 0 AND operations.acct = '" & SqlText(dr(0).ToString) & "' AND " _
                            & "operations.OperType = " & operationType.ToString & "  ORDER BY operations.id")
                    End If

                    ' The transfer's source is the server's own object and its destination is the
                    ' object that placed the document.
                    Dim Transfer As New TransferOperation(GlobalData.WHPro)
                    ' Column 3 of the first line gives the ordering object's name. A document with
                    ' no lines throws here and ends the pass through the catch.
                    Dim Objname As String = dsw.Tables(0).Rows(0).Item(3).ToString
                    ' Find moves the current object of WHPro.Objects, which Objects.Object reads
                    ' back. When the name is not found, Find(1) is used instead.
                    If GlobalData.WHPro.Objects.Find(Objname) = Telbebex.Nomenclatures.INomenclature.SearchResultsType.NotFound Then
                        GlobalData.WHPro.Objects.Find(1)
                    End If
                    Dim ObjTo As TObject = GlobalData.WHPro.Objects.Object
                    ' The same lookup and Find(1) fallback gives the source object from
                    ' ServerObject. When both lookups fall back, source and destination have the
                    ' same name, and the check below skips the document.
                    If GlobalData.WHPro.Objects.Find(ServerObject) = Telbebex.Nomenclatures.INomenclature.SearchResultsType.NotFound Then
                        GlobalData.WHPro.Objects.Find(1)
                    End If
                    Dim ObjFrom As TObject = GlobalData.WHPro.Objects.Object
                    Transfer.Init(ObjFrom, ObjTo)
                    Dim counterT As Integer = 0
                    ' When the ordering site is the central site there is nothing to move: the
                    ' document is skipped, unmarked, and the scan goes on with the next one.
                    If ObjFrom.Name = ObjTo.Name Then
                        GoTo skop
                    End If
                    For Each dr1 As DataRow In dsw.Tables(0).Rows
                        ' With AlternativeUnload on, a line is added only when the stock at the
                        ' server's object is strictly greater than the ordered quantity: ordered 5
                        ' with stock 7 is added, but with stock 5 it is not. With it off, every
                        ' line is added whatever the stock.
                        If AlternativeUnload Then

                            If dr1(4) > dr1(1) Then
                                Transfer.AddByID(dr1(0), dr1(1))
                                counterT = counterT + 1
                            End If
                        Else
                            Transfer.AddByID(dr1(0), dr1(1))
                            counterT = counterT + 1
                        End If
                    Next

                    ' counterT counts the lines added, so it stays zero when the stock check
                    ' skipped every line: nothing is saved and the order stays unmarked.
                    If counterT = 0 Then ' 0 reda 
                        GoTo skop
                    End If
                    ' With EN, an Order and document number 1052, the note becomes "Automatic
                    ' transfer " + " " + " order " + "1052".
                    Transfer.Note = Me.AutomaticTransferMsg & " " & Me.StrOpertype & Acct.ToString
                    ' DocNumber is read after Save, both for the status message and to look up the
                    ' saved lines for printing.
                    Transfer.Save()

                    ' In English this reads, for example, "Released a new transfer 77 to object:
                    ' Shop 2".
                    Me.ServerMessage = Me.NewTransferStr & Transfer.DocNumber.ToString & Me.ToObjectStr & Objname.ToString

                    ' Printing happens only with AlternativeUnload on. The query re-reads the
                    ' saved transfer's lines by DocNumber with OperType 8. It adds goods, group,
                    ' partner, object, user and operation-type names, the Registration row with
                    ' isdefault -1, the configkey20 Configuration value as PricesWithVat, and the
                    ' destination name as InObject.
                    If Me.AlternativeUnload Then
                        If typ = 1 Then
                            ' Registration and Configuration are cross joined and then filtered,
                            ' so each line appears once for each matching row of each table.
                            DtListOrdersDoc = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS [Acct], " _
                      & "operations.Date AS [Date]," _
                      & "goods.Code AS [Code]," _
                      & "goods.Name AS [GoodName]," _
                      & "goods.Name2 AS [GoodName2]," _
                      & "goods.Barcode1 AS [Barcode1]," _
                      & "goods.Barcode2 AS [Barcode2]," _
                      & "goods.Barcode3 AS [Barcode3]," _
                      & "goods.Catalog1 AS [Catalog1]," _
                      & "goods.Catalog2 AS [Catalog2]," _
                      & "goods.Catalog3 AS [Catalog3]," _
                      & "goodsgroups.name AS [GroupName]," _
                      & "goods.Measure1 AS [Measure1]," _
                      & "goods.Measure2 AS [Measure2]," _
                      & "goods.Ratio AS [Ratio]," _
                      & "partners.Company AS [PartnerCompany]," _
                      & "partners.City AS [PartnerCity]," _
                      & "partners.Address AS [PartnerAddress]," _
                      & "partners.MOL AS [PartnerMOL]," _
                      & "partners.Phone AS [PartnerPhone]," _
                      & "objects.Name AS [Object], " _
                      & "users.Name AS [UserName], " _
                      & "goods.Measure1 AS Measure1, " _
                      & "operations.Qtty AS [Qtty]," _
                      & "operations.PriceOut AS [Price], " _
                      & " operations.VatOut AS [VAT], " _
                      & "(operations.Qtty * operations.PriceOut) AS [Sum], " _
                      & "(operations.Qtty * operations.VatOut) AS [VAT1], " _
                      & "operations.Note, " _
                      & "operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO," _
                      & "Registration.Company as [MyCompany]," _
                      & "Registration.City as [MyCity]," _
                      & "Registration.Address as [MyAddress]," _
                      & "Registration.MOL  as [MyMol]," _
                      & "Registration.Phone as [MyPhone]," _
                      & "Registration.Bulstat as [MyBulstat]," _
                      & "configuration.value as [PricesWithVat]," _
                      & "'" & SqlText(Objname.ToString) & "' as [InObject]" _
                      & " FROM (((((((operations " _
                      & " LEFT JOIN goods ON operations.GoodID=goods.ID)" _
                      & " LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID)" _
                      & " LEFT JOIN partners ON operations.PartnerID=partners.ID)" _
                      & " LEFT JOIN objects ON operations.ObjectID=objects.ID)" _
                      & " LEFT JOIN users ON operations.OperatorID=users.ID)" _
                      & " CROSS JOIN Registration)" _
                      & " CROSS JOIN Configuration)" _
                      & " LEFT JOIN operationtype ON operations.OperType = operationtype.ID" _
                      & " WHERE operations.PartnerID <> 0 AND operations.acct = '" & Transfer.DocNumber.ToString & "' AND" _
                      & " operations.OperType = 8 and registration.isdefault = -1" _
                      & " and configuration.[key] like 'configkey20'" _
                      & " ORDER BY operations.id")
                        End If
                        ' The same query in MySQL syntax, with backticks around the aliases and
                        ' around the key column.
                        If typ = 2 Then
                            DtListOrdersDoc = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT operations.Acct AS `Acct`, " _
                                        & "operations.Date AS `Date`," _
                                        & "goods.Code AS `Code`," _
                                        & "goods.Name AS `GoodName`," _
                                        & "goods.Name2 AS `GoodName2`," _
                                        & "goods.Barcode1 AS `Barcode1`," _
                                        & "goods.Barcode2 AS `Barcode2`," _
                                        & "goods.Barcode3 AS `Barcode3`," _
                                        & "goods.Catalog1 AS `Catalog1`," _
                                        & "goods.Catalog2 AS `Catalog2`," _
                                        & "goods.Catalog3 AS `Catalog3`," _
                                        & "goodsgroups.name AS `GroupName`," _
                                        & "goods.Measure1 AS `Measure1`," _
                                        & "goods.Measure2 AS `Measure2`," _
                                        & "goods.Ratio AS `Ratio`," _
                                        & "partners.Company AS `PartnerCompany`," _
                                        & "partners.City AS `PartnerCity`," _
                                        & "partners.Address AS `PartnerAddress`," _
                                        & "partners.MOL AS `PartnerMOL`," _
                                        & "partners.Phone AS `PartnerPhone`," _
                                        & "objects.Name AS `Object`, " _
                                        & "users.Name AS `UserName`, " _
                                        & "goods.Measure1 AS `Measure1`, " _
                                        & "operations.Qtty AS `Qtty`," _
                                        & "operations.PriceOut AS `Price`, " _
                                        & " operations.VatOut AS `VAT`, " _
                                        & "(operations.Qtty * operations.PriceOut) AS `Sum`, " _
                                        & "(operations.Qtty * operations.VatOut) AS `VAT1`, " _
                                        & "operations.Note, " _
                                        & "operationtype.BG,operationtype.RU,operationtype.EN,operationtype.RO," _
                                        & "Registration.Company as `MyCompany`," _
                                        & "Registration.City as `MyCity`," _
                                        & "Registration.Address as `MyAddress`," _
                                        & "Registration.MOL  as `MyMol`," _
                                        & "Registration.Phone as `MyPhone`," _
                                        & "Registration.Bulstat as `MyBulstat`," _
                                        & "configuration.value as `PricesWithVat`," _
                                        & "'" & SqlText(Objname.ToString) & "' as `InObject`" _
                                        & " FROM (((((((operations " _
                                        & " LEFT JOIN goods ON operations.GoodID=goods.ID)" _
                                        & " LEFT JOIN goodsgroups ON ABS(goods.GroupID) = goodsgroups.ID)" _
                                        & " LEFT JOIN partners ON operations.PartnerID=partners.ID)" _
                                        & " LEFT JOIN objects ON operations.ObjectID=objects.ID)" _
                                        & " LEFT JOIN users ON operations.OperatorID=users.ID)" _
                                        & " CROSS JOIN Registration)" _
                                        & " CROSS JOIN Configuration)" _
                                        & " LEFT JOIN operationtype ON operations.OperType = operationtype.ID" _
                                        & " WHERE operations.PartnerID <> 0 AND operations.acct = '" & Transfer.DocNumber.ToString & "' AND" _
                                        & " operations.OperType = 8 and registration.isdefault = -1" _
                                        & " and configuration.`key` like 'configkey20'" _
                                        & " ORDER BY operations.id")

                        End If


                        ' The template path is rebuilt from the current directory for each
                        ' transfer, so it must still point to the folder that CopyFilesToDocuments
                        ' filled.
                        Dim str As String = System.Environment.CurrentDirectory & RPTdoc
                        Dim CRPTDocument As New ReportDocument
                        Dim CRV As New CrystalReportViewer

                        ' PrintToPrinter below asks for one collated copy, and a page range of 0
                        ' to 0 prints all pages.
                        CRPTDocument.Load(str)
                        ' The report is bound to the first table of the query result; the viewer
                        ' is only given the report, and printing goes through the report document
                        ' itself.
                        CRPTDocument.SetDataSource(DtListOrdersDoc.Tables(0))
                        CRV.ReportSource = CRPTDocument
                        'PRINT
                        CRPTDocument.PrintToPrinter(1, True, 0, 0)
                        ' Each transfer's report and viewer are released once printed.
                        CRPTDocument.Close()
                        CRPTDocument.Dispose()
                        CRV.Dispose()
                    End If

                    ' Prefixes Marked to the note of every line of this document with the same
                    ' type, so the NOT LIKE '%Marked%' filter in the listing query drops the
                    ' document from later passes. This runs only after a transfer was saved;
                    ' skipped documents jump straight to skop and stay unmarked.
                    If (typ = 1) Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations set operations.note='Marked'+operations.note from operations left join partners on operations.partnerid=partners.id where operations.Opertype=" & operationType.ToString & " and operations.note not like '%Marked%' and operations.acct like '" & SqlText(Acct.ToString) & "'")
                    End If
                    ' The MySQL form uses a multi-table UPDATE with CONCAT, because + does not
                    ' join strings in MySQL.
                    If (typ = 2) Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update operations,partners set operations.note=CONCAT('Marked',operations.note) where operations.partnerid=partners.id and operations.Opertype=" & operationType.ToString & " and operations.note not like '%Marked%' and operations.acct like '" & SqlText(Acct.ToString) & "'")
                    End If
skop:
                Next
                ' The timer is restarted only after every document has been handled, while the
                ' server is still started.
                If Me.Started Then myTimer.Start()
                GC.Collect()

            Catch ex As Exception
                ' A failure during a pass logs the full exception, shows Errormsg with the error
                ' text and stops the server. The timer is not restarted, and ServerActiveState
                ' stays as StopWorking set it.
                Logger.RegisterMessage(Me, ex)
                ServerMessage = Me.Errormsg & vbNewLine & ex.Message
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                GC.Collect()
                Exit Sub
            End Try
            ' Idle is reached only when a whole pass finished without an error.
            ServerActiveState = ServerActiveState.Idle
            GC.Collect()
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does real work only while Started is false, so a second call goes no further than
    ''' MyBase.StartWorking and the encoding lookup. Before the first pass it calls WHProInit and
    ''' extracts the report templates, then schedules passes by StartTypeSendData.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' This lookup runs on every call, before the Started check.
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(Me.ServerEncoding))
            Try
                If Me.Started = False Then
                    Me.Started = True
                    GlobalData.WHProInit(True)
                    CopyFilesToDocuments()

                    Try
                        Select Case Me.StartTypeSendData
                            ' WithServerStart runs one pass right away and then stops. The pass
                            ' restarts the timer itself because Started is still true, so the
                            ' timer is stopped again here and the server is shut down.
                            Case StartTypes.WithServerStart
                                WorkWithOrders()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                Me.StopWorking()
                                ServerActiveState = ServerActiveState.Stopped
                                Exit Sub
                            Case StartTypes.Cycle
                                ' Cycle ticks every GetDataInterval minutes when StartTypeGetData
                                ' is also Cycle, for example 5 gives 300000 ms; otherwise it ticks
                                ' every minute.
                                myTimer.Interval = If(Me.StartTypeGetData = StartTypes.Cycle, Me.GetDataInterval * 60000, 60000)
                                myTimer.Enabled = True
                                myTimer.Start()

                            ' Both exact-time modes tick every second, so myTimer_Tick can compare
                            ' the clock to TimeToSendData to the second. A start type not listed
                            ' here arms no timer, and the server just stays Idle.
                            Case StartTypes.EveryDayAtExactTime
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.ExactDateTime
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        Logger.RegisterMessage(Me, "Started")

                        GC.Collect()
                    Catch ex As Exception
                        Logger.RegisterMessage(Me, ex)
                        ServerMessage = "Error:" & vbNewLine & ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = ServerActiveState.Stopped
                        Me.Started = False
                        Exit Sub
                    End Try

                    ServerActiveState = ServerActiveState.Idle
                End If
            Catch ex As Exception
                Logger.RegisterMessage(Me, ex)
                ServerActiveState = ServerActiveState.Stopped
                StopWorking()
                Me.Started = False
            End Try
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Guarded by Started so that it acts only once: later calls log nothing and change no state.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Me.Started Then
                Me.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.Stopped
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
