#Region " File Name "
' <FileName>WarehouseProGoodsOptimizer.vb</FileName>
#End Region

#Region " Imports "

Imports System
Imports System.Text
Imports System.Data
Imports System.Threading
Imports System.Windows.Forms
Imports JalreTia
Imports JalreTia.GlobalData
Imports JalreTia.Managers

#End Region
 
#Region " Summary "

''' <summary>
''' Defines the <see cref="WarehouseProGoodsOptimizer"/> object and provides funtionality to processes goods optimization. 
''' <note type="important">Inherirs the <see cref="DeviceServer"/> object.</note>
''' </summary>

#End Region

''' <summary>
''' Runs as a DeviceServer that reads the one optimization option ticked in the option list and
''' rewrites flags on goods rows in the warehouse database, either on a timer or once at start. The
''' constructor sets which settings apply and calls Initialize, which publishes the culture-specific
''' option ListView. StartWorking picks the localized message texts, rejects more than one selection
''' and starts the timer. Each tick (or the single run at start) calls CheckForOpertypesFromList to
''' turn the selected text into GlobalOpertype, then Optimize, which uses FindGoodsGroups to build a
''' group filter that its queries splice in before their own conditions. Results and errors are
''' reported through ServerMessage.
''' </summary>
Public Class WarehouseProGoodsOptimizer
  Inherits DeviceServer

#Region " Fields "
  Dim DS As New DataSet
  ''' <summary>
  ''' Elapsed from a Timers.Timer is raised on a thread-pool thread, so the handler below runs the
  ''' optimization off the UI thread.
  ''' </summary>
  Private WithEvents myTimer As New Timers.Timer()
  ''' <summary>
  ''' Option code: 0 means nothing recognised, so Optimize does nothing; 1 to 4 are set only by
  ''' CheckForOpertypesFromList and keep their last value between ticks.
  ''' </summary>
  Private GlobalOpertype As Integer = 0
  ''' <summary>
  ''' Holds either nothing or a fragment ending in "and ", so queries can concatenate it directly
  ''' before their next WHERE predicate.
  ''' </summary>
  Private GlobalGoodsGroupsIDs As String = ""
  ''' <summary>
  ''' Each active message text stays empty until StartWorking copies in the BG, EN, RU or RO variant
  ''' matching the UI culture's parent; for any other culture they remain empty.
  ''' </summary>
  Private MsgDublicatedGroups As String = ""
  Private MsgDublicatedGroupsBG As String = "В базата данни са открити дублирани имена на групи/подгрупи. За коректната работа на модула трябва всички имена на групи/подгрупи да са уникални"
  Private MsgDublicatedGroupsEN As String = "In the database exists duplicated names of groups / subgroups. For correct operation of the module has all the names of groups / subgroups to be unique"
  Private MsgDublicatedGroupsRO As String = "In baza de date sunt deschise denumiri de grupe/subgrupe. Pentru lucrul corect al modulului sunt necesare toate denumirile grupelor/subgrupelor sa fie unicate."
  Private MsgDublicatedGroupsRU As String = "В базе данных найдены дублирующиеся имена групп/подгрупп. Для правильной работы модуля нужны уникальные наименования групп/подгрупп."

  ''' <summary>
  ''' The pieces are joined into ServerMessage, for example "Marked " + "12" + " items" + " as
  ''' frequently used ".
  ''' </summary>
  Private MsgUpdated As String = ""
  Private MsgUpdatedBG As String = "Маркирани "
  Private MsgUpdatedEN As String = "Marked "
  Private MsgUpdatedRO As String = "Etichetate "
  Private MsgUpdatedRU As String = "Отмеченныe "
  Private MsgDeleted As String = ""
  Private MsgDeletedBG As String = " изтрити "
  Private MsgDeletedEN As String = " deleted "
  Private MsgDeletedRO As String = " eliminat "
  Private MsgDeletedRU As String = " удаленные "

  Private MsgGoods As String = ""
  Private MsgGoodsBG As String = " стоки"
  Private MsgGoodsEN As String = " items"
  Private MsgGoodsRO As String = " еliminat"
  Private MsgGoodsRU As String = " товары"

  Private MsgAsFreqUsed As String = ""
  Private MsgAsFreqUsedBG As String = " като често използвани "
  Private MsgAsFreqUsedEN As String = " as frequently used "
  Private MsgAsFreqUsedRO As String = " adesea folosit "
  Private MsgAsFreqUsedRU As String = " используются часто "

  Private MsgAsUsed As String = ""
  Private MsgAsUsedBG As String = " като използва се "
  Private MsgAsUsedEN As String = " as used "
  Private MsgAsUsedRO As String = " așa cum este folosit "
  Private MsgAsUsedRU As String = " как доступны "

  Private MsgAsUnused As String = ""
  Private MsgAsUnusedBG As String = " като не се използва "
  Private MsgAsUnusedEN As String = " as not used "
  Private MsgAsUnusedRO As String = " așa cum este folosit "
  Private MsgAsUnusedRU As String = " не предлагаются "

  Private MsgChoose1Item As String = ""
  Private MsgChoose1ItemBG As String = "Изберете само една опция за оптимизация"
  Private MsgChoose1ItemEN As String = "Select only one option for optimization"
  Private MsgChoose1ItemRO As String = "Selectați o singură opțiune pentru optimizarea"
  Private MsgChoose1ItemRU As String = "Выберите только один вариант для оптимизации"

