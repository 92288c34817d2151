' Fills in missing barcodes for goods with generated EAN-13 codes on a timer, as a server built on
' the DeviceServer base. StartWorking sets the timer interval from the send-data start type and
' starts the timer, and each Elapsed event in myTimer_Tick decides from that start type whether to
' run GenerateBarcodes. GenerateBarcodes stops the timer, reads the highest numeric barcode
' starting with 20, and numbers the blank goods upward from it, with ChecksumEAN13 supplying the
' 13th digit. It restarts the timer only while the server is still started, and StopWorking or an
' error in a tick stops both the timer and the server.
Imports JalreTia
Imports System.Threading
Imports System.Windows.Forms


Public Class WarehouseProBarcodeGenerator
    Inherits DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Barcode Generator"
    ''' <summary>
    ''' Set in StartWorking from GlobalData.EncodingDictionary, keyed by the server's configured
    ''' encoding.
    ''' </summary>
    Private Shared defString As System.Text.Encoding
    Dim ds As New DataSet
    Dim ds1 As New DataSet
    Dim Rebuildtype As String = ""
    ''' <summary>
    ''' Number of goods rows handled in the latest run; it is reported in the server message and the
    ''' log.
    ''' </summary>
    Dim rrows As Integer = 0
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a thread-pool thread, not on the UI thread.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer

    ''' <summary>
    ''' Localized text placed after the row count in the server message; the constructor sets it.
    ''' </summary>
    Dim BarodesSTR As String = ""
    Dim Errormsg As String = ""

    ''' <summary>
    ''' The underscore flags are base-class settings switched on or off for this server type, and
    ''' only the command prompt interface is offered.
    ''' </summary>
    Public Sub New()
        MyBase.New()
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
        _GlobalExchangeFolder = False
        _FileType = False
        _AlternativeUnload = False
        _StringOption0 = False
        _StringOption0 = False

        LicenseRequired = True
        SupportedInterfaces = New List(Of Interfaces) From {
                        Interfaces.CommandPrompt
                    }


        SetCulture()

        GlobalData.WHProInit(True)
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
        FileTypes = New List(Of JalreTia.FileTypes)({JalreTia.FileTypes.Encoder})

        ' The parent of the UI culture selects the language, so "bg-BG" matches "bg"; any culture
        ' other than bg, en, ru or ro leaves both texts at their initial values.
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Errormsg = "Настъпила е грешка, описание на грешката:"
            BarodesSTR = " генериран(и) баркод(ове) "
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Errormsg = "An error occurred, a description of the error:"
            BarodesSTR = " barcode(s) generated "
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Errormsg = "Произошла ошибка, описание ошибки:"
            BarodesSTR = " сгенерированы(х) штрих-код(ов) "
        End If
        If System.Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            BarodesSTR = " barcode(s) generated "
        End If

    End Sub

    Private Sub myTimer_Tick(sender As Object, e As EventArgs) Handles myTimer.Elapsed

        Try

            ' The timer fires every SendDataInterval minutes in Cycle mode and every second in the
            ' other modes, so only the Cycle case runs on every tick.
            Select Case MyBase.StartTypeSendData
                Case StartTypes.WithServerStart
                    GenerateBarcodes()

                    ' WithServerStart runs once and then shuts the server down.
                    MyBase.ServerActiveState = ServerActiveState.Stopped
                    myTimer.Stop()
                    StopWorking()

                Case StartTypes.Cycle
                    GenerateBarcodes()
                Case StartTypes.EveryDayAtExactTime
                    ' Compared to the second. This works because every mode except Cycle ticks
                    ' once a second.
                    If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                        GenerateBarcodes()
                    End If
                Case StartTypes.ExactDateTime
                    ' Matches only during the single second that equals the configured date and
                    ' time, so it runs once unless the clock passes that second while a run is in
                    ' progress.
                    If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                        GenerateBarcodes()
                    End If
            End Select
        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            MyBase.Started = False
            myTimer.Stop()
            MyBase.ServerMessage = Errormsg & vbCrLf & ex.Message
            MyBase.ServerActiveState = ServerActiveState.Stopped
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timer first keeps a slow run from overlapping the next Elapsed event.
    ''' </summary>
    Private Sub GenerateBarcodes()

        Me.myTimer.Stop()
        Me.ServerActiveState = ServerActiveState.Working

        ' Database types 0, 1 and 2 run the same queries and numbering, and any other type stops
        ' the server without changing data.
        Select Case GlobalData.WHPro.dbApp.DatabaseType
            Case 0

                Dim barcode As Long = 0
                Dim barcodestr As String
                Dim CheckSum As Integer

                ' Rows whose Barcode1 is a single space are the goods still needing a barcode, and
                ' the row with ID 1 is left out.
                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Barcode1 FROM goods WHERE Barcode1=' ' AND ID<>1")

                ' Finds the largest numeric barcode starting with 20, cast to float, so the new
                ' codes continue above the existing ones.
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END) AS MaxBarcode  FROM goods WHERE Barcode1 LIKE '20%'")

                barcodestr = ds1.Tables.Item(0).Rows(0).Item(0).ToString

                ' Shorter results restart the sequence at 200000000001. Otherwise the trailing
                ' check digit is dropped, so 2000000000015 becomes the 12-digit base 200000000001.
                If Len(barcodestr) < 12 Or Len(barcodestr) = 1 Then
                    barcode = 200000000001
                Else
                    barcodestr = Microsoft.VisualBasic.Left(barcodestr, Len(barcodestr) - 1)
                    barcode = CType(barcodestr, System.Int64)
                End If

                rrows = 0

                For Each objrow As DataRow In ds.Tables.Item(0).Rows
                    rrows = rrows + 1
                    ' Incremented before use, so the first code assigned is one above the base,
                    ' for example 200000000002 followed by its check digit 2, giving
                    ' 2000000000022.
                    barcode += 1
                    CheckSum = ChecksumEAN13(barcode)
                    ' The WHERE clause also repeats the Barcode1 value that was read, so a row
                    ' changed since the SELECT is not overwritten.
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET barcode1='" & barcode.ToString & ChecksumEAN13(barcode).ToString & "' WHERE ID=" & objrow.Item(0) & " AND Barcode1='" & objrow.Item(1) & "'")
                    ' Lets pending Windows messages be processed between row updates during a long
                    ' run.
                    Application.DoEvents()
                Next
                ds = Nothing


            Case 1

                Dim barcode As Long = 0
                Dim barcodestr As String
                Dim CheckSum As Integer

                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Barcode1 FROM goods WHERE Barcode1=' ' AND ID<>1")
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END) AS MaxBarcode  FROM goods WHERE Barcode1 LIKE '20%'")
                barcodestr = ds1.Tables.Item(0).Rows(0).Item(0).ToString
                If Len(barcodestr) < 12 Or Len(barcodestr) = 1 Then
                    barcode = 200000000001
                Else
                    barcodestr = Microsoft.VisualBasic.Left(barcodestr, Len(barcodestr) - 1)
                    barcode = CType(barcodestr, System.Int64)
                End If

                rrows = 0

                For Each objrow As DataRow In ds.Tables.Item(0).Rows
                    rrows = rrows + 1
                    barcode += 1
                    CheckSum = ChecksumEAN13(barcode)
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET barcode1='" & barcode.ToString & ChecksumEAN13(barcode).ToString & "' WHERE ID=" & objrow.Item(0) & " AND Barcode1='" & objrow.Item(1) & "'")
                    Application.DoEvents()
                Next
                ds = Nothing

            Case 2

                Dim barcode As Long = 0
                Dim barcodestr As String
                Dim CheckSum As Integer

                ds = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT ID, Barcode1 FROM goods WHERE Barcode1=' ' AND ID<>1")
                ds1 = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT MAX(CASE IsNumeric(Barcode1) WHEN 1 THEN CAST(Barcode1 AS float) ELSE 0 END) AS MaxBarcode  FROM goods WHERE Barcode1 LIKE '20%'")
                barcodestr = ds1.Tables.Item(0).Rows(0).Item(0).ToString
                If Len(barcodestr) < 12 Or Len(barcodestr) = 1 Then
                    barcode = 200000000001
                Else
                    barcodestr = Microsoft.VisualBasic.Left(barcodestr, Len(barcodestr) - 1)
                    barcode = CType(barcodestr, System.Int64)
                End If
                rrows = 0
                For Each objrow As DataRow In ds.Tables.Item(0).Rows
                    rrows = rrows + 1
                    barcode += 1
                    CheckSum = ChecksumEAN13(barcode)
                    GlobalData.WHPro.dbApp.ExecuteNonQuery("UPDATE goods SET barcode1='" & barcode.ToString & ChecksumEAN13(barcode).ToString & "' WHERE ID=" & objrow.Item(0) & " AND Barcode1='" & objrow.Item(1) & "'")
                    Application.DoEvents()
                Next
                ds = Nothing


            Case Else
                MyBase.StopWorking()
                Me.StopWorking()
                Me.ServerActiveState = ServerActiveState.Stopped
                Exit Sub
        End Select


        ' Reported as Stopped after each run even though the timer is restarted for the next one,
        ' unless the server was stopped during the run.
        MyBase.ServerActiveState = ServerActiveState.Stopped
        ' The message shows the run time and the row count followed by the localized text set in
        ' the constructor.
        MyBase.ServerMessage = Now.ToString & "," & rrows.ToString & BarodesSTR  ' All barcode(s) generated successfully
        Managers.Logger.RegisterMessage(Me, Rebuildtype & Now.ToString & "," & rrows.ToString & " Row(s) affected")
        If MyBase.Started Then Me.myTimer.Start()
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Receives the 12 digits of a Long, converted to a string, and returns the EAN-13 check digit.
    ''' Characters are weighted from the rightmost one, starting at 3 and then alternating between 1
    ''' and 3. For 200000000002 the sum is 2*3 + 2*1 = 8 and the result is (10 - 8) Mod 10 = 2.
    ''' </summary>
    Function ChecksumEAN13(ByVal barcode As String) As Integer


        Dim CheckSum As Integer = 0
        Dim y As Integer = 3
        Dim arr() As Char = barcode.ToCharArray
        Array.Reverse(arr)
        barcode = New String(arr)

        For Each Character As Char In barcode

            ' Non-digit characters are skipped and do not advance the weight alternation.
            If Character >= "0"c And Character <= "9"c Then
                CheckSum += Val(Character) * y
                If y = 3 Then
                    y = 1
                Else
                    y = 3
                End If
            End If
        Next

        ' The outer Mod 10 turns a sum that is already a multiple of 10 into the digit 0 instead
        ' of 10.
        Return (10 - CheckSum Mod 10) Mod 10

    End Function

    ''' <summary>
    ''' The encoding lookup runs on every call, but the timer is set up only when the server is not
    ''' already started, so a repeated start does not reset the interval.
    ''' </summary>
    Public Overrides Sub StartWorking()

        MyBase.StartWorking()
        Application.DoEvents()
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(MyBase.ServerEncoding))


        Try

            If (Not MyBase.Started) Then
                MyBase.Started = True
                ' Reinitialises the shared WarehousePro data before the first run of this start.
                GlobalData.WHProInit(True)
                If MyBase.StartTypeSendData = StartTypes.Cycle Then
                    ' Cycle repeats every SendDataInterval minutes, for example 5 gives 300000
                    ' ms. The other modes poll each second to catch the set time.
                    myTimer.Interval = MyBase.SendDataInterval * 60000
                Else
                    myTimer.Interval = 1000
                End If
                myTimer.Enabled = True
                myTimer.Start()
                Application.DoEvents()
                Managers.Logger.RegisterMessage(Me, "Started")
                Me.ServerActiveState = ServerActiveState.Working

            End If

        Catch ex As Exception
            Managers.Logger.RegisterMessage(Me, ex)
            Me.StopWorking()
        End Try
        GC.Collect()

    End Sub

	''' <summary>
	''' Acts only while started, so a second call, or the call made from a failed tick after the
	''' server has already stopped, changes nothing.
	''' </summary>
	Public Overrides Sub StopWorking()

        Try
            If (MyBase.Started) Then
                MyBase.Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Managers.Logger.RegisterMessage(Me, "Stopped")
                Me.ServerActiveState = ServerActiveState.Stopped
			End If

		Catch ex As Exception
			Managers.Logger.RegisterMessage(Me, ex)
		End Try

		GC.Collect()

	End Sub

    ''' <summary>
    ''' The server type name is what lists and logs show for this server.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
