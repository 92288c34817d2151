' Computes a bonus for each partner from sales totals over a date range, and records each bonus
' both in a text report and as a payment row in the database. The constructor loads up to nine
' amount bands from Bonuses.txt into the Sums table and shows one rate option per band. Initialize
' offers the two charge types as a checkable list. StartWorking either runs AddAdvancePayments at
' once or arms myTimer, whose handler calls it in cycle, daily-time or exact-date mode.
' AddAdvancePayments reads the charge type from OptionList, totals sales per partner of the group
' in StringOption0, matches each total to a band and applies that band's rate.
Imports JalreTia
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Runs as a server on top of DeviceServer. Every setting it reads, such as StartDate, EndDate,
''' StringOption0-9, OptionList and GlobalExchangeFolder, is a base-class property whose flag the
''' constructor sets.
''' </summary>
Public Class WarehouseProPartnersAndMonthlyBonuses
    Inherits DeviceServer
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Partners And Monthly Bonuses"
    ''' <summary>
    ''' Encoding chosen in StartWorking from ServerEncoding. Because it is Shared, every instance of
    ''' this class sees the last value set.
    ''' </summary>
    Private Shared defString As Encoding = Nothing
    ''' <summary>
    ''' Declared WithEvents so that myTimer_Tick can handle its Elapsed event. As a
    ''' System.Timers.Timer without a synchronizing object, it raises Elapsed on a thread-pool
    ''' thread.
    ''' </summary>
    Private WithEvents myTimer As New System.Timers.Timer
    Dim ds As New DataSet
    ''' <summary>
    ''' Band table named Sums, with one row per range read from Bonuses.txt: a from amount, a to
    ''' amount and a rate. Row N takes its rate from StringOption(N+1) at the start of each run.
    ''' </summary>
    Dim dsTableInfo As DataTable
    Dim Culture As String = ""
    ''' <summary>
    ''' These messages are set by the constructor for the bg, en, ru and ro UI cultures. For any
    ''' other culture they stay empty strings.
    ''' </summary>
    Dim MsgNoSupportServer As String = ""
    Dim MsgError As String = ""
    Dim MsgNoChoosedOpertype As String = ""
    Dim Successful As String = ""
    ''' <summary>
    ''' Charge type parsed from OptionList: 1 pays the band value as a fixed amount, 2 pays it as a
    ''' percent of the total, and 0 means none was chosen. Nothing resets it to 0, so a value found
    ''' on one run stays for later runs.
    ''' </summary>
    Dim Opertype As Short = 0
    Public Sub New()
        ' Each underscore flag is a base-class field given a fixed value here. StringOption1 to
        ' StringOption9 are not in this list because the band loop below sets one flag for each
        ' band it reads.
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
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = False
        _IPPort = False
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = True
        _EndDate = True
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = True
        _StringOption0 = True
        _SendDataInterval = True
        _GetDataInterval = True
        _StartTypeSendData = True
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = True
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = True
        _OptionList = True
        LicenseRequired = True
        ExtendedLicenseRequired = False

        ' Translation entries are keyed by ToString, which is SERVER_TYPE_NAME. Removing and then
        ' adding replaces any entry already stored for the key. StringOption0 is relabeled as the
        ' partner group used as the LIKE filter in the sales query.
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption0", "Group partners")

        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption0", "Группа партнеров")

        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption0", "Група партньори")

        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption0", "Grup de parteneri")

        ' When no band file exists in the process's current directory, one is created with eight
        ' default comma-separated ranges, written in code page 1251.
        If Not System.IO.File.Exists(System.Environment.CurrentDirectory + "\Bonuses.txt") Then
            Dim FileName As String = System.Environment.CurrentDirectory + "\Bonuses.txt"
            Dim sr As New System.IO.StreamWriter(FileName, False, Encoding.GetEncoding(1251))
            sr.WriteLine("0.01-500,500.01-1000,1000.01-1500,1500.01-2000,2000.01-3000,3000.01-4000,4000.01-5000,5000.01-6000")
            sr.Close()
        End If

        ' The columns are Double, so the text parts of each range are converted when a row is
        ' added. The rate column starts at 0 and is overwritten from the rate options on every
        ' run.
        dsTableInfo = New DataTable("Sums")
        dsTableInfo.Columns.Add("from", Type.GetType("System.Double"))
        dsTableInfo.Columns.Add("to", Type.GetType("System.Double"))
        dsTableInfo.Columns.Add("percent", Type.GetType("System.Double"))

        If System.IO.File.Exists(System.Environment.CurrentDirectory + "\Bonuses.txt") Then
            Dim s As String = My.Computer.FileSystem.ReadAllText(System.Environment.CurrentDirectory + "\Bonuses.txt")
            Dim result As String()
            Dim treeNodeResult As String()

            ' Splitting on commas gives one range per entry. The default file yields eight
            ' entries, so StringOption1 to StringOption8 get labels and flags, and StringOption9
            ' is not set here.
            result = s.Split(",")
            Dim imax As Integer
            imax = result.GetLength(0)
            ' Only indices 0 to 8 are handled, so at most nine bands are loaded and any entries
            ' after the ninth are ignored.
            For i As Integer = 0 To imax - 1
                If i = 0 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption1")
                    ' The option label is the range followed by an arrow, for example "0.01-500
                    ' ->". The user types the rate for that band into StringOption1.
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption1", result(0) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption1")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption1", result(0) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption1")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption1", result(0) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption1")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption1", result(0) & "     " & "->")
                    _StringOption1 = True

                    ' Each entry must contain a hyphen; otherwise treeNodeResult(1) does not exist
                    ' and the constructor throws. For example, "500.01-1000" gives a row with from
                    ' 500.01, to 1000 and rate 0.
                    treeNodeResult = result(0).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 1 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption2")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption2", result(1) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption2")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption2", result(1) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption2")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption2", result(1) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption2")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption2", result(1) & "     " & "->")
                    _StringOption2 = True

                    treeNodeResult = result(1).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 2 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption3")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption3", result(2) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption3")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption3", result(2) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption3")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption3", result(2) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption3")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption3", result(2) & "     " & "->")
                    _StringOption3 = True

                    treeNodeResult = result(2).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 3 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption4")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption4", result(3) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption4")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption4", result(3) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption4")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption4", result(3) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption4")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption4", result(3) & "     " & "->")
                    _StringOption4 = True

                    treeNodeResult = result(3).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 4 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption5")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption5", result(4) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption5")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption5", result(4) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption5")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption5", result(4) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption5")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption5", result(4) & "     " & "->")
                    _StringOption5 = True

                    treeNodeResult = result(4).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 5 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption6")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption6", result(5) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption6")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption6", result(5) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption6")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption6", result(5) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption6")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption6", result(5) & "     " & "->")
                    _StringOption6 = True

                    treeNodeResult = result(5).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 6 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption7")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption7", result(6) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption7")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption7", result(6) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption7")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption7", result(6) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption7")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption7", result(6) & "     " & "->")
                    _StringOption7 = True

                    treeNodeResult = result(6).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If
                If i = 7 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption8")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption8", result(7) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption8")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption8", result(7) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption8")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption8", result(7) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption8")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption8", result(7) & "     " & "->")
                    _StringOption8 = True

                    treeNodeResult = result(7).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

                If i = 8 Then
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption9")
                    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption9", result(8) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption9")
                    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption9", result(8) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption9")
                    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption9", result(8) & "     " & "->")

                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption9")
                    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption9", result(8) & "     " & "->")
                    _StringOption9 = True

                    treeNodeResult = result(8).Split("-")
                    dsTableInfo.Rows.Add(treeNodeResult(0), treeNodeResult(1), 0)
                End If

            Next

        End If

        ' For a specific culture such as bg-BG the parent is the neutral bg, which is why the
        ' comparison uses Parent. These blocks set the texts that AddAdvancePayments and the error
        ' paths later show or store.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"
            MsgNoSupportServer = "Тази функция работи само с бази данни тип MSDE и MS SQL Server"
            MsgError = "Възникнала е грешка, описание на грешката:"
            MsgNoChoosedOpertype = "Не е избран тип на начисляването"
            Successful = "Успешно начисляване на бонусите за избрания период"
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"
            MsgNoSupportServer = "This function work only with database type MSDE,MS SQL Server"
            MsgError = "An error has occurred, a description of the error:"
            MsgNoChoosedOpertype = "Charge type is not selected"
            Successful = "Successfully added bonuses for selected period"
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Culture = "RU"
            MsgNoSupportServer = "Эта функция работает только с базами данных  MSDE и MS SQL Server"
            MsgError = "Произошла ошибка, описание ошибки:"
            MsgNoChoosedOpertype = "Не выбран тип начисления"
            Successful = "Успешно начислены бонусы за выбранный период"
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"
            MsgNoSupportServer = "Această caracteristică funcționează numai cu baze de date MSDE si MS SQL Server"
            MsgError = "A apărut o eroare, descriere eroare:"
            MsgNoChoosedOpertype = "Tipul de cost nu este selectat"
            Successful = "Succes bonusuri acumulate pentru perioada selectată"
        End If
        DocumentTypes = New List(Of MIOperation) _
         ({MIOperation.DiscountPercent, _
           MIOperation.Cost})

        'Interface suported by the server
        SupportedInterfaces = New List(Of Interfaces) _
         ({Interfaces.WareHousePro})

        MyBase.SetCulture()
        GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
        'Initialize file types is supported by the server
        FileTypes = New List(Of FileTypes) _
         ({JalreTia.FileTypes.RichText})


        ' Initialize builds the charge-type list from the same UI culture. Its item texts must
        ' stay identical to the strings that CheckForOpertypesFromList compares.
        Initialize()

        ' OptionList, relabeled here, holds the ';'-separated text that CheckForOpertypesFromList
        ' parses into Opertype.
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Начисляване")

        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Charging")

        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Incărcarea")

        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Начисление")

    End Sub

    ''' <summary>
    ''' Builds a checkable list of the two charge types in the UI language and stores it in
    ''' GlobalData.ListViewOption. For a culture other than bg, en, ru or ro the list has no items,
    ''' so no charge type can be chosen.
    ''' </summary>
    Public Overloads Overrides Sub Initialize()
        Dim LV As New ListView
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            LV.Items.Add("Сума")
            LV.Items.Add("Процент от оборота")

        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            LV.Items.Add("Sum")
            LV.Items.Add("Percent from turnover")
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            LV.Items.Add("Сумма")
            LV.Items.Add("Процент оборота")
        End If

        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            LV.Items.Add("Sumă")
            LV.Items.Add("Procent din cifra de afaceri")
        End If

        ' Because of the check boxes both types can be ticked. In that case whichever appears
        ' later in OptionList decides Opertype.
        LV.CheckBoxes = True
        LV.MultiSelect = False
        LV.Scrollable = True
        LV.Height = 200
        LV.View = View.List
        GlobalData.ListViewOption = LV

    End Sub

    ''' <summary>
    ''' Maps each ';'-separated entry of OptionList to a charge type by exact text in any of the
    ''' four languages: the Sum labels give 1 and the percent-of-turnover labels give 2. Entries
    ''' matching neither leave Opertype unchanged, and when several match the last one wins, so
    ''' "Sum;Percent from turnover" ends with 2.
    ''' </summary>
    Private Sub CheckForOpertypesFromList()
        Dim items As String() = CStr(OptionList).Split(";")
        For El As Integer = 0 To items.Length - 1
            Dim Element As Object = items.GetValue(El)
            If Element = "Сума" Then
                Opertype = 1
            ElseIf Element = "Sum" Then
                Opertype = 1
            ElseIf Element = "Сумма" Then
                Opertype = 1
            ElseIf Element = "Sumă" Then
                Opertype = 1

            ElseIf Element = "Процент от оборота" Then
                Opertype = 2
            ElseIf Element = "Percent from turnover" Then
                Opertype = 2
            ElseIf Element = "Процент оборота" Then
                Opertype = 2
            ElseIf Element = "Procent din cifra de afaceri" Then
                Opertype = 2
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dispatches on StartTypeSendData. Any exception
    ''' stops the timer and marks the server ServerError.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                ' In Cycle mode every Elapsed event starts a run. AddAdvancePayments stops the
                ' timer on entry, and only StartWorking starts it again.
                Case StartTypes.Cycle
                    AddAdvancePayments()
                Case StartTypes.EveryDayAtExactTime
                    ' StartWorking sets a 1000 ms interval for this mode. The times are compared
                    ' to the second as HH:mm:ss text, so a run happens only if a tick falls inside
                    ' that exact second of the day.
                    If System.DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        AddAdvancePayments()
                    End If
                Case StartTypes.ExactDateTime
                    ' This uses the same one-second match, but the date is part of the compared
                    ' text, so it can match only during a single second.
                    If System.DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        AddAdvancePayments()
                    End If
            End Select
            System.GC.Collect()
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex.Message())
            ServerMessage = MsgError & vbCrLf & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = ServerActiveState.ServerError
        End Try
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Performs one charging run: it checks the database type and charge type, sums each partner's
    ''' sales, computes a bonus per band, writes the report file and inserts a payment per bonus.
    ''' Failures inside the inner Try stop the server and put the message in ServerMessage; the
    ''' outer Try only logs.
    ''' </summary>
    Private Sub AddAdvancePayments()
        Try
            ' Stopping first prevents further Elapsed events while the run is in progress.
            myTimer.Stop()
            ServerActiveState = ServerActiveState.Working
            Dim mytype As Integer = CInt(GlobalData.WHPro.dbApp.DatabaseType)
            Dim dsb As New DataSet
            Try
                ' Only database type 1 is accepted. Any other type stops the server and shows
                ' MsgNoSupportServer in a message box.
                If mytype <> 1 Then
                    MyBase.StopWorking()
                    Me.StopWorking()
                    myTimer.Stop()
                    MsgBox(MsgNoSupportServer, MsgBoxStyle.Information)
                    System.GC.Collect()
                    Return
                End If
                ' This must come before the check below, because Opertype is set from OptionList
                ' only here.
                CheckForOpertypesFromList()

                If Opertype = 0 Then
                    MyBase.StopWorking()
                    Me.StopWorking()
                    myTimer.Stop()
                    MsgBox(MsgNoChoosedOpertype, MsgBoxStyle.Information)
                    System.GC.Collect()
                    Return
                End If

                If mytype = 1 Then
                    ' Column 0 is each partner's sum of qtty*priceout rounded to 2 places, where
                    ' rows with a numeric note count as 0: 3 units at 10.5 add 31.5, but nothing
                    ' if the note is "123". Columns 1, 2 and 4 are company, ID and phone, and
                    ' column 3 is a 0.0 placeholder for the bonus. Only operation types 2 and 16
                    ' count, and only for groups whose name matches StringOption0 with LIKE
                    ' (quotes doubled) between StartDate and EndDate.
                    dsb = GlobalData.WHPro.dbApp.ExecuteDataset("select round(SUM(o.qtty*o.priceout*(case isnumeric(o.note) when 1 then 0 else 1 end)),2)," + _
                                    "p.Company,p.ID,0.0,p.phone from ((Operations o left join Partners p on o.PartnerID=p.ID) left join PartnersGroups pg on abs(p.GroupID)=abs(pg.id)) " + _
                                            "where (o.OperType=2 or o.OperType=16) and pg.Name like '" + If(Me.StringOption0, "").Replace("'", "''") + "' and o.date>='" + StartDate.ToString("yyyy-MM-dd") + _
                      "' and o.date<='" + EndDate.ToString("yyyy-MM-dd") + "' group by p.Company,p.ID,p.phone")
                End If

                For i As Integer = 0 To dsTableInfo.Rows.Count - 1
                    If i = 0 Then
                        dsTableInfo.Rows(0).Item(2) = Convert.ToDouble(Me.StringOption1)
                    End If
                    If i = 1 Then
                        dsTableInfo.Rows(1).Item(2) = Convert.ToDouble(Me.StringOption2)
                    End If
                    If i = 2 Then
                        dsTableInfo.Rows(2).Item(2) = Convert.ToDouble(Me.StringOption3)
                    End If
                    If i = 3 Then
                        dsTableInfo.Rows(3).Item(2) = Convert.ToDouble(Me.StringOption4)
                    End If
                    If i = 4 Then
                        dsTableInfo.Rows(4).Item(2) = Convert.ToDouble(Me.StringOption5)
                    End If
                    If i = 5 Then
                        dsTableInfo.Rows(5).Item(2) = Convert.ToDouble(Me.StringOption6)
                    End If
                    If i = 6 Then
                        dsTableInfo.Rows(6).Item(2) = Convert.ToDouble(Me.StringOption7)
                    End If
                    If i = 7 Then
                        dsTableInfo.Rows(7).Item(2) = Convert.ToDouble(Me.StringOption8)
                    End If
                    If i = 8 Then
                        dsTableInfo.Rows(8).Item(2) = Convert.ToDouble(Me.StringOption9)
                    End If

                Next
                ' Each total is tested against every band with both bounds exclusive. With the
                ' default bands, a total of 1200 falls in 1000.01-1500 and takes row 2's rate, and
                ' if bands overlap the last matching one wins. A total matching no band keeps its
                ' 0.0 placeholder and gets no report line or payment.
                For Each dr As DataRow In dsb.Tables(0).Rows
                    For Each di As DataRow In dsTableInfo.Rows
                        If dr.Item(0) > di.Item(0) And dr.Item(0) < di.Item(1) Then
                            If Opertype = 1 Then
                                ' Opertype 1 pays the band's value itself, so a rate of 5 gives
                                ' 5.00 whatever the total.
                                dr.Item(3) = Math.Round(di.Item(2), 2)
                            Else
                                ' Opertype 2 pays a percent of the total, so 1200 with a rate of 5
                                ' gives 1200 * 5 / 100 = 60.00.
                                dr.Item(3) = Math.Round(dr.Item(0) * (di.Item(2) / 100), 2)
                            End If

                        End If
                    Next
                Next

                ' The report name is year.month.day_hour.minute without zero padding. A second run
                ' in the same minute overwrites the file, since the writer does not append.
                Dim FileName As String = GlobalExchangeFolder + "\AddedBonuses_" + Today.Year.ToString + "." + Today.Month.ToString + "." + Today.Day.ToString + "_" + Now.Hour.ToString + "." + Now.Minute.ToString + ".txt"
                Dim sr As New System.IO.StreamWriter(FileName, False, Encoding.GetEncoding(1251))
                Dim TDate As DateTime = Today
                Dim DateIns As String = Format(TDate, "yyyy-MM-dd")
                Dim DateAndTime As String = Format(DateIns, "yyyy-MM-dd HH:mm:ss")

                ' The report is CSV with this header, and only partners with a positive bonus get
                ' a line.
                sr.WriteLine("Total,Company,Phone,Bonus")
                For Each dr As DataRow In dsb.Tables(0).Rows
                    If dr.Item(3) > 0 Then
                        ' The invariant culture keeps "." as the decimal separator, so the numbers
                        ' cannot clash with the comma delimiter here or with SQL syntax in the
                        ' insert below.
                        sr.WriteLine(Convert.ToString(dr.Item(0), Globalization.CultureInfo.InvariantCulture) + "," + dr.Item(1).ToString + "," + dr.Item(4).ToString + "," + Convert.ToString(dr.Item(3), Globalization.CultureInfo.InvariantCulture))
                        ' Inserts one payment row per bonus. It has OperType 36, the partner ID
                        ' from column 2, the bonus as Qtty, and getdate() for Date and
                        ' UserRealTime. TransactionNumber gets a fixed text and EndDate gets
                        ' today's date as yyyy-MM-dd.
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("insert into payments (Acct,OperType,PartnerID,Qtty,Mode,[Sign],[Date],UserID,ObjectID,UserRealTime,Type,TransactionNumber,EndDate) values (0,36," + dr.Item(2).ToString + "," + Convert.ToString(dr.Item(3), Globalization.CultureInfo.InvariantCulture) + ",1,1,getdate(),1,1,getdate(),1,'Месечни бонуси','" + DateIns + "')")
                    End If
                Next
                sr.Close()
                ' On success the message is set and the server is stopped, so one call performs
                ' one complete run.
                ServerMessage = Successful
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                System.GC.Collect()
            Catch x As Exception
                Managers.Logger.RegisterMessage(Me, x)
                ServerMessage = MsgError & vbCrLf & x.Message
                MyBase.StopWorking()
                Me.StopWorking()
                myTimer.Stop()
                System.GC.Collect()
                Exit Sub
            End Try
            ' This is reached only when the inner block finishes without an early return or an
            ' exception.
            ServerActiveState = ServerActiveState.Stopped

            System.GC.Collect()
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the encoding, then, only if the server is not already Started, either runs the charge
    ''' at once or arms myTimer according to StartTypeSendData.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

            Try
                ' Started prevents a second start while the timer is armed, and StopWorking clears
                ' it.
                If Not Started Then
                    Started = True
                    GlobalData.WHProInit(True)
                    Try
                        Select Case StartTypeSendData
                            ' WithServerStart runs the charge synchronously on the calling thread
                            ' before StartWorking returns, and then stops the server.
                            Case StartTypes.WithServerStart
                                AddAdvancePayments()
                                myTimer.Stop()
                                MyBase.StopWorking()
                                Me.StopWorking()
                                ServerActiveState = ServerActiveState.ServerError
                                Exit Sub
                            Case StartTypes.Cycle
                                ' The interval is SendDataInterval in minutes (e.g. 15 gives
                                ' 900000 ms).
                                myTimer.Interval = If(StartTypeSendData = StartTypes.Cycle, Me.SendDataInterval * 60000, 60000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.EveryDayAtExactTime
                                ' Polling every second lets myTimer_Tick catch the exact HH:mm:ss
                                ' match.
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.ExactDateTime
                                myTimer.Interval = 1000
                                myTimer.Enabled = True
                                myTimer.Start()
                        End Select
                        Managers.Logger.RegisterMessage(Me, "Started")
                        System.GC.Collect()
                    Catch InnerEx As Exception
                        ' A failure while arming the timer sets Started back to False, so a later
                        ' StartWorking call can try again.
                        Managers.Logger.RegisterMessage(Me, InnerEx)
                        ServerMessage = MsgError + vbCrLf + InnerEx.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = ServerActiveState.ServerError
                        Started = False
                        Exit Sub
                    End Try
                    ServerActiveState = ServerActiveState.Stopped
                End If
            Catch InnerEx As Exception
                Managers.Logger.RegisterMessage(Me, InnerEx)
                ServerActiveState = ServerActiveState.ServerError
                Me.StopWorking()
                Started = False
            End Try

        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only while Started and clears it at once, so the repeated StopWorking calls in
    ''' AddAdvancePayments and StartWorking do nothing here after the first one.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                System.GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.ServerError
            End If
        Catch Ex As Exception
            Managers.Logger.RegisterMessage(Me, Ex)
        End Try
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' This name is the key for every GlobalTranslateManager lookup in this class, so changing it
    ''' changes where all the labels set in the constructor are stored.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
End Class
