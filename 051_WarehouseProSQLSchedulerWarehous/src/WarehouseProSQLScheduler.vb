' Runs up to ten SQL statements from the StringOption settings against the database reached
' through GlobalData.WHPro.dbApp on a schedule, and writes the results of query statements to CSV
' files. A System.Timers.Timer drives myTimer_Tick, which decides for each start mode whether the
' batch is due and then calls Maintaince. Maintaince walks the ten slots in order and sends each
' one either to WriteCsv or to ExecuteNonQuery, then re-arms the timer. StartWorking initialises
' the database layer and sets the timer interval; in the start-with-server mode it instead runs
' the batch once and stops. StopWorking clears Started, so a batch that is still running does not
' restart the timer.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Data.SqlClient

Imports JalreTia
Imports JalreTia.Managers
Imports System.Text

Public Class WarehouseProSQLScheduler : Inherits DeviceServer
    ''' <summary>
    ''' ToString returns this name, and the constructor uses it as the key for this server's
    ''' translation entries, so changing it moves the slot labels to a different key.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro SQL Scheduler"
    ''' <summary>
    ''' Shared across all instances, so the encoding chosen by whichever instance last ran
    ''' StartWorking is the one every instance sees.
    ''' </summary>
    Private Shared defString As Encoding
#Region "Параметры конвертора"
#Region "Таймер"
    ''' <summary>
    ''' WithEvents lets myTimer_Tick attach through Handles myTimer.Elapsed; the interval is set in
    ''' StartWorking, not here.
    ''' </summary>
    Dim WithEvents myTimer As New Timers.Timer
    ''' <summary>
    ''' Each WriteCsv call replaces this with the result of its query, so it only ever holds the
    ''' most recent export.
    ''' </summary>
    Dim ds As New DataSet
    ' The second of the last timed run, so the two ticks of one second run the batch once.
    Dim lastRun As String
#End Region
#End Region
#Region "Процедуры"
    ''' <summary>
    ''' Runs on each Elapsed of the timer. Cycle runs the batch on every tick, since the interval
    ''' itself is the period. The two exact-time modes run only when a tick falls within the
    ''' configured second: EveryDayAtExactTime compares the time of day only, and ExactDateTime
    ''' compares both date and time.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles myTimer.Elapsed
        Select Case StartTypeSendData
            Case StartTypes.WithServerStart
                Maintaince()
            Case StartTypes.Cycle
                Maintaince()
            Case StartTypes.EveryDayAtExactTime
                ' With TimeToSendData at 07:30:00 and ticks at 07:29:59.8, 07:30:00.3 and
                ' 07:30:00.8, the second tick matches and sets lastRun to today's date with
                ' 07:30:00. The third also matches the time but equals lastRun, so it is skipped.
                ' Because lastRun carries the date, the next day's 07:30:00 runs again.
                If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") AndAlso lastRun <> DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") Then
                    lastRun = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    Maintaince()
                End If
            Case StartTypes.ExactDateTime
                ' Same guard, but the full date must match as well, so this runs at most once, in
                ' the one second that equals TimeToSendData.
                If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") AndAlso lastRun <> DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") Then
                    lastRun = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")
                    Maintaince()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Runs the whole batch once. The timer is stopped first so no further Elapsed starts a second
    ''' batch while the queries run, and the state shows Working. Each of the ten slots is tried in
    ''' its own Try, so a failing statement is logged and the remaining slots still run.
    ''' </summary>
    Private Sub Maintaince()
        myTimer.Stop()
        ServerActiveState = ServerActiveState.Working
        Try
            ' Len of Nothing is 0 in Visual Basic, so an unset slot, or one of three characters or
            ' fewer, is skipped without touching the database.
            If Len(StringOption0) > 3 Then
                ' The test ignores case and matches "select" anywhere in the text. A
                ' statement containing it is exported to CSV, and any other statement runs
                ' through ExecuteNonQuery with its result ignored.
                If StringOption0.ToLower.Contains("select") Then
                    ' Slot StringOption0 writes to a file prefixed Query1. The prefixes are one
                    ' higher than the slot index, matching the constructor's labels Query 1 to
                    ' Query 10.
                    WriteCsv(StringOption0.ToString, "Query1")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption0.ToString)
                End If
            End If
        Catch ex As Exception
            ' ServerMessage keeps only the last failure of a batch, because each later failing
            ' slot overwrites it; the logger gets one entry per failure. Only the statement and
            ' the time are recorded, not the exception's own text.
            ServerMessage = "Error: " & StringOption0.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption0.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption1) > 3 Then
                If StringOption1.ToLower.Contains("select") Then
                    WriteCsv(StringOption1.ToString, "Query2")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption1.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption1.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption1.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption2) > 3 Then
                If StringOption2.ToLower.Contains("select") Then
                    WriteCsv(StringOption2.ToString, "Query3")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption2.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption2.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption2.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption3) > 3 Then
                If StringOption3.ToLower.Contains("select") Then
                    WriteCsv(StringOption3.ToString, "Query4")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption3.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption3.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption3.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption4) > 3 Then
                If StringOption4.ToLower.Contains("select") Then
                    WriteCsv(StringOption4.ToString, "Query5")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption4.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption4.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption4.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption5) > 3 Then
                If StringOption5.ToLower.Contains("select") Then
                    WriteCsv(StringOption5.ToString, "Query6")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption5.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption5.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption5.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption6) > 3 Then
                If StringOption6.ToLower.Contains("select") Then
                    WriteCsv(StringOption6.ToString, "Query7")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption6.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption6.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption6.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption7) > 3 Then
                If StringOption7.ToLower.Contains("select") Then
                    WriteCsv(StringOption7.ToString, "Query8")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption7.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption7.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption7.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption8) > 3 Then
                If StringOption8.ToLower.Contains("select") Then
                    WriteCsv(StringOption8.ToString, "Query9")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption8.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption8.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption8.ToString & "," & Now.ToString)
        End Try
        Try
            If Len(StringOption9) > 3 Then
                If StringOption9.ToLower.Contains("select") Then
                    WriteCsv(StringOption9.ToString, "Query10")
                Else
                    GlobalData.WHPro.dbApp.ExecuteNonQuery(StringOption9.ToString)
                End If
            End If
        Catch ex As Exception
            ServerMessage = "Error: " & StringOption9.ToString & ", " & Now.ToString
            Logger.RegisterMessage(Me, "Error: " & StringOption9.ToString & "," & Now.ToString)
        End Try
        Dim EndByLastFile As Boolean = False
        Select Case StartTypeSendData
            Case StartTypes.WithServerStart
                EndByLastFile = True
        End Select
        ' Only StartByRestart ends here without restarting the timer and leaves the state at
        ' Work; StartWorking then calls StopWorking. Every other mode goes back to Wait and
        ' re-arms the timer for the next tick, unless the server was stopped meanwhile.
        If EndByLastFile Then
        Else
            ServerActiveState = ServerActiveState.Idle
            If Started Then myTimer.Start()
            GC.Collect()
        End If
    End Sub
    ''' <summary>
    ''' Runs Query through ExecuteDataset and writes its first table as comma-separated text: a
    ''' header line of column names, then one CRLF-terminated line per row. A result with no rows
    ''' gives a header-only file. A statement that returns no result set fails at Tables(0), and any
    ''' exception here surfaces in Maintaince's Try for that slot.
    ''' </summary>
    Private Sub WriteCsv(ByVal Query As String, ByVal FromQuery As String)
        ds = GlobalData.WHPro.dbApp.ExecuteDataset(Query.ToString)
        Dim I As Integer

        ' The file goes to the process's current directory, named after the slot and today's
        ' date as dd.MM.yyyy, the program's date format. That gives one file per slot per day, and a
        ' second run on the same day overwrites it because append is False.
        Dim FileName As String = Environment.CurrentDirectory.ToString & "\" & FromQuery.ToString & "_" & Today.ToString("dd.MM.yyyy") & ".csv"
        ' The file is always written in code page 1251, whatever defString or ServerEncoding hold.
        Dim sw As StreamWriter = New StreamWriter(FileName, False, Encoding.GetEncoding(1251))
        'Заголовки столбцов 
        I = 0
        For Each dc As DataColumn In ds.Tables(0).Columns
            If I = 0 Then
                sw.Write(dc.ColumnName)
            Else
                sw.Write("," & dc.ColumnName)
            End If
            I += 1
        Next
        'Строки 
        I = 0
        sw.Write(vbCrLf)
        For Each dr As DataRow In ds.Tables(0).Rows
            For Each dc As DataColumn In ds.Tables(0).Columns
                ' A field holding a comma, a quote or a line break is quoted, its quotes doubled.
                ' A database NULL comes through as DBNull, whose ToString gives an empty field.
                Dim field As String = dr(dc).ToString
                ' A value He said "hi", becomes "He said ""hi""," with outer quotes added; a value
                ' such as 12.5, which has no special characters, is written as is.
                If field.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then field = """" & field.Replace("""", """""") & """"
                If I = 0 Then
                    sw.Write(field)
                Else
                    sw.Write("," & field)
                End If
                I += 1
            Next
            I = 0
            sw.Write(vbCrLf)
        Next

        ' Close flushes the buffered text to the file; until then the file on disk may be
        ' incomplete.
        sw.Close()
    End Sub
    ''' <summary>
    ''' Base setup runs first, then defString is looked up in GlobalData.EncodingDictionary by
    ''' ServerEncoding. The Started check makes a second call while running do nothing.
    ''' WHProInit(True) runs before any query so that dbApp is ready. Any exception is logged and
    ''' StopWorking is called; if it came before Started was set, StopWorking finds Started False
    ''' and does nothing.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
        Try
            If Not Started Then
                GlobalData.WHProInit(True)
                Started = True
                Select Case StartTypeSendData
                    ' Started is already True here, so StopWorking afterwards actually stops the
                    ' server. Maintaince skips the timer restart in this mode, and Return leaves
                    ' before the timer is armed or "Started" is logged.
                    Case StartTypes.WithServerStart
                        myTimer.Stop()
                        Maintaince()
                        StopWorking()
                        Return
                End Select
                ' Cycle treats SendDataInterval as minutes: 15 gives 900000 ms, and the first
                ' batch runs one interval after start. The exact-time modes poll every 500 ms,
                ' about two ticks per second, which the lastRun guard in myTimer_Tick folds into
                ' one run.
                myTimer.Interval = If(StartTypeSendData = StartTypes.Cycle, SendDataInterval * 60000, 500)
                myTimer.Enabled = True
                myTimer.Start()
                Logger.RegisterMessage(Me, "Started")
                ServerActiveState = ServerActiveState.Idle
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        GC.Collect()
    End Sub
    ''' <summary>
    ''' Started is cleared before the timer stops, so a batch still running in Maintaince sees it
    ''' and does not re-arm the timer. When the server is not started this does nothing but collect
    ''' garbage, so both StartWorking's error path and the WithServerStart mode can call it.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The constructor calls this to key its translation entries, so it must return the fixed type
    ''' name rather than anything instance-specific.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function
