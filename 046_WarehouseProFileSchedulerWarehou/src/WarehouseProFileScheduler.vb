' Sends every file matching a pattern from an exchange folder to a remote destination, then moves
' each sent file into a local ARCHIVE subfolder. A System.Timers.Timer drives the work.
' StartWorking sets its interval from the send start type, and each Elapsed tick checks whether
' the schedule is due and calls WorkWithFiles. WorkWithFiles stops the timer, lists the files
' once, and sends them by SMTP mail, FTP upload or HTTP PUT. It archives each sent file and
' restarts the timer only while Started is True. Failures are reported in ServerMessage using the
' culture-dependent strings set in the constructor, and several of them stop the server in the
' ServerError state.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Text
Imports System.Threading
Imports JalreTia
Imports JalreTia.Managers

''' <summary>
''' All configuration comes from properties of the base DeviceServer, such as GlobalExchangeFolder,
''' Interface, credentials and schedule times. The only state of its own is the timer and the
''' localized message strings.
''' </summary>
Public Class WarehouseProFileScheduler
    Inherits JalreTia.DeviceServer


#Region "DECLARATIONS"


    ''' <summary>
    ''' ToString returns this text, and the constructor passes it to GlobalTranslateManager as its
    ''' key, so changing it changes which translation table is edited.
    ''' </summary>
    Public Const SERVER_TYPE_NAME As String = "WarehousePro File Scheduler"

    ''' <summary>
    ''' Shared by every instance, so the last server started sets it for all of them.
    ''' </summary>
    Private Shared defString As Encoding
    ''' <summary>
    ''' WithEvents lets the Handles clause on myTimer_Tick bind to Elapsed. The interval is set only
    ''' in StartWorking, and Elapsed is raised on a thread-pool thread.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer


    ''' <summary>
    ''' The constructor fills these for bg, en, ru or ro UI cultures. For any other culture they
    ''' stay empty, so error messages then carry only the exception text.
    ''' </summary>
    Dim Culture As String = ""
    Dim Errormsg As String = ""
    Dim StrNoPathToFileSystem As String = ""

#End Region


    Sub New()

        ' ЗАДЪЛЖИТЕЛНО ИНИЦИАЛИЗИРАНЕ НА ВСИЧКИ НАСТРОЙКИ //
        ' MANDATORY INITIALIZE ALL PROPERTIES //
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
        _ServerObject1 = False
        _ServerObject = False
        _ServerPartner = False
        _IPAddress = True
        _IPPort = True
        _Company = False
        _DatabasePath = False
        _DocumentType = False
        _StartDate = False
        _EndDate = False
        _GoodsGroup = False
        _GoodsGroupList = False
        _GlobalExchangeFolder = True
        _SendDataInterval = True
        _GetDataInterval = False
        _StartTypeGetData = False
        _StartTypeSendData = True
        _AlternativeUnload = False
        _StartTime = True
        _TimeToGetData = False
        _TimeToSendData = True
        _OnlyTimeToGetData = False
        _OnlyTimeToSendData = True
        _HTTPAddress = True
        _HTTPPort = True
        _FTPServerAddress = True
        _FTPServerPort = True
        _UserLogin = True
        _UserPassword = True
        ' This later assignment wins over the True set at the start of the constructor, so
        ' _FileType ends as False.
        _FileType = False
        _MailFrom = True
        _MailTo = True
        _StringOption0 = True

        LicenseRequired = False
        ' Me.ToString returns SERVER_TYPE_NAME, so this edits that server's table. Each language's
        ' StringOption0 entry is removed and added back, so the label reads as the file-extension
        ' text whatever it held before.
        GlobalData.GlobalTranslateManager(Me.ToString).en.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).en.Add("StringOption0", "File extensions")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ru.Add("StringOption0", "Расширения файлов")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).bg.Add("StringOption0", "Файлови разширения")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Remove("StringOption0")
        GlobalData.GlobalTranslateManager(Me.ToString).ro.Add("StringOption0", "Extensiile de fișiere")

        ' Only the parent culture is compared, e.g. a UI culture of bg-BG has parent bg and
        ' selects the Bulgarian texts. The four checks are independent, and at most one of them
        ' matches.
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            Culture = "BG"
            Errormsg = "Възникнала е грешка, описание на грешката:"
            StrNoPathToFileSystem = "Няма достъп до файловата система"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            Culture = "EN"
            Errormsg = "An error has occurred, a description of the error:"
            StrNoPathToFileSystem = "No access to file system"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            Culture = "RU"
            Errormsg = "Произошла ошибка, описание ошибки:"
            StrNoPathToFileSystem = "Нет доступа к файловой системе"
        End If
        If Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            Culture = "RO"
            Errormsg = "O eroare a avut loc, o descriere a erorii:"
            StrNoPathToFileSystem = "Nu au acces la sistemul de fișiere"
        End If

        DocumentTypes = New List(Of MIOperation) From {MIOperation.MIO_EXPORT_BILL_ITEMS, MIOperation.MIO_EXPORT_BILL_KIND_ITEMS}
        SupportedInterfaces = New List(Of Interfaces) From {Interfaces.FTP, Interfaces.SMTP, Interfaces.YANDEXDISK, Interfaces.SOFTPOSITIVE}

        MyBase.SetCulture()
        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString()

    End Sub

    ''' <summary>
    ''' Each Elapsed event checks the schedule to decide whether WorkWithFiles runs now. Any start
    ''' type not listed here does nothing on a tick.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
        Try
            Select Case StartTypeSendData
                Case StartTypes.Cycle
                    WorkWithFiles()
                Case StartTypes.EveryDayAtExactTime
                    ' Only the time of day is compared, to the second, so this fires once a day.
                    ' With a one-second interval, a tick at 14:30:00.4 matches a TimeToSendData of
                    ' 14:30:00. A day on which no tick falls inside that second skips the run.
                    If DateTime.Now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then WorkWithFiles()
                Case StartTypes.ExactDateTime
                    ' Date and time must both match to the second, so at most one second ever
                    ' qualifies. Once it has passed, later ticks never run the work again.
                    If DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then WorkWithFiles()
                Case Else
            End Select
            GC.Collect()
        Catch ex As Exception
            ' Any exception on a tick stops the timer and the server and leaves it in ServerError.
            Logger.RegisterMessage(Me, ex.Message)
            ServerMessage = Errormsg & vbNewLine & ex.Message
            myTimer.Stop()
            MyBase.StopWorking()
            ServerActiveState = ServerActiveState.ServerError
        End Try
        GC.Collect()
    End Sub

