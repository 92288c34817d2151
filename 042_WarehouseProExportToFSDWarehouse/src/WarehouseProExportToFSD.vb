' Runs a one-shot export of sales totals from the WarehousePro database to a comma-separated text
' file in the global exchange folder. The constructor sets the inherited server flags, limits the
' server to the WarehousePro interface and the DB file type, and initialises the WarehousePro
' global data. StartWorking does the whole export synchronously: it checks the database type,
' builds the amount factors and object filter, runs one union query for the date range, writes
' every row, and then marks the server stopped. StopWorking does its shutdown steps only while
' Started is true.
Imports System
Imports System.Data
Imports System.Threading
Imports Microsoft.VisualBasic
Imports JalreTia
Imports Telbebex.Data
Imports System.IO
Imports System.Text
Imports System.Timers

Public Class WarehouseProExportToFSD
   Inherits DeviceServer

   ''' <summary>
   ''' Display name for this server type, returned by ToString.
   ''' </summary>
   Public Const SERVER_TYPE_NAME As String = "WarehousePro Export To FSD"

   Private Shared defString As Encoding
   Private WithEvents myTimer As New System.Timers.Timer

   ''' <summary>
   ''' Sets the inherited flags and the supported interface and file-type lists, applies the
   ''' culture, and initialises WarehousePro data once at construction. StartWorking initialises
   ''' that data again at each run.
   ''' </summary>
   Public Sub New()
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
      
      _ServerObject = True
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
      _AlternativeUnload = False
      LicenseRequired = True
      ExtendedLicenseRequired = True

      ' WarehousePro is the only interface this export accepts.
      SupportedInterfaces = New List(Of Interfaces)(New Interfaces() {Interfaces.WarehousePro})      

      SetCulture()

      GlobalData.WHProInit(True)

      AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName().ToString

      FileTypes = New List(Of FileTypes)(New FileTypes() {JalreTia.FileTypes.DB})
   End Sub

   ''' <summary>
   ''' Exports sales of operation types 2 and 16 that fall between StartDate and EndDate. Each
   ''' output row holds number, date, tax number, company, net amount, VAT amount, gross amount,
   ''' payment type and a source marker.
   ''' </summary>
   Public Overrides Sub StartWorking()
      Dim VATFactor As Double = 0.0
      Dim discountFactor As Double = 1.0
      Dim dbtype As Int32 = GlobalData.WHPro.dbApp.DatabaseType
      Dim VATPrice As Boolean = GlobalData.WHPro.config.VATPrice
      Dim dt As DataTable
      Dim tmpStr As String = ""
      Dim pathToFile As String
      Dim objFilter As String
      Dim sw As StreamWriter
      ' Database types above 1 show a warning, set the error state and stop before any query runs.
      If dbtype > 1 Then
         MsgBox("Експорта се поддържа само за база от данни тип: Access,MSDE,MS Sql Server." & vbNewLine & "За повече информация се свържете с support@example.com", MsgBoxStyle.Exclamation, "Внимание")
         ServerActiveState = JalreTia.ServerActiveState.ServerError
         Me.StopWorking()
         Exit Sub
      End If
      MyBase.StartWorking()
      defString = Encoding.GetEncoding(GlobalData.EncodingDictionary(ServerEncoding))
      Try
         ' The export body runs only while Started is false, so Started marks a run in progress.
         If Not Started Then
            Started = True
            GlobalData.WHProInit(True)
            Managers.Logger.RegisterMessage(Me, "Started")
            ServerActiveState = JalreTia.ServerActiveState.Working

            dt = New DataTable
            ' The factors make the three amount columns net, VAT and gross whether or not PriceOut
            ' includes VAT. Without VAT prices (0 and 1), the columns are qtty*PriceOut,
            ' qtty*VatOut and qtty*(PriceOut+VatOut). With VAT prices (1 and 0), and qtty 2,
            ' PriceOut 12, VatOut 2, they are 2*(12-2)=20, 4 and 24.
            If VATPrice Then
               VATFactor = 1.0
               discountFactor = 0.0
            End If
            ' A single space in ServerObject means no object filter. The empty prefix then makes
            ' LIKE '%' match every object name. Otherwise quotes are doubled so the name stays one
            ' SQL literal, for example O'Hara becomes O''Hara, and the name is matched as a
            ' prefix.
            If ServerObject = " " Then
               objFilter = ""
            Else
               objFilter = Replace(ServerObject, "'", "''")
            End If
            ' The first half of the union sums operations per invoiced document and takes the
            ' payment type from the document, with marker 2. The second half takes operations
            ' whose Acct has no document and that join an ECR receipt with a positive total, with
            ' payment type 1 and marker 1. Dates are compared inclusively against yyyy-MM-dd
            ' strings. Every branch must keep the same column order, because the file writes
            ' columns in that order.
            If dbtype = 0 Then '  access
               dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT d.InvoiceNumber,format(d.invoicedate," & Chr(34) & "dd.MM.yyyy" & Chr(34) & "),p.TaxNo,p.Company," & _
                                                "sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & ")) *o.VatOut)),sum(o.VatOut*o.Qtty)," & _
                                                "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & ")) *o.VatOut)),d.paymenttype,2 FROM" & _
                                                " (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where" & _
                                                " d.OperType in (2,16) and d.OperType=o.opertype and d.InvoiceDate>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' " & _
                                                "group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company union all " & _
                                                "select o.acct,format(o.date," & Chr(34) & "dd.MM.yyyy" & Chr(34) & "),p.taxno,p.company,sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & " )) *o.VatOut)) , sum(o.VatOut*o.Qtty)," & _
                                                "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & " )) *o.VatOut)),1,1 from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join ecrreceipts ecr on o.acct=ecr.acct and o.opertype=ecr.opertype)" & _
                                                "where o.Acct not in (select Acct from Documents group by acct) and o.OperType in (2,16) and o.Date>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and o.Date<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' and ecr.total>0 " & _
                                                "group by o.opertype,o.acct,o.date,p.TaxNo,p.Company,ob.name").Tables(0)
            End If

            ' Same query as the Access branch, but uses convert style 104 so dates come out as
            ' dd.mm.yyyy, matching the Access format string.
            If dbtype = 1 Then '  mde
               dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,104),p.TaxNo,p.Company," & _
                                                 "sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & ")) *o.VatOut)),sum(o.VatOut*o.Qtty)," & _
                                                 "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & ")) *o.VatOut)),d.paymenttype,2 FROM" & _
                                                 " (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id) " & _
                                                 " where d.OperType in (2,16) and d.OperType=o.opertype and d.InvoiceDate>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' " & _
                                                 "group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company union all " & _
                                                 " select o.acct,convert(nvarchar(10),o.date,104)  ,p.taxno,p.company,sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & " )) *o.VatOut)) , sum(o.VatOut*o.Qtty)," & _
                                                 "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & " )) *o.VatOut)),1,1 from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join ecrreceipts ecr on o.acct=ecr.acct and o.opertype=ecr.opertype)" & _
                                                 "where o.Acct not in (select Acct from Documents group by acct) and o.OperType in (2,16) and o.Date>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and o.Date<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' and ecr.total>0 " & _
                                                 "group by o.opertype,o.acct,o.date,p.TaxNo,p.Company,ob.name").Tables(0)
            End If

            If dbtype = 2 Then '  sql

               dt = GlobalData.WHPro.dbApp.ExecuteDataset("SELECT d.InvoiceNumber,convert(nvarchar(10),d.invoicedate,104),p.TaxNo,p.Company," & _
                                                  "sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & ")) *o.VatOut)),sum(o.VatOut*o.Qtty)," & _
                                                  "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & ")) *o.VatOut)),d.paymenttype,2 FROM" & _
                                                  " (((Documents d left join Operations o on d.Acct=o.Acct) left join Partners p on o.PartnerID=p.id) left join Objects ob on o.ObjectID=ob.id)  where" & _
                                                  " d.OperType in (2,16) and d.OperType=o.opertype and d.InvoiceDate>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and d.InvoiceDate<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' " & _
                                                  "group by d.opertype,d.PaymentType,d.InvoiceNumber,d.InvoiceDate,p.TaxNo,p.Company union all  " & _
                                                 "select o.acct,convert(nvarchar(10),o.date,104)  ,p.taxno,p.company,sum(O.qtty*(o.PriceOut - (ABS(1 - " & discountFactor & " )) *o.VatOut)) , sum(o.VatOut*o.Qtty)," & _
                                                 "sum(O.qtty*(o.PriceOut + (ABS(1 - " & VATFactor & " )) *o.VatOut)),1,1 from (((Operations o left join partners p on o.PartnerID=p.ID) left join Objects ob on o.ObjectID=ob.id) left join ecrreceipts ecr on o.acct=ecr.acct and o.opertype=ecr.opertype)" & _
                                                 "where o.Acct not in (select Acct from Documents group by acct) and o.OperType in (2,16) and o.Date>=" & "'" & StartDate.ToString("yyyy-MM-dd") & "' and o.Date<=" & "'" & EndDate.ToString("yyyy-MM-dd") & "' AND ob.Name LIKE '" & objFilter & "%' and ecr.total>0 " & _
                                                 "group by o.opertype,o.acct,o.date,p.TaxNo,p.Company,ob.name").Tables(0)

            End If

            ' The file name uses the current culture's short date, and the writer opens with
            ' append off, so a second export on the same day replaces the first file. The file is
            ' written as UTF-8.
            pathToFile = GlobalExchangeFolder.ToString & "\ExportSale_" & Today.ToShortDateString & ".txt"
            sw = New StreamWriter(pathToFile, False, System.Text.Encoding.UTF8)

            tmpStr = ""

            ' Each row becomes one line. DBNull values turn into empty fields through ToString,
            ' and an empty result leaves an empty file.
            For Each row As DataRow In dt.Rows
               For Each column As DataColumn In dt.Columns

                  ' A field holding a comma is quoted, its quotes doubled.
                  Dim field As String = row(column).ToString
                  ' For example, Foo, "Ltd" is written as "Foo, ""Ltd""".
                  If field.Contains(",") Then field = """" & field.Replace("""", """""") & """"
                  tmpStr = tmpStr & field & ","

               Next

               ' Drops the trailing comma left by the last column.
               sw.WriteLine(Left(tmpStr, Len(tmpStr) - 1))
               tmpStr = ""
            Next

            sw.Close()
            ' A finished export ends the run itself: it sets the state to Stopped, clears Started,
            ' then calls StopWorking before the success message.
            ServerActiveState = JalreTia.ServerActiveState.Stopped
            Started = False
            Me.StopWorking()
            MsgBox("Успешен експорт в файл: " & pathToFile, MsgBoxStyle.Information, "Информация")

         End If
      Catch ex As Exception
         ' Any query, encoding or file error ends here: it is logged, the state becomes
         ' ServerError and the success message is not shown.
         Managers.Logger.RegisterMessage(Me, ex)
         ServerActiveState = JalreTia.ServerActiveState.ServerError
         Me.StopWorking()
         Started = False
      End Try
   End Sub

   ''' <summary>
   ''' The Started guard keeps repeated calls from stopping the timer, calling the base stop or
   ''' logging Stopped more than once. Exceptions are rethrown unchanged.
   ''' </summary>
   Public Overrides Sub StopWorking()
      Try
         If Started Then
            Started = False
            myTimer.Stop()
            System.GC.Collect()
            MyBase.StopWorking()
            Managers.Logger.RegisterMessage(Me, "Stopped")
            ServerActiveState = ServerActiveState.Stopped
         End If
      Catch ex As Exception
         Throw
      End Try
      ' Runs on every call, including when Started was already false.
      System.GC.Collect()
   End Sub

   Public Overrides Function ToString() As String
      Return SERVER_TYPE_NAME
   End Function

End Class