#End Region
    ''' <summary>
    ''' Registers display labels for the ten query slots under this server's type name in English,
    ''' Russian, Romanian and Bulgarian. It then sets the interfaces, file types and assembly name,
    ''' and marks which base settings apply.
    ''' </summary>
    Public Sub New()
        ' Each key is removed before it is added, so the entry holds this class's label whatever
        ' an earlier instance left there.
        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption0", "Query 1")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption0", "Запрос 1")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption0", "Solicitare 1")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption0", "Заявка 1")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption1", "Query 2")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption1", "Запрос 2")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption1", "Solicitare 2")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption1")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption1", "Заявка 2")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption2", "Query 3")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption2", "Запрос 3")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption2", "Solicitare 3")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption2")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption2", "Заявка 3")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption3", "Query 4")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption3", "Запрос 4")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption3", "Solicitare 4")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption3")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption3", "Заявка 4")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption4", "Query 5")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption4", "Запрос 5")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption4", "Solicitare 5")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption4")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption4", "Заявка 5")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption5", "Query 6")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption5", "Запрос 6")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption5", "Solicitare 6")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption5")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption5", "Заявка 6")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption6", "Query 7")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption6", "Запрос 7")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption6", "Solicitare 7")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption6")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption6", "Заявка 7")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption7", "Query 8")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption7", "Запрос 8")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption7", "Solicitare 8")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption7")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption7", "Заявка 8")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption8")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption8", "Query 9")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption8")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption8", "Запрос 9")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption8")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption8", "Solicitare 9")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption8")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption8", "Заявка 9")

        GlobalData.GlobalTranslateManager(ToString()).en.Remove("StringOption9")
        GlobalData.GlobalTranslateManager(ToString()).en.Add("StringOption9", "Query 10")
        GlobalData.GlobalTranslateManager(ToString()).ru.Remove("StringOption9")
        GlobalData.GlobalTranslateManager(ToString()).ru.Add("StringOption9", "Запрос 10")
        GlobalData.GlobalTranslateManager(ToString()).ro.Remove("StringOption9")
        GlobalData.GlobalTranslateManager(ToString()).ro.Add("StringOption9", "Solicitare 10")
        GlobalData.GlobalTranslateManager(ToString()).bg.Remove("StringOption9")
        GlobalData.GlobalTranslateManager(ToString()).bg.Add("StringOption9", "Заявка 10")

        SupportedInterfaces = New List(Of Interfaces) From {JalreTia.Interfaces.UDB}
        SetCulture()
        ' GetName.ToString gives the assembly's full display name, which includes its version
        ' along with its name, culture and public key token.
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.XML}
#Region "Параметры сервера"
        ' True marks a base setting this server uses. The send-side schedule (StartTypeSendData,
        ' TimeToSendData, SendDataInterval, OnlyTimeToSendData) and all ten StringOption slots are
        ' on, while StartTypeGetData, TimeToGetData, the login settings and GlobalExchangeFolder
        ' are off.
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
        _GetDataInterval = True
        _GlobalExchangeFolder = False
        _HTTPAddress = True
        _GoodsGroupList = False
        _UserLogin = False
        _UserPassword = False
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True
        _MIPrice = False
        _ServerObject = False
        _UsePricesWithVAT = False
        _ImageFolder = False
        _StartDate = False
        _EndDate = False
        _FileType = False
        _AlternativeUnload = False
        ' The ten slots enabled here are exactly the ones Maintaince reads, StringOption0 through
        ' StringOption9.
        _StringOption0 = True
        _StringOption1 = True
        _StringOption2 = True
        _StringOption3 = True
        _StringOption4 = True
        _StringOption5 = True
        _StringOption6 = True
        _StringOption7 = True
        _StringOption8 = True
        _StringOption9 = True

    End Sub
#End Region

End Class