#End Region

#Region " Constants "

  ''' <summary>
  ''' Gets the <see cref="WarehouseProGoodsOptimizer"/> object as string.
  ''' </summary>
  Public Const SERVER_TYPE_NAME As String = "WarehousePro Goods Optimizer"

#End Region

  ''' <summary>
  ''' Shared by all instances and reset from ServerEncoding on every StartWorking.
  ''' </summary>
  Private Shared defString As System.Text.Encoding

#Region " Constructor "

  ''' <summary>
  ''' Default contructor.
  ''' </summary>
  Public Sub New()

    ' Among the flags set True are the settings this class reads later: StartTypeSendData,
    ' TimeToSendData, SendDataInterval, GoodsGroupList, ServerObject and OptionList.
    With Me
      ._AutoStart = True
      ._Enabled = True
      ._Interface = False
      ._Prefix = True
      ._ServerId = True
      ._ServerName = True
      ._ServerType = True
      ._Started = True
      ._StartTypeSendData = True
      ._StartTypeGetData = False
      ._TimeToGetData = False
      ._TimeToSendData = True
      ._SendDataInterval = True
      ._GetDataInterval = False
      ._GlobalExchangeFolder = False
      ._HTTPAddress = True
      ._GoodsGroupList = True
      ._UserLogin = False
      ._UserPassword = False
      ._OnlyTimeToGetData = False
      ._OnlyTimeToSendData = True
      ._MIPrice = False
      ._ServerObject = True
      ._UsePricesWithVAT = False
      ._ImageFolder = False
      ._StartDate = False
      ._EndDate = False
      ._FileType = False
      ._AlternativeUnload = False
      ._StringOption0 = False
      ._PortNumber = False
      ._BoolOption0 = False
      ._OptionList = True
      .LicenseRequired = True

      ' The server works only against the database, so it offers no device interface and its file
      ' type is Off.
      .SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.None}
      MyBase.SetCulture()

      GlobalData.WHProInit(True)
      Me.AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
      Me.FileTypes = New List(Of FileTypes) From {JalreTia.FileTypes.Off}
    End With

    ' Initialize server
    Me.Initialize()

    'TRANSLATION MANAGER REMOVE & ADD
    GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("OptionList")
    ' Removing each language's OptionList label before adding it lets the Add replace the label
    ' instead of colliding with an existing entry.
    GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("OptionList", "Вид оптимизация")
    GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("OptionList")
    GlobalData.GlobalTranslateManager(Me.ToString).en.Add("OptionList", "Optimization type")
    GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("OptionList")
    GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("OptionList", "Tip de optimizare")
    GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("OptionList")
    GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("OptionList", "Тип оптимизации")


  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' Initialize device server settings
  ''' </summary>
  Public Overrides Sub Initialize()

    ' Initialize ListView and fill it with strings
    Dim listView As New ListView

    ' Only the bg, en, ru and ro cultures fill the list. Each item text must match a Case string
    ' in CheckForOpertypesFromList exactly, because the selection comes back as text, not as an
    ' index.
    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
      listView.Items.Add("Маркиране на стоки като често-използвани")
      listView.Items.Add("Маркиране на стоки като изтрити")
      listView.Items.Add("Маркиране на всички рецепти като често използвани")
      listView.Items.Add("Изтриване на стоки без операции")
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
      listView.Items.Add("Marking of goods as frequently used")
      listView.Items.Add("Mark items as deleted")
      listView.Items.Add("Mark all recipes as frequently used")
      listView.Items.Add("Delete goods without operations")
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
      listView.Items.Add("Отметить товар как используется часто")
      listView.Items.Add("Отметить товар как недоступен")
      listView.Items.Add("Отметить все рецепты как используется часто")
      listView.Items.Add("Удалить товар не участвующий в операциях")
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
      listView.Items.Add("Marcarea de bunuri des folosite")
      listView.Items.Add("Marcați articolele ca fiind sterse")
      listView.Items.Add("Marcheaza toate retetele des folosite")
      listView.Items.Add("Ștergeți bunuri fara operatie")
    End If

    ' Check boxes let the user tick options; the ticks reach this class as OptionList text, which
    ' is split on ";".
    listView.CheckBoxes = True
    listView.MultiSelect = False
    listView.Scrollable = True
    listView.Height = 200
    listView.View = View.List

    ' Stored in the shared GlobalData.ListViewOption rather than on this instance.
    GlobalData.ListViewOption = listView

  End Sub

  ''' <summary>
  ''' Handles myTimer's Tick event. Constructs SET UPDATE queries from DataSet.
  ''' </summary>
  Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed

    ' Any exception stops the server and puts the error text in ServerMessage, so a failing query
    ' ends further ticks.
    Try

      ' WithServerStart is not handled here, because StartWorking runs that mode once itself.
      Select Case StartTypeSendData

        ' The clock is compared as "HH:mm:ss" strings, so a match depends on the 1000 ms interval
        ' set in StartWorking producing a tick inside that exact second.
        Case StartTypes.EveryDayAtExactTime
          ' Check the current time before starting 
          If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then

            CheckForOpertypesFromList()
            Optimize()

          End If
        ' In Cycle mode the interval is already SendDataInterval minutes, so every tick runs the
        ' optimization.
        Case StartTypes.Cycle
          CheckForOpertypesFromList()
          Optimize()
        ' Adds the date to the comparison, so the run happens at one moment rather than daily.
        Case StartTypes.ExactDateTime
          ' Check the current time and current date before starting
          If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then

            CheckForOpertypesFromList()
            Optimize()

          End If
      End Select


    Catch ex As Exception
      Logger.RegisterMessage(Me, ex.Message)
      Me.StopWorking()
      Me.Started = False
      Me.ServerMessage = "Error: " & vbNewLine & ex.Message
    End Try


  End Sub

  ''' <summary>
  ''' Optimizes the goods according to the selected option
  ''' </summary>
  Private Sub Optimize()
    ' A value of 0 means CheckForOpertypesFromList found no recognised option text.
    If GlobalOpertype = 0 Then
      Exit Sub
    Else

      Dim itemFound As Integer = 0
      Dim itemNotFound As Integer = 0
      Dim LocGroupDublicate As DataTable
      LocGroupDublicate = New DataTable
      Dim dsUsed As DataSet = New DataSet
      Dim df As DataSet = New DataSet

      ' FindGoodsGroups resolves group names to ids, so a repeated name anywhere in goodsgroups
      ' makes that lookup ambiguous. Any duplicate, even outside the selected groups, aborts the
      ' run and stops the server.
      LocGroupDublicate = WHPro.dbApp.ExecuteDataset("select name,count(name) from goodsgroups group by name having count(name)>1").Tables(0)
      If LocGroupDublicate.Rows.Count > 0 Then
        ServerMessage = MsgDublicatedGroups
        LocGroupDublicate = Nothing
        StopWorking()
        Exit Sub
      End If
      ' Must run after the duplicate check and before any query that concatenates
      ' GlobalGoodsGroupsIDs.
      FindGoodsGroups()

      Select Case GlobalOpertype
        ' This case has no body, so option 1 continues to the frequently-used block after End
        ' Select; cases 2 to 4 each leave with Exit Sub.
        Case 1    ' Marking of goods as frequently used

        Case 2    ' Labeling of managed as deleted
          ' Goods whose summed store quantity is 0 get deleted=-1. Because of the left join, goods
          ' with no store rows have a NULL sum, which neither "=0" nor ">0" matches in SQL, so
          ' those goods are left unchanged by both passes.
          df = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                          + GlobalGoodsGroupsIDs _
                                          + " 1=1 group by goods.id having sum(store.qtty)=0 ")
          For Each dr As DataRow In df.Tables(0).Rows
            WHPro.dbApp.ExecuteNonQuery("update goods set deleted=-1 where id=" & dr("ID") & "")
            itemFound = itemFound + 1
          Next

          ' reset
          dsUsed = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                          + GlobalGoodsGroupsIDs _
                                          + " 1=1 group by goods.id having sum(store.qtty)>0 ")
          ' Goods with positive stock get deleted=0, which clears the flag on any previously
          ' marked item that now has stock again.
          For Each dr As DataRow In dsUsed.Tables(0).Rows
            WHPro.dbApp.ExecuteNonQuery("update goods set deleted=0 where id=" & dr("ID") & "")
            itemNotFound = itemNotFound + 1
          Next

          ServerMessage = MsgUpdated + itemFound.ToString + MsgGoods + MsgAsUsed + vbNewLine + MsgUpdated + itemNotFound.ToString + MsgGoods + MsgAsUnused
          df = Nothing
          dsUsed = Nothing
          Exit Sub

        Case 3 'Labeling of goods as deleted without operations

          Dim dr_goods As New DataSet

          itemFound = 0
          ' Selects goods in the filtered groups whose id never appears as a goodid in operations.
          dr_goods = WHPro.dbApp.ExecuteDataset("select id from goods where " _
                                                + GlobalGoodsGroupsIDs _
                                                + " id not in ( select goodid from operations group by goodid ) ")

          For Each dr As DataRow In dr_goods.Tables(0).Rows
            ' Delete acts on the record that Find positioned, so the two calls must stay in this
            ' order. The count rises on every row whatever Find returns.
            WHPro.goods.Find(CInt(dr("ID")))
            WHPro.goods.Delete()
            itemFound = itemFound + 1
          Next
          ServerMessage = itemFound.ToString + MsgGoods + MsgDeleted
          dr_goods = Nothing
          Exit Sub
        Case 4 ' Labeling of all recipes as often used
          ' No group filter is spliced in here, so every recipe in the database qualifies.
          ' Excluding rows already at -1 makes itemFound count only newly marked recipes.
          dsUsed = WHPro.dbApp.ExecuteDataset("select id from goods where isRecipe=-1 and isveryused<>-1 ")
          For Each dr As DataRow In dsUsed.Tables(0).Rows
            WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=-1 where id=" & dr("ID") & "")
            itemFound = itemFound + 1
          Next
          ' For example, three newly marked recipes in English give "Marked 3 items as frequently
          ' used ".
          ServerMessage = MsgUpdated + itemFound.ToString + MsgGoods + MsgAsFreqUsed
          dsUsed = Nothing
          Exit Sub
      End Select


      ' Check operation filter for store object
      If Len(ServerObject) > 2 Then
        If WHPro.objects.Find(ServerObject) <> Telbebex.Nomenclatures.INomenclature.SearchResultsType.Found Then
          WHPro.objects.Find(1)
        End If
        Dim objectR As Telbebex.Common.CommonModule.TObject = WHPro.objects.Object


        ' Sums are grouped per goods and object. The objectid condition in the WHERE also drops
        ' goods with no store rows, so they fall into neither list.
        dsUsed = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                        + GlobalGoodsGroupsIDs _
                                        + " 1=1 and store.objectid=" & objectR.ID & " group by goods.id,store.objectid having sum(store.qtty)>0 ")

        df = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                        + GlobalGoodsGroupsIDs _
                                        + " 1=1 and store.objectid=" & objectR.ID & " group by goods.id,store.objectid having sum(store.qtty)=0 ")

      Else

        dsUsed = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                        + GlobalGoodsGroupsIDs _
                                        + " 1=1 group by goods.id having sum(store.qtty)>0 ")

        df = WHPro.dbApp.ExecuteDataset("select goods.id from goods left join store on goods.id=store.goodid where " _
                                        + GlobalGoodsGroupsIDs _
                                        + " 1=1 group by goods.id having sum(store.qtty)=0 ")

      End If

      ' Issues one UPDATE per row: stocked goods get isveryused=-1 and goods with zero stock get
      ' isveryused=0, counted separately for the message.
      For Each dr As DataRow In dsUsed.Tables(0).Rows
        WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=-1 where id=" & dr("ID") & "")
        itemFound = itemFound + 1
      Next
      For Each dr As DataRow In df.Tables(0).Rows
        WHPro.dbApp.ExecuteNonQuery("update goods set isveryused=0 where id=" & dr("ID") & "")
        itemNotFound = itemNotFound + 1
      Next

      ServerMessage = MsgUpdated + itemFound.ToString + MsgGoods + MsgAsFreqUsed + vbNewLine + MsgUpdated + itemNotFound.ToString + MsgGoods + MsgAsUsed
      dsUsed = Nothing
      df = Nothing

    End If
  End Sub

  ''' <summary>
  ''' Checks option list for selected options
  ''' </summary>
  Private Sub CheckForOpertypesFromList()
    ' Every part is checked and each match overwrites GlobalOpertype, so the last recognised text
    ' wins. Unrecognised parts are ignored.
    Dim parameters() As String = Me.OptionList.Split(";")

    For k = 0 To parameters.Length - 1
      Select Case parameters.GetValue(k)
        Case "Маркиране на стоки като често-използвани", _
        "Отметить товар как используется часто", _
        "Marking of goods as frequently used", _
        "Marcarea de bunuri des folosite"
          GlobalOpertype = 1
        Case "Маркиране на стоки като изтрити", _
        "Отметить товар как недоступен", _
        "Mark items as deleted", _
        "Marcați articolele ca fiind sterse"
          GlobalOpertype = 2
        Case "Изтриване на стоки без операции", _
        "Удалить товар не участвующий в операциях", _
        "Delete goods without operations", _
        "Ștergeți bunuri fara operatie"
          GlobalOpertype = 3
        Case "Маркиране на всички рецепти като често използвани", _
        "Отметить все рецепты как используется часто", _
        "Mark all recipes as frequently used", _
        "Marcheaza toate retetele des folosite"
          GlobalOpertype = 4
      End Select
    Next
  End Sub

  ''' <summary>
  ''' Constructs goods groups ids filter 
  ''' </summary>
  Private Sub FindGoodsGroups()
    ' With no groups selected, GlobalGoodsGroupsIDs keeps its current value, which starts empty
    ' and leaves queries unfiltered.
    If GoodsGroupList = "" Then
      Exit Sub
    End If
    ' The loop below stops at Length - 2, so the part after the final ";" is skipped. For example,
    ' "Drinks;Food;" becomes " goods.groupid in (3,7) and " if those names resolve to ids 3 and 7.
    Dim gg_list() As String = GoodsGroupList.Split(";")
    Dim gg_id As Integer

    ' Rebuilt from scratch on each call, overwriting the previous filter.
    GlobalGoodsGroupsIDs = " goods.groupid in ("
    For i = 0 To gg_list.Length - 2
      ' Single quotes are doubled to keep the name a valid SQL literal. Because LIKE is used, a %
      ' or _ inside a name acts as a wildcard.
      gg_id = CInt(WHPro.dbApp.ExecuteScalar("select id from goodsgroups where name like '" & gg_list.GetValue(i).ToString.Replace("'", "''") & "' "))
      If i = 0 Then
        GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs + gg_id.ToString
      Else
        GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs + "," + gg_id.ToString
      End If
    Next
    GlobalGoodsGroupsIDs = GlobalGoodsGroupsIDs + ") and "
  End Sub

  ''' <summary>
  ''' Starts <see cref="WarehouseProGoodsOptimizer"/> object.
  ''' </summary>
  Public Overrides Sub StartWorking()

    ' The base start runs before the localized messages are chosen and before the started guard
    ' below.
    MyBase.StartWorking()

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
      MsgUpdated = MsgUpdatedBG
      MsgDeleted = MsgDeletedBG
      MsgGoods = MsgGoodsBG
      MsgAsFreqUsed = MsgAsFreqUsedBG
      MsgAsUsed = MsgAsUsedBG
      MsgAsUnused = MsgAsUnusedBG
      MsgChoose1Item = MsgChoose1ItemBG
      MsgDublicatedGroups = MsgDublicatedGroupsBG
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
      MsgUpdated = MsgUpdatedEN
      MsgDeleted = MsgDeletedEN
      MsgGoods = MsgGoodsEN
      MsgAsFreqUsed = MsgAsFreqUsedEN
      MsgAsUsed = MsgAsUsedEN
      MsgAsUnused = MsgAsUnusedEN
      MsgChoose1Item = MsgChoose1ItemEN
      MsgDublicatedGroups = MsgDublicatedGroupsEN
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
      MsgUpdated = MsgUpdatedRU
      MsgDeleted = MsgDeletedRU
      MsgGoods = MsgGoodsRU
      MsgAsFreqUsed = MsgAsFreqUsedRU
      MsgAsUsed = MsgAsUsedRU
      MsgAsUnused = MsgAsUnusedRU
      MsgChoose1Item = MsgChoose1ItemRU
      MsgDublicatedGroups = MsgDublicatedGroupsRU
    End If

    If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
      MsgUpdated = MsgUpdatedRO
      MsgDeleted = MsgDeletedRO
      MsgGoods = MsgGoodsRO
      MsgAsFreqUsed = MsgAsFreqUsedRO
      MsgAsUsed = MsgAsUsedRO
      MsgAsUnused = MsgAsUnusedRO
      MsgChoose1Item = MsgChoose1ItemRO
      MsgDublicatedGroups = MsgDublicatedGroupsRO
    End If

    ' Runs outside the Try, so a ServerEncoding missing from EncodingDictionary raises to the
    ' caller rather than being logged here.
    defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(Me.ServerEncoding))

    Try
      ' The guard prevents a second start from creating another timer run or repeating the
      ' initialization.
      If Not (Me.Started) Then

        Me.Started = True

        GlobalData.WHProInit(True)

        ' One ticked option followed by the final separator splits into at most two parts, so more
        ' parts mean several options and the start is refused.
        If Me.OptionList.Split(";").Length > 2 Then
          Logger.RegisterMessage(Me, New System.Exception(MsgChoose1Item))
          StopWorking()
          Exit Sub
        End If

        ' Repeat mode ticks every SendDataInterval minutes, so 15 gives 900000 ms. The timed
        ' modes poll once a second and compare the clock on each tick.
        myTimer.Interval = If(Me.StartTypeSendData = JalreTia.StartTypes.Cycle, Me.SendDataInterval * 60000, 1000)
        myTimer.Enabled = True
        myTimer.Start()

        Select Case Me.StartTypeSendData
          ' WithServerStart runs once and stops immediately, which also stops the timer started above.
          Case StartTypes.WithServerStart
            CheckForOpertypesFromList()
            Optimize()

            StopWorking()
        End Select

        Logger.RegisterMessage(Me, "Started")
      End If
    Catch ex As Exception
      Logger.RegisterMessage(Me, ex)
      StopWorking()
    End Try
    System.GC.Collect()
  End Sub

  ''' <summary>
  ''' Stop working
  ''' </summary>
  Public Overrides Sub StopWorking()
    Try
      ' Does nothing but collect garbage when the server is not started, so calling it twice is
      ' harmless.
      If Me.Started Then
        Me.Started = False
        myTimer.Stop()
        System.GC.Collect()
        MyBase.StopWorking()
        Logger.RegisterMessage(Me, "Stopped")
        Me.ServerActiveState = ServerActiveState.Stopped
      End If
    Catch ex As Exception
      Logger.RegisterMessage(Me, ex)
    End Try
    System.GC.Collect()
  End Sub

  ''' <summary>
  ''' Gets the <see cref="WarehouseProGoodsOptimizer"/> object as string.
  ''' </summary>
  Public Overrides Function ToString() As String
    ' The constructor uses this string as the key into GlobalTranslateManager, so changing the
    ' constant changes which translation entry is edited.
    Return SERVER_TYPE_NAME
  End Function

#End Region

End Class
