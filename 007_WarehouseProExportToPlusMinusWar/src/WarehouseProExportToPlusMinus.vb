' Exports WarehousePro sales and purchase document lines for a chosen date range into one
' pipe-delimited text file. StartWorking first checks the database type. It then runs two SQL
' queries through the WarehousePro database object and writes the rows of both result sets to a
' file in the global exchange folder. Finally it calls StopWorking itself, so one start produces
' one export and leaves the server stopped. The Started flag shared by both methods keeps a second
' start from running while an export is in progress.
Imports System.IO
Imports JalreTia.Managers


Public Class WarehouseProExportToPlusMinus
    Inherits JalreTia.DeviceServer
   
    Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To PlusMinus"
    Private Shared defString As System.Text.Encoding
    Public ds As New DataSet, ds1 As New DataSet

    ''' <summary>
    ''' Sets the base-class flags that configure this server type. It declares WarehousePro as the
    ''' only supported interface and TXT as the only file type, and initialises the global
    ''' WarehousePro data so the database and config are available before StartWorking reads them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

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
        _SupportedInterfaces = True
        _ECRSerialNumber = False
        _Liter = True
        _Partner = True
        _Object = False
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
        _DocumentTypesList = False
        _GlobalExchangeFolder = True

        LicenseRequired = True
        ExtendedLicenseRequired = True
        SupportedInterfaces = New List(Of JalreTia.Interfaces) From {JalreTia.Interfaces.WarehousePro}

        SetCulture()

        JalreTia.GlobalData.WHProInit(True)

        AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        FileTypes = New List(Of JalreTia.FileTypes) From {JalreTia.FileTypes.TXT}
    End Sub

    ''' <summary>
    ''' Runs the whole export in one call. It refuses non-SQL Server databases before touching base
    ''' state, exports only when not already started, and on any exception logs it and stops instead
    ''' of rethrowing.
    ''' </summary>
    Public Overloads Overrides Sub StartWorking()
        Dim c As Double = 0
        Dim d As Double = 1
        Dim twa As Integer = CInt(JalreTia.GlobalData.WHPro.dbApp.DatabaseType)
        Dim vat As Boolean = JalreTia.GlobalData.WHPro.config.VATPrice

        ' A database type other than 1 shows a warning and returns before MyBase.StartWorking, so
        ' the server's state is left unchanged.
        If twa <> 1 Then
            MsgBox("Експорта се поддържа само за база от данни тип: MS Sql Server!", MsgBoxStyle.Exclamation, "Внимание")
            Exit Sub
        End If


        MyBase.StartWorking()

        defString = System.Text.Encoding.GetEncoding(JalreTia.GlobalData.EncodingDictionary(ServerEncoding))
        Try

            ' The export runs only when Started is False, which stops a repeated start from
            ' exporting twice.
            If Started = False Then
                Started = True
                JalreTia.GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                ServerActiveState = JalreTia.ServerActiveState.Working
                ' c and d are 0/1 switches used as ABS(1 - x) inside the SQL. With VAT-inclusive
                ' prices (d=0, c=1), PriceOut 12 and VatOut 2 give Col11 = 12 - 2 = 10 and Col24 =
                ' 12. Otherwise (d=1, c=0), PriceOut 10 and VatOut 2 give Col11 = 10 and Col24 =
                ' 10 + 2 = 12.
                If vat = True Then
                    c = 1
                    d = 0
                End If
                If twa = 1 Then
                    ' The first query takes sales-side operation types with PriceOut/VatOut and
                    ' marks each row '1' in Col1. Col2 is the invoice date in day/month/year
                    ' format with the slashes removed. Both date bounds are inclusive.
                    ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select '1' as [Col1],replace(convert(nvarchar(10),d.invoicedate,103),'/','') as [Col2],d.InvoiceNumber as [Col3],p.company as [Col4],p.Bulstat as [Col5],p.TaxNo as [Col6],ob.name as [Col7],gg.name as [Col8],'' as [Col9],g.name as [Col10],(o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut) as [Col11],Sum(O.qtty*(o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut)) as [Col12],Sum((o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut))*c.ExchangeRate as [Col13],Sum(O.qtty*(o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut))*c.ExchangeRate as [Col14],'лв.' as [Col15],o.Qtty as [Col16],g.Measure1 as [Col17],(case d.PaymentType when 1 then 'N' when 2 then 'B' when 3 then 'D' end) as [Col18],Sum(O.qtty*(o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut)) as [Col19],0 as [Col20],0 as [Col21],SUM(O.qtty*o.vatout) as [Col22],SUM(O.qtty*o.vatout) as [Col23],Sum(O.qtty*(o.PriceOut + (ABS(1 - " & c & " )) *o.VatOut)) as [Col24],(o.PriceOut - (ABS(1 - " & d & " )) *o.VatOut) as [Col25] from Documents d left join Operations o on (d.acct=o.acct and d.OperType=o.opertype) left join partners p on o.PartnerID=p.id left join Goods g on o.GoodID=g.id left join Objects ob on o.ObjectID=ob.id left join GoodsGroups gg on g.GroupID=gg.id  left join Currencies c on o.CurrencyID=c.id where d.OperType in (2,16,26,27,36,37) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' group by d.Acct,o.Acct,d.Invoicenumber,d.InvoiceDate,p.Company,p.Bulstat,p.TaxNo,ob.name,gg.Name,g.Name,o.PriceOut,o.VATOut,o.pricein,o.Qtty,c.ExchangeRate,g.Measure1,d.PaymentType ")
                    ' The second query uses the same 25-column layout for operation type 1, with
                    ' PriceIn/VatIn and '21' in Col1, so both result sets can be written to the
                    ' file the same way.
                    ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select '21' as [Col1],replace(convert(nvarchar(10),d.invoicedate,103),'/','') as [Col2],d.InvoiceNumber as [Col3],p.company as [Col4],p.Bulstat as [Col5],p.TaxNo as [Col6],ob.name as [Col7],gg.name as [Col8],'' as [Col9],g.name as [Col10],(o.Pricein - (ABS(1 - " & d & " )) *o.VatIn) as [Col11],Sum(O.qtty*(o.PriceIN - (ABS(1 - " & d & " )) *o.VatIN)) as [Col12],Sum((o.PriceIN - (ABS(1 - " & d & " )) *o.VatIN))*c.ExchangeRate as [Col13],Sum(O.qtty*(o.PriceIN - (ABS(1 - " & d & " )) *o.VatIN))*c.ExchangeRate as [Col14],'лв.' as [Col15],o.Qtty as [Col16],g.Measure1 as [Col17],(case d.PaymentType when 1 then 'N' when 2 then 'B' when 3 then 'D' end) as [Col18],Sum(O.qtty*(o.PriceIN - (ABS(1 - " & d & " )) *o.VatIN)) as [Col19],0 as [Col20],0 as [Col21],SUM(O.qtty*o.vatIN) as [Col22],SUM(O.qtty*o.vatIN) as [Col23],Sum(O.qtty*(o.PriceIN + (ABS(1 - " & c & " )) *o.VatIN)) as [Col24],(o.PriceIN - (ABS(1 - " & d & " )) *o.VatIN) as [Col25] from Documents d left join Operations o on (d.acct=o.acct and d.OperType=o.opertype) left join partners p on o.PartnerID=p.id left join Goods g on o.GoodID=g.id left join Objects ob on o.ObjectID=ob.id left join GoodsGroups gg on g.GroupID=gg.id  left join Currencies c on o.CurrencyID=c.id where d.OperType in (1) and d.InvoiceDate>='" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<='" & EndDate.ToString("yyyy-MM-dd") & "' group by d.Acct,o.Acct,d.Invoicenumber,d.InvoiceDate,p.Company,p.Bulstat,p.TaxNo,ob.name,gg.Name,g.Name,o.VATIN,o.pricein,o.Qtty,c.ExchangeRate,g.Measure1,d.PaymentType ")
                End If
                ' The name is built from the exchange folder and today's short date, so a second
                ' export on the same day overwrites the earlier file.
                Dim fileName As String = GlobalExchangeFolder.ToString & "\" & "PMExport" & Today.ToShortDateString & ".txt"
                ' Append is False and the file is always written in code page 1251, whatever
                ' encoding is chosen for the server.
                Dim LineFromFile As StreamWriter = New StreamWriter(fileName, False, System.Text.Encoding.GetEncoding(1251))
                For Each row As DataRow In ds.Tables(0).Rows
                    For Each column As DataColumn In ds.Tables(0).Columns
                        ' Every value, including the last one in a row, is followed by "|", and
                        ' each row ends with CRLF.
                        LineFromFile.Write(row(column).ToString + "|")
                    Next
                    LineFromFile.Write(vbCrLf)
                Next
                ' Rows from the second query are written after all rows from the first, into the
                ' same file.
                For Each row As DataRow In ds1.Tables(0).Rows
                    For Each column As DataColumn In ds1.Tables(0).Columns
                        LineFromFile.Write(row(column).ToString + "|")
                    Next
                    LineFromFile.Write(vbCrLf)
                Next
                LineFromFile.Close()
                ' After a successful write, the server sets itself Idle and stops, so every start
                ' is a single export run.
                ServerActiveState = JalreTia.ServerActiveState.Idle
                StopWorking()
                MsgBox("Успешен експорт в файл: " & fileName, MsgBoxStyle.Information, "Информация")
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
            Call StopWorking()
        End Try

        GC.Collect()
    End Sub

    ''' <summary>
    ''' Acts only while Started is True. It clears the flag before calling the base class, so a
    ''' second call does nothing.
    ''' </summary>
    Public Overloads Overrides Sub StopWorking()
        Try
            If Started = True Then
                Started = False
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = JalreTia.ServerActiveState.Stopped
            End If
        Catch ex As Exception
            ' Rethrows with the original stack, so callers such as the catch block in StartWorking
            ' see the failure.
            Throw
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Returns the fixed server type name as the display text.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
