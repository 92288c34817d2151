' Installs a delete trigger on a SQL Server database. The trigger keeps copies of removed
' documents of chosen operation types, and the setup then adds name rows for the copied types and
' a report template. The constructor sets the base-class switches and calls Initialize, which
' fills a checkbox list with fifteen operation captions in the UI language and picks the localized
' dialog texts. Each start runs the whole setup once: it turns the ';'-separated captions in
' OptionList into numeric type codes, creates or alters the trigger with them, adds the +200 type
' rows, writes the report file, then stops the server itself. Captions, codes and messages pass
' between these steps through instance fields.
Imports System.Windows.Forms
Imports JalreTia

Public Class WarehouseProDeletedDocumentsTrace
    Inherits DeviceServer

    ''' <summary>
    ''' Used as the title of the warning box shown on databases other than SQL Server, and returned
    ''' by ToString.
    ''' </summary>
    Public Const SERVER_TYPE_NAME = "WarehousePro Deleted Documents Trace"
    ''' <summary>
    ''' Shared by every instance. StartWorking overwrites it from the encoding dictionary entry for
    ''' ServerEncoding each time any instance starts, before its own Try block.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
    
    ''' <summary>
    ''' Reused for two single-value probes in StartWorking: whether an object named DeletedDocuments
    ''' exists, and how many rows OperationType has. Each answer is read from the first cell of the
    ''' first table.
    ''' </summary>
    Dim DS As New DataSet
    ''' <summary>
    ''' Holds the comma-separated numeric operation types, for example "2,27".
    ''' CheckForOpertypesFromList builds it, and it is pasted unquoted into the trigger's IN list,
    ''' so only digits and commas may reach it.
    ''' </summary>
    Dim OperTypes As String = String.Empty

    ''' <summary>
    ''' Its Elapsed event is handled by myTimer_Tick, and StopWorking stops it.
    ''' </summary>
    Dim WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Success text put into ServerMessage at the end of a start. One of the four language variants
    ''' below is copied in only during the report step of StartWorking, so it stays empty when that
    ''' step is left early.
    ''' </summary>
    Dim MsgString As String = ""        
    Dim MsgStringBG As String = "Успешна инсталация"
    Dim MsgStringEN As String = "Succesfull instalation"
    Dim MsgStringRO As String = "De succes de instalare"
    Dim MsgStringRU As String = "Установка прошла успешно"

    ''' <summary>
    ''' Tells the user where to open the installed report. It is chosen together with MsgString from
    ''' the same UI culture test, and both are joined with a line break into ServerMessage.
    ''' </summary>
    Dim MsgStringReportLocation As String = ""
    Dim MsgStringReportLocationBG As String = "За справка: Справки->Мениджър справки->Документи"
    Dim MsgStringReportLocationEN As String = "Report: Reports->Manager reports->Documents"
    Dim MsgStringReportLocationRO As String = "Referință: Rapoarte->Manager informare->Documente"
    Dim MsgStringReportLocationRU As String = "Отчет: Отчеты->Менеджер отчетов->Документы"

    ''' <summary>
    ''' This text and the next two groups are chosen in Initialize, not in StartWorking, because
    ''' StartWorking can show them before it ever reaches the culture test of its report step.
    ''' </summary>
    Dim MsgJustForSQLString As String = ""
    Dim MsgJustForSQLStringBG As String = "Проследяването на изтритите документи е възможно само за SQL сървър"
    Dim MsgJustForSQLStringEN As String = "Monitoring of deleted documents is only available for SQL Server"
    Dim MsgJustForSQLStringRO As String = "Urmărirea documentelor șterse este posibilă numai pentru SQL Server"
    Dim MsgJustForSQLStringRU As String = "Отслеживание удаленных документов возможно только на SQL сервере"

    ''' <summary>
    ''' Title of the Yes/No/Cancel box that asks whether an existing trigger should get the new type
    ''' list.
    ''' </summary>
    Dim MsgAttentionString As String = ""
    Dim MsgAttentionStringBG As String = "Внимание!"
    Dim MsgAttentionStringEN As String = "Attention!"
    Dim MsgAttentionStringRO As String = "Atenție!"
    Dim MsgAttentionStringRU As String = "Внимание!"

    ''' <summary>
    ''' Question shown when the probe reports DeletedDocuments as present. Only a Yes answer leads
    ''' to ALTER TRIGGER; No and Cancel leave the existing trigger as it is.
    ''' </summary>
    Dim MsgExistsTrigger As String = ""
    Dim MsgExistsTriggerBG As String = "В базата данни се съдържа приложение за проследяване на изтритите документи. Да обновя ли приложението с новите типове операции?"
    Dim MsgExistsTriggerEN As String = "The database contains the application to track deleted documents. Update new operations to track?"
    Dim MsgExistsTriggerRO As String = "Baza de date conține aplicația pentru a urmări documentele șterse. Actualizați noi operațiuni pentru a urmări?"
    Dim MsgExistsTriggerRU As String = "В базе данных содержится приложения для отслеживания удаленных документов. Обновить новые операции для отслеживания?"

    ''' <summary>
    ''' The underscored fields are base-class switches set before Initialize runs. Apart from
    ''' _Enabled, _Prefix, _ServerId, _ServerName, _ServerType and _Started, only _OptionList is
    ''' True, and StartWorking reads the chosen operations through OptionList.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        _AutoStart = False
        _Enabled = True
        _Interface = False
        _Prefix = True
        _ServerId = True
        _ServerName = True
        _ServerType = True
        _Started = True
        _StartTypeSendData = False
        _StartTypeGetData = False
        _TimeToGetData = False
        _TimeToSendData = False
        _SendDataInterval = False
        _GetDataInterval = False
        _GlobalExchangeFolder = False
        _HTTPAddress = False
        _GoodsGroupList = False
        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = False
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _FileType = False
        _AlternativeUnload = False
        _StringOption0 = False
        _OptionList = True
        ' Runs after every switch is set. It builds the culture-specific operation list and the
        ' dialog texts that StartWorking depends on.
        Initialize()

        LicenseRequired = True

        ' Only the File interface and, further down, only the DBF file type are declared for this
        ' server.
        SupportedInterfaces = New List(Of Interfaces)({Interfaces.File})

        ' For each of the four languages, the OptionList caption is replaced by removing the key
        ' and adding it again with the operations wording. The entry is looked up by ToString(),
        ' that is SERVER_TYPE_NAME.
        GlobalData.GlobalTranslateManager.Item(ToString()).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager.Item(ToString()).en.Add("OptionList", "Operations")

        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager.Item(ToString()).ru.Add("OptionList", "Операции")

        GlobalData.GlobalTranslateManager.Item(ToString()).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager.Item(ToString()).ro.Add("OptionList", "Operațiuni")

        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager.Item(ToString()).bg.Add("OptionList", "Операции")

        ' Initialize has already chosen its captions and texts from the thread's UI culture as it
        ' stood before this call.
        SetCulture()
        GlobalData.WHProInit(True)
        ' GetName().ToString gives the assembly's full display name, so AssemblyVersion holds the
        ' name, version, culture and public key token, not the version number alone.
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName.ToString

        FileTypes = New List(Of FileTypes)({JalreTia.FileTypes.DBF})

    End Sub
    ''' <summary>
    ''' Builds a checkbox list of fifteen operation captions in the UI language, stores it in
    ''' GlobalData.ListViewOption, and picks the three dialog texts. The test uses
    ''' CurrentUICulture.Parent, so bg-BG matches "bg". A culture whose parent is not bg, en, ru or
    ''' ro adds no captions and leaves the texts empty. The captions are matched verbatim in
    ''' CheckForOpertypesFromList, and a caption's position means the same operation in all four
    ''' lists, so any edit here must be made there too.
    ''' </summary>
    Public Overrides  Sub Initialize()
        Dim x As New ListView

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
            MsgJustForSQLString = MsgJustForSQLStringBG
            MsgAttentionString = MsgAttentionStringBG
            MsgExistsTrigger = MsgExistsTriggerBG

            x.Items.Add("Доставка")
            x.Items.Add("Продажба")
            x.Items.Add("Брак")
            x.Items.Add("Изписване")
            x.Items.Add("Заявка")
            x.Items.Add("Оферта")
            x.Items.Add("Проформа")
            x.Items.Add("Даване на консигнация")
            x.Items.Add("Отчитане на консигнация")
            x.Items.Add("Връщане на консигнация")
            x.Items.Add("Поръчка")
            x.Items.Add("Дебитно известие")
            x.Items.Add("Кредитно известие")
            x.Items.Add("Поръчка - ресторант")
            x.Items.Add("Рекламация")

        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
            MsgJustForSQLString = MsgJustForSQLStringEN
            MsgAttentionString = MsgAttentionStringEN
            MsgExistsTrigger = MsgExistsTriggerEN

            x.Items.Add("Purchase")
            x.Items.Add("Sale")
            x.Items.Add("Waste")
            x.Items.Add("Write-off")
            x.Items.Add("Request")
            x.Items.Add("Offer")
            x.Items.Add("Proform Invoice")
            x.Items.Add("Consign")
            x.Items.Add("Sales on consignment")
            x.Items.Add("Return consignment")
            x.Items.Add("Order")
            x.Items.Add("Debit Note")
            x.Items.Add("Credit Note")
            x.Items.Add("Order - restaurant")
            x.Items.Add("Refund")

        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
            MsgJustForSQLString = MsgJustForSQLStringRU
            MsgAttentionString = MsgAttentionStringRU
            MsgExistsTrigger = MsgExistsTriggerRU

            x.Items.Add("Приход")
            x.Items.Add("Продажа")
            x.Items.Add("Брак")
            x.Items.Add("Списание")
            x.Items.Add("Заказ поставщику")
            x.Items.Add("Счёт на оплату")
            x.Items.Add("Проформа")
            x.Items.Add("Передать на реализацию")
            x.Items.Add("Отчёт по реализации")
            x.Items.Add("Возврат от реализации")
            x.Items.Add("Клиентский заказ")
            x.Items.Add("Дебетное извещение")
            x.Items.Add("Документ возврата")
            x.Items.Add("Заказ - ресторан")
            x.Items.Add("Возврат покупателю")

        End If

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
            MsgJustForSQLString = MsgJustForSQLStringRO
            MsgAttentionString = MsgAttentionStringRO
            MsgExistsTrigger = MsgExistsTriggerRO

            x.Items.Add("Aprovizionare")
            x.Items.Add("Vănzare")
            x.Items.Add("Casat")
            x.Items.Add("Consum intern")
            x.Items.Add("Comandă")
            x.Items.Add("Oferta")
            x.Items.Add("Proforma")
            x.Items.Add("Dare spre consignaţie")
            x.Items.Add("Consignaţie înregistrată")
            x.Items.Add("Retur de consignaţie")
            x.Items.Add("Cerere de oferta")
            x.Items.Add("Notă de debit")
            x.Items.Add("Notă de credit")
            x.Items.Add("Comenzi-restaurant")
            x.Items.Add("Retur marfă")

        End If

        ' Checkboxes with MultiSelect let several operation types be chosen at once, and List view
        ' lays the captions out without columns; the 200-pixel height keeps the list scrollable.
        x.CheckBoxes = True
        x.MultiSelect = True
        x.Scrollable = True
        x.Height = 200
        x.View = View.List

        ' The list is handed over through GlobalData rather than returned, and each call to
        ' Initialize replaces it with a newly built one.
        GlobalData.ListViewOption = x

    End Sub

  

    ''' <summary>
    ''' Runs on each Elapsed event of myTimer. The daily case compares only the HH:mm:ss text of the
    ''' current time with TimeToSendData. The exact case compares the full date and time to the
    ''' second, so a match needs an event within that same second. Any exception is logged, the
    ''' server is stopped and marked not started, and the error text is put into ServerMessage.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try

            Select Case Me.StartTypeSendData
                Case StartTypes.DoNotStart

                Case StartTypes.Cycle
                Case StartTypes.EveryDayAtExactTime
                    If Date.Now.ToString("HH:mm:ss") = Me.TimeToSendData.ToString("HH:mm:ss") Then

                    End If
                Case StartTypes.ExactDateTime
                    If Date.Now.ToString("dd/MM/yyyy HH:mm:ss") = Me.TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then

                    End If
            End Select


        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Started = False
            ServerMessage = "Error: " & vbCrLf & ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Turns OptionList into the OperTypes code list. It splits on ';' and matches each piece
    ''' exactly against the captions Initialize offers in any of the four languages. Several
    ''' captions share a code: Sale, Продажба, Продажа and Vănzare all give 2. For example,
    ''' "Sale;Credit Note" splits into two pieces; i = 0 sets OperTypes to "2" and i = 1 appends
    ''' ",27", giving "2,27". A piece that matches no caption adds nothing.
    ''' </summary>
    Private Sub CheckForOpertypesFromList()

        Dim sTmp = OptionList
        Dim tmpArray As String() = sTmp.Split(CChar(";"))

        For i As Integer = 0 To tmpArray.Length - 1
            Select Case tmpArray.GetValue(i)
                Case "Доставка"
                    ' Index 0 overwrites OperTypes instead of appending, which drops whatever an
                    ' earlier start left in the field. Every later index appends a comma and its
                    ' code.
                    If i = 0 Then
                        OperTypes = "1"
                    Else
                        OperTypes &= ",1"
                    End If
                Case "Purchase"
                    If i = 0 Then
                        OperTypes = "1"
                    Else
                        OperTypes &= ",1"
                    End If
                Case "Приход"
                    If i = 0 Then
                        OperTypes = "1"
                    Else
                        OperTypes &= ",1"
                    End If
                Case "Aprovizionare"
                    If i = 0 Then
                        OperTypes = "1"
                    Else
                        OperTypes &= ",1"
                    End If
                Case "Продажба"
                    If i = 0 Then
                        OperTypes = "2"
                    Else
                        OperTypes &= ",2"
                    End If
                Case "Sale"
                    If i = 0 Then
                        OperTypes = "2"
                    Else
                        OperTypes &= ",2"
                    End If
                Case "Продажа"
                    If i = 0 Then
                        OperTypes = "2"
                    Else
                        OperTypes &= ",2"
                    End If
                Case "Vănzare"
                    If i = 0 Then
                        OperTypes = "2"
                    Else
                        OperTypes &= ",2"
                    End If
                Case "Брак"
                    If i = 0 Then
                        OperTypes = "3"
                    Else
                        OperTypes &= ",3"
                    End If
                Case "Waste"
                    If i = 0 Then
                        OperTypes = "3"
                    Else
                        OperTypes &= ",3"
                    End If
                Case "Брак"
                    If i = 0 Then
                        OperTypes = "3"
                    Else
                        OperTypes &= ",3"
                    End If
                Case "Casat"
                    If i = 0 Then
                        OperTypes = "3"
                    Else
                        OperTypes &= ",3"
                    End If
                ' The codes are operation type numbers from the Operations table, not positions in
                ' the caption list: the fourth caption, Write-off, maps to 11 and not to 4.
                Case "Изписване"
                    If i = 0 Then
                        OperTypes = "11"
                    Else
                        OperTypes &= ",11"
                    End If
                Case "Write-off"
                    If i = 0 Then
                        OperTypes = "11"
                    Else
                        OperTypes &= ",11"
                    End If
                Case "Списание"
                    If i = 0 Then
                        OperTypes = "11"
                    Else
                        OperTypes &= ",11"
                    End If
                Case "Consum intern"
                    If i = 0 Then
                        OperTypes = "11"
                    Else
                        OperTypes &= ",11"
                    End If
                Case "Заявка"
                    If i = 0 Then
                        OperTypes = "12"
                    Else
                        OperTypes &= ",12"
                    End If
                Case "Request"
                    If i = 0 Then
                        OperTypes = "12"
                    Else
                        OperTypes &= ",12"
                    End If
                Case "Заказ поставщику"
                    If i = 0 Then
                        OperTypes = "12"
                    Else
                        OperTypes &= ",12"
                    End If
                Case "Comandă"
                    If i = 0 Then
                        OperTypes = "12"
                    Else
                        OperTypes &= ",12"
                    End If
                Case "Оферта"
                    If i = 0 Then
                        OperTypes = "13"
                    Else
                        OperTypes &= ",13"
                    End If
                Case "Offer"
                    If i = 0 Then
                        OperTypes = "13"
                    Else
                        OperTypes &= ",13"
                    End If
                Case "Счёт на оплату"
                    If i = 0 Then
                        OperTypes = "13"
                    Else
                        OperTypes &= ",13"
                    End If
                Case "Oferta"
                    If i = 0 Then
                        OperTypes = "13"
                    Else
                        OperTypes &= ",13"
                    End If
                Case "Проформа"
                    If i = 0 Then
                        OperTypes = "14"
                    Else
                        OperTypes &= ",14"
                    End If
                Case "Proform Invoice"
                    If i = 0 Then
                        OperTypes = "14"
                    Else
                        OperTypes &= ",14"
                    End If
                Case "Проформа"
                    If i = 0 Then
                        OperTypes = "14"
                    Else
                        OperTypes &= ",14"
                    End If
                Case "Proforma"
                    If i = 0 Then
                        OperTypes = "14"
                    Else
                        OperTypes &= ",14"
                    End If
                Case "Даване на консигнация"
                    If i = 0 Then
                        OperTypes = "15"
                    Else
                        OperTypes &= ",15"
                    End If
                Case "Consign"
                    If i = 0 Then
                        OperTypes = "15"
                    Else
                        OperTypes &= ",15"
                    End If
                Case "Передать на реализацию"
                    If i = 0 Then
                        OperTypes = "15"
                    Else
                        OperTypes &= ",15"
                    End If
                Case "Dare spre consignaţie"
                    If i = 0 Then
                        OperTypes = "15"
                    Else
                        OperTypes &= ",15"
                    End If
                Case "Отчитане на консигнация"
                    If i = 0 Then
                        OperTypes = "16"
                    Else
                        OperTypes &= ",16"
                    End If
                Case "Sales on consignment"
                    If i = 0 Then
                        OperTypes = "16"
                    Else
                        OperTypes &= ",16"
                    End If
                Case "Отчёт по реализации"
                    If i = 0 Then
                        OperTypes = "16"
                    Else
                        OperTypes &= ",16"
                    End If
                Case "Consignaţie înregistrată"
                    If i = 0 Then
                        OperTypes = "16"
                    Else
                        OperTypes &= ",16"
                    End If
                Case "Връщане на консигнация"
                    If i = 0 Then
                        OperTypes = "17"
                    Else
                        OperTypes &= ",17"
                    End If
                Case "Return consignment"
                    If i = 0 Then
                        OperTypes = "17"
                    Else
                        OperTypes &= ",17"
                    End If
                Case "Возврат от реализации"
                    If i = 0 Then
                        OperTypes = "17"
                    Else
                        OperTypes &= ",17"
                    End If
                Case "Retur de consignaţie"
                    If i = 0 Then
                        OperTypes = "17"
                    Else
                        OperTypes &= ",17"
                    End If

                ' The eleventh caption in each language maps to 19. In Romanian that caption is
                ' Cerere de oferta, while Comandă, the fifth, maps to 12.
                Case "Поръчка"
                    If i = 0 Then
                        OperTypes = "19"
                    Else
                        OperTypes &= ",19"
                    End If
                Case "Order"
                    If i = 0 Then
                        OperTypes = "19"
                    Else
                        OperTypes &= ",19"
                    End If
                Case "Клиентский заказ"
                    If i = 0 Then
                        OperTypes = "19"
                    Else
                        OperTypes &= ",19"
                    End If
                Case "Cerere de oferta"
                    If i = 0 Then
                        OperTypes = "19"
                    Else
                        OperTypes &= ",19"
                    End If
                Case "Дебитно известие"
                    If i = 0 Then
                        OperTypes = "26"
                    Else
                        OperTypes &= ",26"
                    End If
                Case "Debit Note"
                    If i = 0 Then
                        OperTypes = "26"
                    Else
                        OperTypes &= ",26"
                    End If
                Case "Дебетное извещение"
                    If i = 0 Then
                        OperTypes = "26"
                    Else
                        OperTypes &= ",26"
                    End If
                Case "Notă de debit"
                    If i = 0 Then
                        OperTypes = "26"
                    Else
                        OperTypes &= ",26"
                    End If
                Case "Кредитно известие"
                    If i = 0 Then
                        OperTypes = "27"
                    Else
                        OperTypes &= ",27"
                    End If
                Case "Credit Note"
                    If i = 0 Then
                        OperTypes = "27"
                    Else
                        OperTypes &= ",27"
                    End If
                Case "Документ возврата"
                    If i = 0 Then
                        OperTypes = "27"
                    Else
                        OperTypes &= ",27"
                    End If
                Case "Notă de credit"
                    If i = 0 Then
                        OperTypes = "27"
                    Else
                        OperTypes &= ",27"
                    End If

                ' Restaurant orders map to 33 and the last caption in each list maps to 34, so the
                ' highest tracked type code is 34 and the highest copied type is 234.
                Case "Поръчка - ресторант"
                    If i = 0 Then
                        OperTypes = "33"
                    Else
                        OperTypes &= ",33"
                    End If
                Case "Order - restaurant"
                    If i = 0 Then
                        OperTypes = "33"
                    Else
                        OperTypes &= ",33"
                    End If
                Case "Заказ - ресторан"
                    If i = 0 Then
                        OperTypes = "33"
                    Else
                        OperTypes &= ",33"
                    End If
                Case "Comenzi-restaurant"
                    If i = 0 Then
                        OperTypes = "33"
                    Else
                        OperTypes &= ",33"
                    End If
                Case "Рекламация"
                    If i = 0 Then
                        OperTypes = "34"
                    Else
                        OperTypes &= ",34"
                    End If
                Case "Refund"
                    If i = 0 Then
                        OperTypes = "34"
                    Else
                        OperTypes &= ",34"
                    End If
                Case "Возврат покупателю"
                    If i = 0 Then
                        OperTypes = "34"
                    Else
                        OperTypes &= ",34"
                    End If
                Case "Retur marfă"
                    If i = 0 Then
                        OperTypes = "34"
                    Else
                        OperTypes &= ",34"
                    End If
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Performs the whole setup during a single start and then stops the server, leaving the
    ''' outcome in ServerMessage. The Not Started guard means a call made while the server is
    ''' already started does nothing beyond the base start. Message boxes are shown on the calling
    ''' thread, so the start waits for the user's answers before it touches the database.
    ''' </summary>
    Public Overrides Sub StartWorking()

        MyBase.StartWorking()

        ' Runs before the Try, so an unknown encoding name or a failed dictionary lookup is not
        ' caught by this method's handler.
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))


        Try
            If Not Started Then
                Started = True

                GlobalData.WHProInit(True)
                Managers.Logger.RegisterMessage(Me, "Started")
                ServerActiveState = ServerActiveState.Working



                ' Only SQL Server is handled. Any other database type shows MsgJustForSQLString in
                ' a critical box, stops the server and leaves before any query is sent.
                Select Case CInt(GlobalData.WHPro.dbApp.DatabaseType)
                    Case Is <> Telbebex.Data.Database.DatabaseTypes.MSSQL
                        MsgBox(MsgJustForSQLString, MsgBoxStyle.Critical, SERVER_TYPE_NAME)
                        StopWorking()
                        Exit Sub

                      

                    Case Else
                        ' OperTypes must be built before the trigger text is assembled, because
                        ' the text splices it into the IN list.
                        CheckForOpertypesFromList()
                        Try
                            ' OBJECT_ID looks up any schema object by name, so the answer is
                            ' Present both for a trigger made by an earlier run and for any other
                            ' object called DeletedDocuments.
                            DS = GlobalData.WHPro.dbApp.ExecuteDataset("if OBJECT_ID('DeletedDocuments') IS NULL select 'Absent' else select 'Present'")
                            ' CREATE is the default. It becomes ALTER when the object already
                            ' exists and the user answers Yes, so the trigger body, including its
                            ' type list, is replaced with the current choice.
                            Dim SQLExecuteString As String = " Create "
                            If DS.Tables.Item(0).Rows.Item(0).Item(0).ToString = "Present" Then
                                Dim ResultExistsTrigger As MsgBoxResult = MsgBox(MsgExistsTrigger, MsgBoxStyle.YesNoCancel, MsgAttentionString)
                                If ResultExistsTrigger = MsgBoxResult.Yes Then
                                    SQLExecuteString = " Alter "
                                Else
                                    ' No and Cancel both jump past the trigger statement, so the
                                    ' trigger keeps the type list it was created with.
                                    GoTo EndOfServerWorking
                                End If                                    
                            End If
                            ' After a delete on Operations, if any deleted row has one of the
                            ' OperTypes codes, the rows in the deleted table are inserted back
                            ' with OperType + 200, Sign 0 and UserRealTime set to the deletion
                            ' time. The version number is the highest SrcDocID among rows with the
                            ' shifted type and the same Acct, plus one, or 1 if there are none.
                            ' Deleting sale document 1050 writes OperType 202, SrcDocID 1 and a
                            ' Note ending in " Ver.1"; deleting a re-entered 1050 later gives
                            ' Ver.2.
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(" " & SQLExecuteString & " TRIGGER [DeletedDocuments] ON [Operations] " & _
                   " AFTER DELETE " & _
                   " AS   IF EXISTS (SELECT * FROM DELETED where opertype in (" & OperTypes & "))   BEGIN " & _
                   "  INSERT INTO Operations (OperType,Acct,GoodID,PartnerID,ObjectID,OperatorID,Qtty,Sign,PriceIn,PriceOut,VATIn,VATOut,Discount,CurrencyID,CurrencyRate,Date,Lot,LotID,Note,SrcDocID,UserID,UserRealTime)  " & _
                   " select d.opertype+200, d.acct,D.GoodID,d.PartnerID,d.ObjectID,d.OperatorID,d.Qtty,0,d.PriceIn,d.PriceOut,d.VATIn,d.VATOut,d.Discount,d.CurrencyID,d.CurrencyRate,d.Date,d.Lot,d.LotID,  " & _
                   " d.Note+' Ver.'+cast(isnull((select max(o.srcdocid)+1 from operations o where o.opertype=d.opertype+200 and o.acct=d.acct),1) as nvarchar),  " & _
                   " isnull((select max(o.srcdocid)+1 from operations o where o.opertype=d.opertype+200 and o.acct=d.acct),1),d.UserID,getdate()  from deleted d   END ")
' The label sits inside the Try, so the jump leaves through End Try normally and the Catch is not
' involved.
EndOfServerWorking:
                        Catch ex As Exception                                
                            ' Any error from the probe or the trigger statement is shown but
                            ' not rethrown. The type rows and report steps are skipped and the
                            ' server stops with the error text in ServerMessage.
                            MsgBox("Error:" & vbCrLf & ex.Message)
                            ServerMessage = "Error: " & vbCrLf & ex.Message
                            StopWorking()
                            Exit Sub
                        End Try

                        ' The probe result is dropped before DS is reused for the row count of
                        ' OperationType.
                        DS = Nothing
                        ' A count above 50 skips the insert, so running this plugin again does
                        ' not add the +200 rows a second time. It runs even when the trigger
                        ' step was skipped.
                        DS = GlobalData.WHPro.dbApp.ExecuteDataset("select count(id) from OperationType")
                        ' The count comes back as an Object and is compared by late binding, which
                        ' compiles only with Option Strict off. An empty table counts 0 and goes
                        ' to the insert branch.
                        If DS.Tables.Item(0).Rows.Item(0).Item(0) > 50 Then

                        Else
                            ' Copies every existing operation type with ID+200, so each type
                            ' the trigger writes (e.g. 2 -> 202) gets a name row.
                            ' IDENTITY_INSERT must be ON to supply explicit IDs, and the
                            ' table's constraints are switched off first; both are set back after
                            ' the insert. The Bulgarian suffix varies by ID to match grammatical
                            ' gender. Every other language gets one fixed suffix.
                            GlobalData.WHPro.dbApp.ExecuteNonQuery(" ALTER TABLE OperationType NOCHECK CONSTRAINT ALL   " & _
                                                                   " SET IDENTITY_INSERT OperationType ON   " & _
                                                                   " insert into OperationType ([ID],[BG],[EN],[DE],[RU],[TR],[SQ],[SR],[RO],[GR])   " & _
                                                                   " SELECT [ID]+200 " & _
                                                                   "   ,case   " & _
                                                                   "  when [ID] = 3 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 5 then [BG] + ' - анулирано'  " & _
                                                                   "  when [ID] = 6 then [BG] + ' - анулирано'  " & _
                                                                   "  when [ID] = 7 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 8 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 9 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 10 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 11 then [BG] + ' - анулирано'  " & _
                                                                   "  when [ID] = 21 then [BG] + ' - анулиран'  " & _
                                                                   "  when [ID] = 23 then [BG] + ' - анулиран'     " & _
                                                                       "  when [ID] = 24 then [BG] + ' - анулирано'     " & _
                                                                       "  when [ID] = 25 then [BG] + ' - анулирано'     " & _
                                                                       "  when [ID] = 26 then [BG] + ' - анулирано'     " & _
                                                                       "  when [ID] = 27 then [BG] + ' - анулирано'     " & _
                                                                   "  when [ID] = 30 then [BG] + ' - анулиран'     " & _
                                                                   "  when [ID] = 31 then [BG] + ' - анулиран'     " & _
                                                                   "  when [ID] = 32 then [BG] + ' - анулиран'     " & _
                                                                       "  when [ID] = 36 then [BG] + ' - анулирано'     " & _
                                                                       "  when [ID] = 37 then [BG] + ' - анулирано'     " & _
                                                                   "  when [ID] = 38 then [BG] + ' - анулирано'     " & _
                                                                       "  else  [BG] + ' - анулиранa' end    " & _
                                                                   "   ,[EN] + ' - deleted'    " & _
                                                                   "   ,[DE] + ' - anulat'    " & _
                                                                   "   ,[RU] + ' - отменен'    " & _
                                                                   "   ,[TR] + ' - iptal edildi'    " & _
                                                                   "   ,[SQ] + ' - анулирана'    " & _
                                                                   "   ,[SR] + ' - otkazan'    " & _
                                                                   "   ,[RO] + ' - anulat'    " & _
                                                                   "   ,[GR] + ' - ακυρώθηκε'    " & _
                                                                   "FROM [OperationType]  " & _
                                                                   " SET IDENTITY_INSERT OperationType OFF   " & _
                                                                   " ALTER TABLE OperationType CHECK CONSTRAINT ALL   " & _
                                                                   " ")

                        End If

                        'попъламе отчета

                        Dim StringFilePath As String = ""

                        ' The report folder is found by checking for the program's executable
                        ' under Program Files, then under Program Files (x86). If neither exists,
                        ' Exit Select leaves the whole database-type Select, so no template is
                        ' written and MsgString keeps what it held, which is empty on a first
                        ' start.
                        If System.IO.File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Telbebex Warehouse.exe") Then
                            StringFilePath = "C:\Program Files\Telbebex\Warehouse Pro\UsersReports\"
                        ElseIf System.IO.File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Telbebex Warehouse.exe") Then
                            StringFilePath = "C:\Program files (x86)\Telbebex\Warehouse Pro\UsersReports\"
                        ElseIf StringFilePath = "" Then
                            Exit Select
                        End If

                        ' Each language writes its own resource under the same file name, and
                        ' File.WriteAllBytes replaces any existing file, so the latest start
                        ' decides the report's language. For a culture outside these four, nothing
                        ' is written and the success texts are not set.
                        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "bg" Then
                            MsgString = MsgStringBG
                            MsgStringReportLocation = MsgStringReportLocationBG
                            Dim DocumentBinary As Byte() = My.Resources.template100_DeletedEditedDocumentsBG
                            System.IO.File.WriteAllBytes(StringFilePath & "template100_DeletedEditedDocuments.mur", DocumentBinary)
                        End If
                        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "en" Then
                            MsgString = MsgStringEN
                            MsgStringReportLocation = MsgStringReportLocationEN
                            Dim DocumentBinary As Byte() = My.Resources.template100_DeletedEditedDocumentsEN
                            System.IO.File.WriteAllBytes(StringFilePath & "template100_DeletedEditedDocuments.mur", DocumentBinary)
                        End If

                        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ru" Then
                            MsgString = MsgStringRU
                            MsgStringReportLocation = MsgStringReportLocationRU
                            Dim DocumentBinary As Byte() = My.Resources.template100_DeletedEditedDocumentsRU
                            System.IO.File.WriteAllBytes(StringFilePath & "template100_DeletedEditedDocuments.mur", DocumentBinary)
                        End If
                        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString() = "ro" Then
                            MsgString = MsgStringRO
                            MsgStringReportLocation = MsgStringReportLocationRO
                            Dim DocumentBinary As Byte() = My.Resources.template100_DeletedEditedDocumentsRO
                            System.IO.File.WriteAllBytes(StringFilePath & "template100_DeletedEditedDocuments.mur", DocumentBinary)
                        End If

                End Select
                
                ' Reached on every path that does not Exit Sub, including after the update was
                ' declined and after Exit Select. The server then stops itself, and a later start
                ' runs the setup again because StopWorking cleared Started.
                ServerMessage = MsgString + vbCrLf + MsgStringReportLocation
                StopWorking()
            End If

        Catch ex As Exception
            ' Errors outside the inner Try, such as in the type rows or the file writes, are
            ' logged and stop the server, but ServerMessage is not updated.
            Managers.Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        GC.Collect()
    End Sub


    ''' <summary>
    ''' Acts only while Started is True, so repeated calls do nothing. Started is cleared first,
    ''' then the timer and the base server are stopped, "Stopped" is logged and the state is set.
    ''' Exceptions are logged and not rethrown.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")

                ServerActiveState = ServerActiveState.Stopped

            End If
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The constructor looks up its translation entries by this value, so changing SERVER_TYPE_NAME
    ''' changes which entry those edits reach.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME

    End Function
End Class
