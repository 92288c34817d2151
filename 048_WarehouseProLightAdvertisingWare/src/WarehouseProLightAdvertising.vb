' Runs a timed export for a light-advertising display: it reads goods and their priceout2 value
' from the application database, fills eight footer templates and writes each result to file0.txt
' through file7.txt in the exchange folder. StartWorking chooses how runs are triggered: once at
' start, on a cycle, or when the clock matches a set time. myTimer's Elapsed handler calls
' ExportData, which stops the timer while it works and restarts it afterwards. ExportData takes
' its templates and goods group either from the server settings or, when BoolOption0 is set, from
' applicationlog rows, and FindGoodsGroups then turns the group into a SQL filter. CheckScripts
' fills each template's placeholders, taking goods rows in turn through the shared dt and cnt
' fields, and uses the localized month names set in the constructor.
#Region " Imports "

Imports JalreTia.ServerActiveState
Imports JalreTia.FileTypes
Imports JalreTia
Imports System.IO
Imports Telbebex.Data
Imports System.Data.SqlClient
Imports Telbebex.CommonLibrary
Imports System.Threading.Thread
Imports Microsoft.Win32
Imports System.Text
Imports System.Math
Imports System.Reflection
#End Region

#Region " Definitions "
''' <summary>
''' Настройки на комуникационния сървър
''' </summary>
Public Class WarehouseProLightAdvertising
    Inherits DeviceServer

#Region "Properties"
    ''' <summary>
    ''' Returned by ToString, so it is also the key under which the constructor registers this
    ''' server's setting labels.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Light Advertising"
    ''' <summary>
    ''' Assigned in StartWorking from the ServerEncoding setting through
    ''' GlobalData.EncodingDictionary; being Shared, it holds the value from whichever instance
    ''' started last.
    ''' </summary>
    Private Shared defString As Encoding

#End Region

#Region " Variables "

    ''' <summary>
    ''' Goods rows from the latest export, with the chosen ID field in column 0 and priceout2 in
    ''' column 1; CheckScripts reads it by row index.
    ''' </summary>
    Dim dt As DataTable = New DataTable
    ''' <summary>
    ''' Row count of dt and the index of the next goods row to place; ExportData resets cnt to 0 on
    ''' each run, and CheckScripts advances it by one for each template that takes a row.
    ''' </summary>
    Dim dtrows As Short = 0
    Dim cnt As Short = 0

    ' Localizarion Strings
    Dim Culture As String = ""
    ''' <summary>
    ''' These localized messages and the month names below are filled in the constructor only for
    ''' the bg, en, ru and ro UI cultures; under any other culture they stay empty, so errors show
    ''' only the exception text and month placeholders become empty.
    ''' </summary>
    Dim NoSupportServerMsg As String = ""
    Dim NoSupportMethod As String = ""
    Dim MsgNoChoosenFilePath As String = ""
    Dim Errormsg As String = ""
    Dim StrOpertype As String = ""
    Dim strNoScript As String = ""
    Dim strAttention As String = ""
    Dim StrOfficialCharge As String = ""
    ''' <summary>
    ''' SQL filter fragment built by FindGoodsGroups and appended to the goods query; it keeps its
    ''' value between runs.
    ''' </summary>
    Dim GlobalGoodsGroupsIDs As String = ""

    Dim StrJanuary As String = ""
    Dim StrFebruary As String = ""
    Dim StrMarch As String = ""
    Dim StrApril As String = ""
    Dim StrMay As String = ""
    Dim StrJune As String = ""
    Dim StrJuly As String = ""
    Dim StrAugust As String = ""
    Dim StrSeptember As String = ""
    Dim StrOctober As String = ""
    Dim StrNovember As String = ""
    Dim StrDecember As String = ""
    ''' <summary>
    ''' The eight footer templates used by the current export, one per output file; ExportData fills
    ''' them either from the database or from StringOption0-7.
    ''' </summary>
    Dim NewStringOption0 As String = ""
    Dim NewStringOption1 As String = ""
    Dim NewStringOption2 As String = ""
    Dim NewStringOption3 As String = ""
    Dim NewStringOption4 As String = ""
    Dim NewStringOption5 As String = ""
    Dim NewStringOption6 As String = ""
    Dim NewStringOption7 As String = ""
    ''' <summary>
    ''' Group code read from applicationlog; FindGoodsGroups uses it in place of the GoodsGroup
    ''' setting when BoolOption0 is set.
    ''' </summary>
    Dim NewGoodsGroup As String = ""


    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, so myTimer_Tick runs apart
    ''' from the thread that called StartWorking; StartWorking sets the interval for each start
    ''' type.
    ''' </summary>
    WithEvents myTimer As New System.Timers.Timer
#End Region

#Region " Shared "

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Нов сървър
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The underscore flags are base-class fields, one per setting name; those set True include
        ' every setting this class reads, such as GoodsGroup, GlobalExchangeFolder,
        ' GetDataInterval, StartTypeGetData, TimeToGetData, StringOption0-7, BoolOption0 and
        ' GoodsIDField.
        _FileType = False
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
        _StartDate = False
        _EndDate = False
        _GoodsGroup = True
        _GoodsGroupList = False
        _GlobalExchangeFolder = True
        _SendDataInterval = False
        _GetDataInterval = True
        _StartTypeGetData = True
        _StartTypeSendData = False
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = True
        _TimeToSendData = False
        _OnlyTimeToGetData = True
        _OnlyTimeToSendData = False

        _OptionList = False
        _StringOption0 = True
        _StringOption1 = True
        _StringOption2 = True
        _StringOption3 = True
        _StringOption4 = True
        _StringOption5 = True
        _StringOption6 = True
        _StringOption7 = True

        _BoolOption0 = True
        _GoodsIDField = True
        LicenseRequired = True
        ' Език
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption0", "Footer0")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption0", "Footer0")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption0", "Footer0")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption0", "Footer0")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption1", "Footer1")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption1", "Footer1")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption1", "Footer1")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption1", "Footer1")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption2", "Footer2")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption2", "Footer2")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption2", "Footer2")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption2", "Footer2")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption3", "Footer3")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption3", "Footer3")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption3", "Footer3")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption3", "Footer3")

        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption4", "Footer4")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption4", "Footer4")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption4", "Footer4")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption4", "Footer4")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption5", "Footer5")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption5", "Footer5")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption5", "Footer5")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption5", "Footer5")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption6", "Footer6")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption6", "Footer6")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption6", "Footer6")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption6", "Footer6")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption7", "Footer7")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption7", "Footer7")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption7", "Footer7")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption7", "Footer7")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("GoodsIDField", "Информация от поле")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("GoodsIDField", "Information from field")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("GoodsIDField", "Информация поля")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("GoodsIDField")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("GoodsIDField", "Informații din domeniul")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("BoolOption0", "Настройки от базата данни")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("BoolOption0", "Settings from database")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("BoolOption0", "Настройка с базы данных")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("BoolOption0")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("BoolOption0", "Setări de bază de date")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("GlobalExchangeFolder")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("GlobalExchangeFolder", "Местоположение на файловете")
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("GlobalExchangeFolder")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("GlobalExchangeFolder", "Place files in location")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("GlobalExchangeFolder")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("GlobalExchangeFolder", "Расположение файлов")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("GlobalExchangeFolder")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("GlobalExchangeFolder", "Locul de amplasare a fișierelor")
        ' Only the parent culture is compared, so bg-BG and en-US pick the bg and en blocks, while
        ' a neutral culture such as plain en has the invariant culture as its parent and matches
        ' none; the four checks are independent and at most one matches.
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"
            NoSupportServerMsg = "Тази функция работи само с бази данни тип MS SQL Server"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            strAttention = "Внимание!"

            StrJanuary = "януари"
            StrFebruary = "февруари"
            StrMarch = "март"
            StrApril = "април"
            StrMay = "май"
            StrJune = "юни"
            StrJuly = "юли"
            StrAugust = "август"
            StrSeptember = "септември"
            StrOctober = "октомври"
            StrNovember = "ноември"
            StrDecember = "декември"
            MsgNoChoosenFilePath = "Няма избран път за местоположение на файловете"

        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"
            NoSupportServerMsg = "This function work only with database type MS SQL Server"
            Errormsg = "An error has occurred, a description of the error:"
            strAttention = "Attention!"

            StrJanuary = "january"
            StrFebruary = "february"
            StrMarch = "march"
            StrApril = "april"
            StrMay = "may"
            StrJune = "june"
            StrJuly = "july"
            StrAugust = "august"
            StrSeptember = "september"
            StrOctober = "october"
            StrNovember = "november"
            StrDecember = "december"
            MsgNoChoosenFilePath = "There is no set location for files!"

        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Culture = "RU"
            NoSupportServerMsg = "Эта функция работает только с базами данных MS SQL Server"
            Errormsg = "Произошла ошибка, описание ошибки:"
            strAttention = "Внимание!"

            StrJanuary = "январь"
            StrFebruary = "февраль"
            StrMarch = "март"
            StrApril = "апрель"
            StrMay = "май"
            StrJune = "июнь"
            StrJuly = "июль"
            StrAugust = "август"
            StrSeptember = "сентябрь"
            StrOctober = "октябрь"
            StrNovember = "ноябрь"
            StrDecember = "декабрь"
            MsgNoChoosenFilePath = "Нет выбраной директории для расположения файлов"

        End If
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"
            NoSupportServerMsg = "Această caracteristică funcționează numai cu baze de date MS SQL Server"
            Errormsg = "A apărut o eroare, descriere eroare:"
            strAttention = "Atenție!"

            StrJanuary = "ianuarie"
            StrFebruary = "februarie"
            StrMarch = "martie"
            StrApril = "aprilie"
            StrMay = "mai"
            StrJune = "iunie"
            StrJuly = "iulie"
            StrAugust = "august"
            StrSeptember = "septembrie"
            StrOctober = "octombrie"
            StrNovember = "noiembrie"
            StrDecember = "decembrie"
            MsgNoChoosenFilePath = "Nu există nici o modalitate de a stabili fișiere locație"

        End If
        Initialize()
        'CheckReports
        CheckforReports()
        ' Declares the two operation types, the network interface and the TXT file type this
        ' server supports.
        DocumentTypes =
        New List(Of MIOperation) From {
            MIOperation.Price, MIOperation.SaleRations
        }
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.Network}

        MyBase.SetCulture()

        ' Called with True here and again in StartWorking, before any export queries
        ' GlobalData.WHPro.dbApp.
        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of FileTypes) From {
                    JalreTia.FileTypes.TXT}
    End Sub
    ''' <summary>
    ''' Builds a list with one checkbox item and publishes it through GlobalData.ListViewOption; the
    ''' code shown here creates the list but never reads its check state back.
    ''' </summary>
    Public Overrides Sub Initialize()

        Dim lvOption As New System.Windows.Forms.ListView
        lvOption.Items.Add("Стоки от избраната група")
        lvOption.CheckBoxes = True
        lvOption.MultiSelect = False
        lvOption.Scrollable = True
        lvOption.Height = 200
        lvOption.View = System.Windows.Forms.View.List
        GlobalData.ListViewOption = lvOption
    End Sub

    ''' <summary>
    ''' Copies two report files into the UsersReports folder of the host installation, taking them
    ''' from embedded resources in the UI language, but only where a file is not already there. The
    ''' 64-bit folder is tried first and, when its executable exists, the method ends without
    ''' looking at the x86 folder. Under a culture other than bg, en, ru or ro no resource is chosen
    ''' and the write throws; the empty Catch absorbs that, as it does a missing UsersReports
    ''' folder.
    ''' </summary>
    Sub CheckforReports()
        Dim datapath As String = ""
        Dim arrM998 As Byte()
        Dim arrM997 As Byte()
        Dim arrU998 As Byte()
        Dim arrU997 As Byte()

        Try
            If File.Exists("C:\Program Files\Telbebex\Warehouse Pro\Telbebex Warehouse.exe") Then
                ''64bit
                datapath = "C:\Program Files\Telbebex\Warehouse Pro"

                ' Existing files are left as they are, so repeated constructions write each file
                ' at most once per folder.
                If Not File.Exists("C:\Program Files\Telbebex\Warehouse Pro\UsersReports\Client998_LightAdvertising.mur") Then

                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
                        arrU998 = My.Resources.Client998_LightAdvertisingBG
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
                        arrU998 = My.Resources.Client998_LightAdvertisingEN
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
                        arrU998 = My.Resources.Client998_LightAdvertisingRU
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
                        arrU998 = My.Resources.Client998_LightAdvertisingRO
                    End If
                    File.WriteAllBytes(datapath & "\UsersReports\Client998_LightAdvertising.mur", arrU998)
                End If
                If Not File.Exists("C:\Program Files\Telbebex\Warehouse Pro\UsersReports\Client997_ReportLightAdvertising.mur") Then

                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
                        arrU997 = My.Resources.Client997_ReportLightAdvertisingBG
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
                        arrU997 = My.Resources.Client997_ReportLightAdvertisingEN
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
                        arrU997 = My.Resources.Client997_ReportLightAdvertisingRU
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
                        arrU997 = My.Resources.Client997_ReportLightAdvertisingRO
                    End If
                    File.WriteAllBytes(datapath & "\UsersReports\Client997_ReportLightAdvertising.mur", arrU997)
                End If
                Exit Sub
            End If


            ' The x86 install is detected by a resource dictionary file rather than by the
            ' executable used for the 64-bit check.
            If File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\Resources\Dictionary.bg.xml") Then
                ''32 bit
                datapath = "C:\Program files (x86)\Telbebex\Warehouse Pro"


                If Not File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\UsersReports\Client998_LightAdvertising.mur") Then

                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
                        arrM998 = My.Resources.Client998_LightAdvertisingBG
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
                        arrM998 = My.Resources.Client998_LightAdvertisingEN
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
                        arrM998 = My.Resources.Client998_LightAdvertisingRU
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
                        arrM998 = My.Resources.Client998_LightAdvertisingRO
                    End If
                    File.WriteAllBytes(datapath & "\UsersReports\Client998_LightAdvertising.mur", arrM998)
                End If
                If Not File.Exists("C:\Program files (x86)\Telbebex\Warehouse Pro\UsersReports\Client997_ReportLightAdvertising.mur") Then

                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
                        arrM997 = My.Resources.Client997_ReportLightAdvertisingBG
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
                        arrM997 = My.Resources.Client997_ReportLightAdvertisingEN
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
                        arrM997 = My.Resources.Client997_ReportLightAdvertisingRU
                    End If
                    If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
                        arrM997 = My.Resources.Client997_ReportLightAdvertisingRO
                    End If
                    File.WriteAllBytes(datapath & "\UsersReports\Client997_ReportLightAdvertising.mur", arrM997)
                End If
                Exit Sub
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fires about once a second for the exact-time modes and every GetDataInterval minutes for
    ''' Cycle. The exact-time modes compare formatted strings to the second, so an export runs only
    ''' when a tick falls in the matching second: a TimeToGetData of 08:30:00 triggers on the tick
    ''' whose Now formats as 08:30:00, and a tick that skips that second misses the run. Any
    ''' exception stops the timer and the server.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles myTimer.Elapsed
        Try
            Select Case StartTypeGetData
                Case StartTypes.Cycle
                    ExportData()
                Case StartTypes.EveryDayAtExactTime
                    ' Only the time of day is compared, so this matches once per day; the date
                    ' part of TimeToGetData plays no part.
                    If DateTime.Now.ToString("HH:mm:ss") = TimeToGetData.ToString("HH:mm:ss") Then
                        ExportData()
                    End If
                Case StartTypes.ExactDateTime
                    ' Date and time are both compared, so this matches at most once.
                    If TimeToGetData.ToString("dd/MM/yyyy HH:mm:ss") = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") Then
                        ExportData()
                    End If
            End Select

            GC.Collect()
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = Errormsg & Chr(13) & Chr(10) & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = Stopped
        End Try
        GC.Collect()

    End Sub
    ''' <summary>
    ''' Builds GlobalGoodsGroupsIDs as " and abs(goods.groupid) in (id) " for one group. With
    ''' BoolOption0 set, the id is looked up by goods group code from NewGoodsGroup; otherwise it is
    ''' looked up by name from the GoodsGroup setting. Single quotes in the value are doubled before
    ''' it goes into the query text.
    ''' </summary>
    Private Sub FindGoodsGroups()
        Dim Ggroup As String = ""
        If BoolOption0 = True Then
            GlobalGoodsGroupsIDs = " and abs(goods.groupid) in ("
            Dim intGroupidSQLCMD As Integer
            intGroupidSQLCMD = CInt(
                    GlobalData.WHPro.dbApp.ExecuteScalar(
                        "select id from goodsgroups where code like '" + Trim(NewGoodsGroup).Replace("'", "''").ToString() + "' "))
            ' The id passes through CInt, so the fragment holds one integer; id 12 gives " and
            ' abs(goods.groupid) in (12) ".
            GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs + intGroupidSQLCMD.ToString & ") "
            Exit Sub
        End If
        Ggroup = GoodsGroup
        ' An empty GoodsGroup leaves GlobalGoodsGroupsIDs as it was: empty until a filter is first
        ' built, and otherwise the filter from the last run that set one.
        If GoodsGroup = "" Then
            Exit Sub
        End If

        GlobalGoodsGroupsIDs = " and abs(goods.groupid) in ("
        Dim intGroupidSQL As Integer
        intGroupidSQL = CInt(
                GlobalData.WHPro.dbApp.ExecuteScalar(
                    "select id from goodsgroups where name like '" + Ggroup.ToString().Replace("'", "''") + "' "))
        GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs + intGroupidSQL.ToString & ") "


    End Sub

    ''' <summary>
    ''' Loads the footer templates and the goods group code from applicationlog rows whose source is
    ''' 'Light Advertising system'. Each message starting with Footer is matched to a slot by a
    ''' case-insensitive search for footer0 to footer7, and its prefix is removed, so "Footer3=
    ''' Sale" fills NewStringOption3 with "Sale". When several rows match one slot, the last row
    ''' read wins; slots with no row keep their value from the previous run.
    ''' </summary>
    Private Sub ReadSettingsFromDatabase()
        ' A local table, so the goods rows in the dt field are not replaced while settings are
        ' read.
        Dim dt As New DataTable
        dt =
        GlobalData.WHPro.dbApp.ExecuteDataset(
            "select message from applicationlog where MessageSource like 'Light Advertising system' and message like 'Footer%'").Tables(
            0)
        If dt.Rows.Count > 0 Then
            For i As Short = 0 To dt.Rows.Count - 1
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer0") Then
                    NewStringOption0 = Replace(dt.Rows(i).Item(0).ToString(), "Footer0= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer1") Then
                    NewStringOption1 = Replace(dt.Rows(i).Item(0).ToString(), "Footer1= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer2") Then
                    NewStringOption2 = Replace(dt.Rows(i).Item(0).ToString(), "Footer2= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer3") Then
                    NewStringOption3 = Replace(dt.Rows(i).Item(0).ToString(), "Footer3= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer4") Then
                    NewStringOption4 = Replace(dt.Rows(i).Item(0).ToString(), "Footer4= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer5") Then
                    NewStringOption5 = Replace(dt.Rows(i).Item(0).ToString(), "Footer5= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer6") Then
                    NewStringOption6 = Replace(dt.Rows(i).Item(0).ToString(), "Footer6= ", "")
                End If
                If dt.Rows(i).Item(0).ToString().ToLower().Contains("footer7") Then
                    NewStringOption7 = Replace(dt.Rows(i).Item(0).ToString(), "Footer7= ", "")
                End If
            Next
        End If
        NewGoodsGroup =
        CStr(GlobalData.WHPro.dbApp.ExecuteScalar("select message from applicationlog where messagesource like 'Light Advertising system' and message like 'GoodGroup:%'"))
        ' Strips the "GoodGroup: " prefix, so a message "GoodGroup: 0042" leaves "0042" for
        ' FindGoodsGroups to look up by code.
        NewGoodsGroup = Replace(NewGoodsGroup, "GoodGroup: ", "")
    End Sub
    ''' <summary>
    ''' Performs one export run: it stops the timer, marks the server Working, checks the exchange
    ''' folder, settles the eight templates, builds the group filter, reads the goods and writes
    ''' file0.txt to file7.txt. The timer restarts at the end only while Started is True;
    ''' StartWorking's WithServerStart branch stops it again right after its single run. Any failure
    ''' logs the exception, shows it in ServerMessage and stops the server.
    ''' </summary>
    Private Sub ExportData()
        Try
            ' Stopping first keeps further Elapsed events from starting a second export while this
            ' one is still writing.
            myTimer.Stop()
            ServerActiveState = ServerActiveState.Working
            ' A folder that is empty or a single space ends the run with a message and stops the
            ' server.
            If (GlobalExchangeFolder = "" Or GlobalExchangeFolder = " ") Then
                ServerMessage = MsgNoChoosenFilePath
                StopWorking()
                Exit Sub
            End If
            ' With BoolOption0 the database values are also written back into StringOption0-7;
            ' otherwise the settings are copied into the NewStringOption fields, so after this
            ' branch both sets hold the same eight templates.
            If BoolOption0 Then
                ReadSettingsFromDatabase()
                StringOption0 = NewStringOption0
                StringOption1 = NewStringOption1
                StringOption2 = NewStringOption2
                StringOption3 = NewStringOption3
                StringOption4 = NewStringOption4
                StringOption5 = NewStringOption5
                StringOption6 = NewStringOption6
                StringOption7 = NewStringOption7
            Else
                NewStringOption0 = StringOption0
                NewStringOption1 = StringOption1
                NewStringOption2 = StringOption2
                NewStringOption3 = StringOption3
                NewStringOption4 = StringOption4
                NewStringOption5 = StringOption5
                NewStringOption6 = StringOption6
                NewStringOption7 = StringOption7
            End If
            ' Must run before the goods query, which appends GlobalGoodsGroupsIDs as it stands.
            FindGoodsGroups()
            ' The where 1=1 lets the group fragment, which begins with " and", be appended or left
            ' off without changing the query's shape; the GoodsIDField setting names column 0 and
            ' priceout2 is column 1, the two columns CheckScripts uses.
            dt =
            GlobalData.WHPro.dbApp.ExecuteDataset(
                "select " + GoodsIDField.ToString + ",priceout2 from goods where 1=1 " + GlobalGoodsGroupsIDs +
                " ").Tables(0)
            dtrows = dt.Rows.Count
            ' cnt is reset here and read again for every CheckScripts call below, so the files
            ' share one running row position. With three goods rows and <itemname> in templates 0,
            ' 1 and 3, file0 gets row 0, file1 row 1 and file3 row 2, and any later template with
            ' <itemname> has its placeholders removed.
            cnt = 0
            ' Append is False, so every run replaces the file's previous contents; the text is
            ' written with Encoding.Default rather than the encoding held in defString.
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file0.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption0, dtrows, cnt))

            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file1.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption1, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file2.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption2, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file3.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption3, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file4.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption4, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file5.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption5, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file6.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption6, dtrows, cnt))
            End Using
            Using sw As StreamWriter = New StreamWriter(GlobalExchangeFolder + "\file7.txt", False, Encoding.Default)
                sw.WriteLine(CheckScripts(NewStringOption7, dtrows, cnt))
            End Using
            ' Restarted only while Started is set, so a run that follows StopWorking leaves the
            ' timer stopped.
            If Started Then myTimer.Start()
            ServerActiveState = Idle
            GC.Collect()
        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
            ServerMessage = Errormsg & Chr(13) & Chr(10) & ex.Message
            ' Stops the base server and then this class; StopWorking acts only while Started is
            ' still True, so it logs Stopped at most once per start.
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            GC.Collect()
        End Try

    End Sub
    ''' <summary>
    ''' Fills one footer template. If the template contains &lt;itemname&gt; and a goods row remains
    ''' at index cnt1, &lt;itemname&gt; and &lt;itemprice&gt; become column 0 and column 1 of that
    ''' row and the shared cnt field advances; if no row remains, both placeholders are removed.
    ''' &lt;itemprice&gt; is handled only when &lt;itemname&gt; is also present. Then &lt;today&gt;,
    ''' &lt;currentweek&gt;, &lt;nextweek&gt;, &lt;currentmonth&gt; and &lt;nextmonth&gt; are
    ''' replaced by dates formatted dd.MM.yyyy or by localized month names.
    ''' </summary>
    Private Function CheckScripts(ByVal StringOption As String, ByVal dtrows As Integer, ByVal cnt1 As Integer) _
        As String
        Dim StrFooter As String = StringOption
        If StringOption.ToLower().Contains("<itemname>") Then
            If StringOption.ToLower().Contains("<itemname>") And dtrows > cnt1 Then
                StrFooter = Replace(Replace(StringOption, "<itemname>", dt.Rows(cnt1)(0).ToString()), "<itemprice>",
                                    dt.Rows(cnt1)(1).ToString())
                ' Increments the field cnt, not the parameter, so the next call made by ExportData
                ' receives the following row index.
                cnt = cnt + 1
            Else
                StrFooter = Replace(Replace(StringOption, "<itemname>", ""), "<itemprice>", "")
            End If
        End If
        If StrFooter.ToLower().Contains("<today>") Then
            ' The dots are literal, giving a two-digit day, two-digit month and four-digit year.
            StrFooter = Replace(StrFooter, "<today>", DateTime.Today.ToString("dd.MM.yyyy"))
        End If
        If StrFooter.ToLower().Contains("<currentweek>") Then
            StrFooter = Replace(StrFooter, "<currentweek>", CurrentWeek())
        End If
        If StrFooter.ToLower().Contains("<nextweek>") Then
            StrFooter = Replace(StrFooter, "<nextweek>", NextWeek())
        End If
        If StrFooter.ToLower().Contains("<currentmonth>") Then
            StrFooter = Replace(StrFooter, "<currentmonth>", CurrentMonth())
        End If
        If StrFooter.ToLower().Contains("<nextmonth>") Then
            StrFooter = Replace(StrFooter, "<nextmonth>", NextMonth())
        End If

        Return StrFooter
    End Function
    ''' <summary>
    ''' Returns the Monday-to-Sunday range containing today: on a Wednesday (DayOfWeek 3) the start
    ''' is today minus 2 days and the end is today plus 4. On a Sunday DayOfWeek is 0, so the range
    ''' runs from tomorrow to seven days ahead.
    ''' </summary>
    Private Function CurrentWeek() As String

        Return _
        DateAdd(DateInterval.Day, (0 - CInt(DateTime.Now.DayOfWeek)) + 1, DateTime.Now).ToString("dd.MM.yyyy") & " - " & _
        DateAdd(DateInterval.Day, (7 - CInt(DateTime.Now.DayOfWeek)), DateTime.Now).ToString("dd.MM.yyyy")
    End Function
    ''' <summary>
    ''' Shifts both ends of CurrentWeek's range by seven days: on a Wednesday it runs from 5 to 11
    ''' days ahead, the following Monday to Sunday.
    ''' </summary>
    Private Function NextWeek() As String
        Return _
        DateAdd(DateInterval.Day, (8 - CInt(DateTime.Now.DayOfWeek)), DateTime.Now).ToString("dd.MM.yyyy") & " - " & _
        DateAdd(DateInterval.Day, (14 - CInt(DateTime.Now.DayOfWeek)), DateTime.Now).ToString("dd.MM.yyyy")
    End Function
    ''' <summary>
    ''' Maps the current month number to the localized name set in the constructor; under an
    ''' unsupported culture the name is empty.
    ''' </summary>
    Private Function CurrentMonth() As String
        Dim str As String = ""
        Select Case DateTime.Now.Month
            Case 1
                str = StrJanuary
            Case 2
                str = StrFebruary
            Case 3
                str = StrMarch
            Case 4
                str = StrApril
            Case 5
                str = StrMay
            Case 6
                str = StrJune
            Case 7
                str = StrJuly
            Case 8
                str = StrAugust
            Case 9
                str = StrSeptember
            Case 10
                str = StrOctober
            Case 11
                str = StrNovember
            Case 12
                str = StrDecember
        End Select
        Return str
    End Function
    Private Function NextMonth() As String
        Dim str As String = ""
        ' DateAdd by one month wraps December to January, so in December this returns StrJanuary.
        Select Case DateAdd(DateInterval.Month, 1, DateTime.Now).Month
            Case 1
                str = StrJanuary
            Case 2
                str = StrFebruary
            Case 3
                str = StrMarch
            Case 4
                str = StrApril
            Case 5
                str = StrMay
            Case 6
                str = StrJune
            Case 7
                str = StrJuly
            Case 8
                str = StrAugust
            Case 9
                str = StrSeptember
            Case 10
                str = StrOctober
            Case 11
                str = StrNovember
            Case 12
                str = StrDecember
        End Select
        Return str
    End Function


    ''' <summary>
    ''' Starts the server once: after the base start and the encoding lookup, it returns at once if
    ''' Started is already True. WithServerStart runs a single export and then stops everything;
    ''' Cycle ticks every GetDataInterval minutes, so 5 gives 300000 ms; the exact-time modes tick
    ''' every second and leave the clock comparison to myTimer_Tick. A failure while arming the
    ''' timer resets Started to False, so a later call can try again.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()

            ' Get encoding descriptor
            defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

            Try
                If (Started = True) Then
                    Exit Sub
                End If

                ' Set before the export so that ExportData's final check restarts the timer and
                ' StopWorking, which acts only when Started is True, can shut the server down.
                Started = True

                ' Force WarehousePro initialization
                GlobalData.WHProInit(True)

                Try
                    Select Case StartTypeGetData
                        Case StartTypes.WithServerStart

                            ExportData()
                            ' ExportData restarted the timer because Started is True, so it is
                            ' stopped here before the server shuts down.
                            myTimer.Stop()
                            MyBase.StopWorking()
                            StopWorking()

                            ServerActiveState = Stopped
                            Exit Sub

                        Case StartTypes.Cycle

                            ' For Cycle the interval is GetDataInterval minutes in milliseconds;
                            ' the first export comes after one full interval, not at start.
                            myTimer.Interval = If(StartTypeGetData = StartTypes.Cycle, GetDataInterval * 60000, 60000)
                            myTimer.Enabled = True
                            myTimer.Start()

                        Case StartTypes.ExactDateTime

                            myTimer.Interval = 1000
                            myTimer.Enabled = True
                            myTimer.Start()


                        Case StartTypes.EveryDayAtExactTime

                            myTimer.Interval = 1000
                            myTimer.Enabled = True
                            myTimer.Start()
                    End Select
                    JalreTia.Managers.Logger.RegisterMessage(Me, "Started")
                    GC.Collect()
                Catch ex As Exception
                    JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                    ServerMessage = "Error:" & Chr(13) & Chr(10) & ex.Message
                    myTimer.Stop()
                    MyBase.StopWorking()
                    ServerActiveState = Stopped

                    Started = False

                    Exit Sub

                End Try

                ' Reached only by the timed modes; WithServerStart has already returned.
                ServerActiveState = Idle

            Catch ex As Exception
                JalreTia.Managers.Logger.RegisterMessage(Me, ex)
                ServerActiveState = Stopped
                StopWorking()
                Started = False
            End Try

        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Спира сървъра
    ''' </summary>
    Public Overrides Sub StopWorking()

        ' Acts only when Started is True, so calls after the first leave the state alone and log
        ' Stopped only once per start.
        Try

            If (Started = True) Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                JalreTia.Managers.Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = Stopped

            End If

        Catch ex As Exception
            JalreTia.Managers.Logger.RegisterMessage(Me, ex)

        End Try

        GC.Collect()

    End Sub

    ''' <summary>
    ''' The returned constant also serves the constructor as the key for this server's translation
    ''' entries.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

#End Region

#Region "IDisposable"

#End Region


End Class
#End Region