#Region "Checkers"


    ''' <summary>
    ''' Makes sure GlobalExchangeFolder\ARCHIVE exists before any file is moved there. A failure
    ''' only sets ServerMessage and returns, so WorkWithFiles carries on and BackupFile reports its
    ''' own failure later.
    ''' </summary>
    Private Sub CheckFolders()
        Try
            If Not Directory.Exists(GlobalExchangeFolder & "\ARCHIVE") Then
                Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE")
            End If

        Catch ex As Exception
            ServerMessage = StrNoPathToFileSystem
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Moves a sent file into ARCHIVE by copying with overwrite and then deleting the source, so an
    ''' archived file of the same name is replaced. If the copy fails, the delete is skipped and the
    ''' file stays in the exchange folder, where the next pass sends it again. Errors go to
    ''' ServerMessage and are not thrown.
    ''' </summary>
    Private Sub BackupFile(ByVal f As String)
        Try
            Dim FileName = ""
            FileName = Path.GetFileName(f)
            Dim JsonFileNameCopy As String = String.Empty
            JsonFileNameCopy = GlobalExchangeFolder & "\ARCHIVE\" & FileName
            File.Copy(f, JsonFileNameCopy, True)
            File.Delete(f)
        Catch ex As Exception
            ServerMessage = StrNoPathToFileSystem
            Exit Sub
        End Try
    End Sub



#End Region

    ''' <summary>
    ''' Does one send pass: it lists the files once and hands them to the branch matching Interface.
    ''' Each file is archived after its transfer, and the server then returns to Idle. Errors not
    ''' caught inside a branch reach the handler at the end, which stops the server and leaves
    ''' unsent files in place.
    ''' </summary>
    Private Sub WorkWithFiles()
        Try
            ' Stopping the timer first keeps another Elapsed from starting a second pass while a
            ' slow transfer is still running. It is restarted at the end only if Started.
            myTimer.Stop()
            ServerActiveState = ServerActiveState.Working
            CheckFolders()

            Dim SeachString = ""
            ' StringOption0 is used as the search pattern only when it is longer than two
            ' characters. For example, *.csv (5 characters) is used, while an empty value or ab
            ' falls back to *.*.
            If Len(Me.StringOption0) > 2 Then
                SeachString = Me.StringOption0
            Else
                SeachString = "*.*"
            End If
            Dim f As FileInfo
            Dim di = New DirectoryInfo(GlobalExchangeFolder)
            ' GetFiles with a pattern searches only the top directory, so files already in ARCHIVE
            ' are not listed again.
            Dim FIArray = di.GetFiles(SeachString)
            Dim pathlist As New List(Of String)
            For Each f In FIArray
                pathlist.Add(f.FullName)
            Next

#Region "EMAIL"


            ' All files go as attachments of one message, so either every file is archived or,
            ' when Send fails, none is. An empty folder still sends a message with no attachments.
            If [Interface] = Interfaces.SMTP Then
                Dim SmtpMail As New SmtpClient(HTTPAddress, HTTPPort)

                SmtpMail.Credentials = New System.Net.NetworkCredential(UserLogin, UserPassword)
                ' Timeout is in milliseconds; 1,000,000,000 ms is about 11.6 days.
                SmtpMail.Timeout = 1000000000

                Dim mailMessage As New MailMessage()
                mailMessage.From = New MailAddress(MailFrom)
                mailMessage.[To].Add(New MailAddress(MailTo))
                ' The subject carries the current date in day.month.year form.
                mailMessage.Subject = "Send from file scheduler - " & Now.ToString("dd.MM.yyyy")
                ' No text: empty, as .NET reads a body never set (Mono's SmtpClient fails on Nothing).
                mailMessage.Body = ""

                For Each FilePath As String In pathlist
                    ' Each file is attached as text/plain whatever its real content. The
                    ' attachment keeps the file open until the message is disposed.
                    Dim attachment As New Attachment(FilePath, MediaTypeNames.Text.Plain)
                    mailMessage.Attachments.Add(attachment)
                Next
                SmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network

                Try
                    SmtpMail.Send(mailMessage)
                    ' Disposing the message releases the attachment files, which BackupFile then
                    ' deletes. Archiving happens only after Send has succeeded.
                    mailMessage.Dispose()
                    For Each FilePath As String In pathlist
                        BackupFile(FilePath)
                    Next
                Catch ex As Exception
                    ' A failed send is logged and shown but does not stop the server. The files
                    ' stay where they are and are sent again on the next pass.
                    ServerMessage = "Error:" & vbNewLine & ex.Message
                    Logger.RegisterMessage(Me, ex)
                End Try
            End If
#End Region

#Region "FTPCLIENT"

            If [Interface] = Interfaces.FTP Then
                For Each FilePath As String In pathlist
                    Dim request As FtpWebRequest = CType(FtpWebRequest.Create("ftp://" & FTPServerAddress & "/" & Path.GetFileName(FilePath)), FtpWebRequest)
                    request.Credentials = New NetworkCredential(UserLogin, UserPassword)
                    request.Method = WebRequestMethods.Ftp.UploadFile

                    request.Timeout = 1000000000

                    ' The whole file is read into memory before the upload stream is opened.
                    Dim buffer As Byte() = System.IO.File.ReadAllBytes(FilePath)
                    Dim stream As Stream = request.GetRequestStream()
                    stream.Write(buffer, 0, buffer.Length)
                    stream.Close()
                    stream.Dispose()
                    BackupFile(FilePath)
                Next
            End If

#End Region

#Region "YANDEXDISK"

            ' Uploads each file by HTTP PUT to an address read from application properties, with
            ' the defaults shown when the property is unset.
            If [Interface] = Interfaces.YANDEXDISK Then
                For Each FilePath As String In pathlist

                    Dim fiFileName As String
                    fiFileName = FilePath

                    Dim fiFileLength As Long
                    fiFileLength = My.Computer.FileSystem.GetFileInfo(fiFileName).Length

                    Dim URI As String = GlobalData.GetApplicationProperty("FileSchedulerYandexDiskAddress", "https://webdav.yandex.ru/")
                    Dim Port As String = GlobalData.GetApplicationProperty("FileSchedulerYandexDiskPort", "443")
                    If Port <> "" Then
                        Dim FileUri As New Uri(URI)
                        Dim uriHost As String = FileUri.Host
                        URI = URI.Replace(uriHost, uriHost & ":" & Port)
                    End If
                    URI = String.Concat(URI.TrimEnd("/"c), "/", System.IO.Path.GetFileName(fiFileName))

                    Dim req As HttpWebRequest = CType(WebRequest.Create(URI), HttpWebRequest)
                    req.Credentials = New NetworkCredential(UserLogin, UserPassword)
                    req.Method = "PUT"
                    ' Both timeouts are in milliseconds, about 27.8 hours each.
                    req.Timeout = 100000000
                    req.ReadWriteTimeout = 100000000
                    req.ContentLength = fiFileLength
                    req.SendChunked = True
                    req.Headers.Add("Translate: f")
                    req.AllowWriteStreamBuffering = True
                    Dim reqStream As Stream = Nothing
                    Try
                        reqStream = req.GetRequestStream()
                    Catch ex As Exception
                        Throw New Exception("An error occurred while attempting to connect to the remote server.  The following error occurred while attempting to connect:" & vbCrLf & vbCrLf & ex.Message, ex)
                    End Try
                    ' If the connection above failed, its error goes to the outer handler, which
                    ' stops the server.
                    Dim fiFile As New FileStream(fiFileName, FileMode.Open, FileAccess.Read)
                    Dim iMaxSize As Integer
                    iMaxSize = 1024
                    ' VB array bounds give the upper index, so this buffer holds indexes 0 to
                    ' 1023, which is 1024 bytes.
                    Dim bBuffer(iMaxSize - 1) As Byte
                    Dim iBytesRead As Integer
                    iBytesRead = 0

                    Dim ilTotalBytesRead As Long = 0

                    ' Copies the file in chunks until Read returns 0 and counts the bytes sent, so
                    ' the count can be compared with the length taken before the request.
                    Do
                        iBytesRead = fiFile.Read(bBuffer, 0, bBuffer.Length)
                        If iBytesRead > 0 Then
                            ilTotalBytesRead += iBytesRead
                            reqStream.Write(bBuffer, 0, iBytesRead)
                        End If
                    Loop While iBytesRead > 0
                    reqStream.Close()
                    reqStream.Dispose()
                    reqStream = Nothing
                    fiFile.Close()
                    fiFile.Dispose()
                    fiFile = Nothing

                    Dim httpResponse As HttpWebResponse = Nothing

                    Try
                        ' GetResponse completes the PUT and returns the status. The request stream
                        ' is closed first so the body is finished.
                        httpResponse = CType(req.GetResponse(), HttpWebResponse)
                        Dim iHttpStatus As HttpStatusCode = httpResponse.StatusCode
                        httpResponse.Close()
                        httpResponse = Nothing

                        ' Success needs both the full byte count and 201 Created. Any other
                        ' status, such as 204, or a short count shows Errormsg instead. Either
                        ' way, BackupFile below archives the file.
                        If ilTotalBytesRead = fiFileLength AndAlso iHttpStatus = HttpStatusCode.Created Then
                            ServerMessage = FilePath
                        Else
                            ServerMessage = Errormsg
                        End If

                    Catch ex As Exception

                        ' A failed request stops the server and leaves this pass at once. This
                        ' file and the later ones stay in the folder, and the timer is not
                        ' restarted.
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        StopWorking()
                        Exit Sub
                    End Try

                    BackupFile(FilePath)

                Next
            End If

#End Region

#Region "SOFTPOSITIVE"

            If [Interface] = Interfaces.SOFTPOSITIVE Then
                For Each FilePath As String In pathlist

                    Dim fiFileName As String
                    fiFileName = FilePath

                    Dim fiFileLength As Long
                    fiFileLength = My.Computer.FileSystem.GetFileInfo(fiFileName).Length

                    Dim URI As String = GlobalData.GetApplicationProperty("FileSchedulerSoftPositiveAddress", "https://dav-pocket.appspot.com/docso/")
                    Dim Port As String = GlobalData.GetApplicationProperty("FileSchedulerSoftPositivePort", "443")
                    If Port <> "" Then
                        Dim FileUri As New Uri(URI)
                        Dim uriHost As String = FileUri.Host
                        URI = URI.Replace(uriHost, uriHost & ":" & Port)
                    End If
                    URI = String.Concat(URI.TrimEnd("/"c), "/", System.IO.Path.GetFileName(fiFileName))

                    Dim req As HttpWebRequest = CType(WebRequest.Create(URI), HttpWebRequest)
                    req.Credentials = New NetworkCredential(UserLogin, UserPassword)
                    req.Method = "PUT"
                    req.Timeout = 100000000
                    req.ReadWriteTimeout = 100000000
                    req.ContentLength = fiFileLength
                    req.SendChunked = True
                    req.Headers.Add("Translate: f")
                    req.AllowWriteStreamBuffering = True
                    Dim reqStream As Stream = Nothing
                    Try
                        reqStream = req.GetRequestStream()
                    Catch ex As Exception
                        Throw New Exception("An error occurred while attempting to connect to the remote server.  The following error occurred while attempting to connect:" & vbCrLf & vbCrLf & ex.Message, ex)
                    End Try
                    Dim fiFile As New FileStream(fiFileName, FileMode.Open, FileAccess.Read)
                    Dim iMaxSize As Integer
                    iMaxSize = 1024
                    Dim bBuffer(iMaxSize - 1) As Byte
                    Dim iBytesRead As Integer
                    iBytesRead = 0

                    Dim ilTotalBytesRead As Long = 0

                    Do
                        iBytesRead = fiFile.Read(bBuffer, 0, bBuffer.Length)
                        If iBytesRead > 0 Then
                            ilTotalBytesRead += iBytesRead
                            reqStream.Write(bBuffer, 0, iBytesRead)
                        End If
                    Loop While iBytesRead > 0
                    reqStream.Close()
                    reqStream.Dispose()
                    reqStream = Nothing
                    fiFile.Close()
                    fiFile.Dispose()
                    fiFile = Nothing

                    Dim httpResponse As HttpWebResponse = Nothing

                    Try
                        httpResponse = CType(req.GetResponse(), HttpWebResponse)
                        Dim iHttpStatus As HttpStatusCode = httpResponse.StatusCode
                        httpResponse.Close()
                        httpResponse = Nothing

                        If ilTotalBytesRead = fiFileLength AndAlso iHttpStatus = HttpStatusCode.Created Then
                            ServerMessage = FilePath
                        Else
                            ServerMessage = Errormsg
                        End If

                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        StopWorking()
                        Exit Sub
                    End Try

                    BackupFile(FilePath)

                Next
            End If

#End Region

#Region "BOXNET"

            If [Interface] = Interfaces.MI_BOX_NET Then
                For Each FilePath As String In pathlist
                    Dim fiFileName As String
                    fiFileName = FilePath
                    Dim fiFileLength As Long
                    fiFileLength = My.Computer.FileSystem.GetFileInfo(fiFileName).Length
                    Dim URI As String = GlobalData.GetApplicationProperty("FileSchedulerBoxNetAddress", "https://www.box.com/dav")
                    Dim Port As String = GlobalData.GetApplicationProperty("FileSchedulerBoxNetPort", "443")
                    If Port <> "" Then
                        Dim FileUri As New Uri(URI)
                        Dim uriHost As String = FileUri.Host
                        URI = URI.Replace(uriHost, uriHost & ":" & Port)
                    End If
                    URI = String.Concat(URI.TrimEnd("/"c), "/", System.IO.Path.GetFileName(fiFileName))
                    Dim req As HttpWebRequest = CType(WebRequest.Create(URI), HttpWebRequest)
                    req.Credentials = New NetworkCredential(UserLogin, UserPassword)
                    req.Timeout = 100000000
                    req.ReadWriteTimeout = 100000000
                    req.Method = "PUT"
                    req.ContentLength = fiFileLength
                    req.SendChunked = True
                    req.Headers.Add("Translate: f")
                    req.AllowWriteStreamBuffering = True
                    Dim reqStream As Stream = Nothing
                    Try
                        reqStream = req.GetRequestStream()
                    Catch ex As Exception
                        Throw New Exception("An error occurred while attempting to connect to the remote server.  The following error occurred while attempting to connect:" & vbCrLf & vbCrLf & ex.Message, ex)
                    End Try
                    Dim fiFile As New FileStream(fiFileName, FileMode.Open, FileAccess.Read)
                    Dim iMaxSize As Integer
                    iMaxSize = 1024
                    Dim bBuffer(iMaxSize - 1) As Byte
                    Dim iBytesRead As Integer
                    iBytesRead = 0
                    Dim ilTotalBytesRead As Long = 0
                    Do
                        iBytesRead = fiFile.Read(bBuffer, 0, bBuffer.Length)
                        If iBytesRead > 0 Then
                            ilTotalBytesRead += iBytesRead
                            reqStream.Write(bBuffer, 0, iBytesRead)
                        End If
                    Loop While iBytesRead > 0
                    reqStream.Close()
                    reqStream.Dispose()
                    reqStream = Nothing
                    fiFile.Close()
                    fiFile.Dispose()
                    fiFile = Nothing
                    Dim httpResponse As HttpWebResponse = Nothing
                    Try
                        httpResponse = CType(req.GetResponse(), HttpWebResponse)
                        Dim iHttpStatus As HttpStatusCode = httpResponse.StatusCode
                        httpResponse.Close()
                        httpResponse = Nothing
                        If ilTotalBytesRead = fiFileLength AndAlso iHttpStatus = HttpStatusCode.Created Then
                            ServerMessage = FilePath
                        Else
                            ServerMessage = Errormsg
                        End If
                    Catch ex As Exception
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        StopWorking()
                        Exit Sub
                    End Try
                    BackupFile(FilePath)
                Next
            End If

#End Region

            ' Reached only when no branch stopped the pass. The timer resumes only while Started,
            ' so a stop during the pass keeps it off.
            ServerActiveState = ServerActiveState.Idle
            If Started Then myTimer.Start()
            GC.Collect()
        Catch ex As Exception
            ' Both the base stop and the override are called. The override acts only while Started
            ' is True, and then sets ServerError.
            Logger.RegisterMessage(Me, ex)
            ServerMessage = Errormsg & vbNewLine & ex.Message
            MyBase.StopWorking()
            StopWorking()
            myTimer.Stop()
            GC.Collect()
        End Try
    End Sub

#Region "Starting & stoping"

    ''' <summary>
    ''' Sets up the encoding and the schedule timer. When Started is already True, nothing changes
    ''' beyond the base call and the encoding lookup.
    ''' </summary>
    Public Overrides Sub StartWorking()
        Try
            MyBase.StartWorking()
            ' ServerEncoding is a key into GlobalData.EncodingDictionary, and the value found
            ' names the encoding to load.
            defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))

            Try
                If Started = False Then
                    Started = True
                    GlobalData.WHProInit(True)

                    Try
                        ' StartTypeSendData picks the timer: 0 runs once and then stops in
                        ' ServerError; 2 repeats every SendDataInterval minutes; 1 and 3 poll each
                        ' second for the send-time checks.
                        Select Case StartTypeSendData
                            Case StartTypes.WithServerStart


                                ' Runs the pass on the calling thread, before StartWorking
                                ' returns.
                                WorkWithFiles()

                                ' WorkWithFiles restarts the timer while Started is True, so this
                                ' Stop and the stop calls after it are what make the run a single
                                ' pass.
                                myTimer.Stop()
                                MyBase.StopWorking()
                                StopWorking()
                                ServerActiveState = ServerActiveState.ServerError
                                ' Exit Sub skips the Started log line and the Idle state set
                                ' below.
                                Exit Sub
                            Case StartTypes.Cycle
                                ' Inside the Cycle case the If always takes the first branch, e.g.
                                ' SendDataInterval 5 gives 300,000 ms.
                                myTimer.Interval = If(StartTypeSendData = StartTypes.Cycle, SendDataInterval * 60000, 60000)
                                myTimer.Enabled = True
                                myTimer.Start()
                            Case StartTypes.EveryDayAtExactTime
                                ' A one-second tick gives the to-the-second comparison in
                                ' myTimer_Tick a chance to match.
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
                        ServerMessage = Errormsg & vbNewLine & ex.Message
                        myTimer.Stop()
                        MyBase.StopWorking()
                        ServerActiveState = ServerActiveState.ServerError
                        ' Resetting Started lets a later StartWorking try again, because the
                        ' Started check would otherwise skip it.
                        Started = False
                        Exit Sub
                    End Try

                    ' Reached after the timer is set up and the Started message has been logged.
                    ServerActiveState = ServerActiveState.Idle

                End If
            Catch ex1 As Exception
                Logger.RegisterMessage(Me, ex1)
                ServerActiveState = ServerActiveState.ServerError
                StopWorking()
                Started = False
            End Try
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only a running server is stopped, so repeated calls, such as the double stop in
    ''' WorkWithFiles' error path, do the work once.
    ''' </summary>
    Public Overrides Sub StopWorking()
        Try
            If Started = True Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ' A stopped server is reported as ServerError, not as a separate idle state.
                ServerActiveState = ServerActiveState.ServerError
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

#End Region

    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
