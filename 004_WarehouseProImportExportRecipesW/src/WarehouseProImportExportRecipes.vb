Imports JalreTia
Imports JalreTia.Managers

Public Class WarehouseProImportExportRecipes
    Inherits DeviceServer

    Public Const SERVER_TYPE_NAME As String = "WarehousePro Import Export Recipes"
    ''' <summary>
    ''' Set on every StartWorking from GlobalData.EncodingDictionary using ServerEncoding; being
    ''' Shared, one value is seen by every instance of the class.
    ''' </summary>
    Private Shared defString As Text.Encoding

    ''' <summary>
    ''' Cleared at the start of ImportRecipes and set after each file is processed; StartWorking
    ''' reads it to skip the export whenever at least one file was imported.
    ''' </summary>
    Private HaveImport As Boolean = False

    Private WithEvents myTimer As New Timers.Timer()
    ''' <summary>
    ''' Per-file counters, reset for each import file so the message built at the end of that file
    ''' reports only its own additions.
    ''' </summary>
    Private NewGoodsAdded As Integer = 0
    Private NewSampleRecipesAdded As Integer = 0
    Private NewComplesRecipesAdded As Integer = 0
    ''' <summary>
    ''' Accumulated by CheckForDublicatedRecipes across all duplicated goods and reset to zero when
    ''' that method ends.
    ''' </summary>
    Private DublicatedRecipes As Integer = 0
    ''' <summary>
    ''' Holds the chosen language's text after TranslateStrings; the other Msg...String fields work
    ''' the same way and stay empty when no language matches, so messages then show only numbers and
    ''' file names.
    ''' </summary>
    Private MsgDublicatedRecipesFixed As String = ""
    Private MsgDublicatedRecipesFixedBG As String = " дублирани рецепти изтрити"
    Private MsgDublicatedRecipesFixedEN As String = " deleted duplicate recipes"
    Private MsgDublicatedRecipesFixedRO As String = " șterse rețete duplicat"
    Private MsgDublicatedRecipesFixedRU As String = " дублированные рецепты удалены"

    Private MsgSuccExportString As String = ""
    Private MsgSuccExportStringBG As String = "Успешен експорт "
    Private MsgSuccExportStringEN As String = "Succesfull export "
    Private MsgSuccExportStringRO As String = "Exporturile de succes "
    Private MsgSuccExportStringRU As String = "Успешный экспорт "

    Private MsgSuccImportString As String = ""
    Private MsgSuccImportStringBG As String = "Успешен импорт "
    Private MsgSuccImportStringEN As String = "Succesfull import "
    Private MsgSuccImportStringRO As String = "De succes de import "
    Private MsgSuccImportStringRU As String = "Успешный импорт "

    Private MsgNewGoodsAddedString As String = ""
    Private MsgNewGoodsAddedStringBG As String = " нови стоки добавени"
    Private MsgNewGoodsAddedStringEN As String = " new goods added"
    Private MsgNewGoodsAddedStringRO As String = " De succes de instalare"
    Private MsgNewGoodsAddedStringRU As String = " добавлены новые товары"

    Private MsgNewRecipesAddedString As String = ""
    Private MsgNewRecipesAddedStringBG As String = " нови рецепти добавени"
    Private MsgNewRecipesAddedStringEN As String = " new recipes addes"
    Private MsgNewRecipesAddedStringRO As String = " De succes de instalare"
    Private MsgNewRecipesAddedStringRU As String = " добавлены новые рецепты"


    ''' <summary>
    ''' Configures the base-class flags, restricts the server to one interface and the XML file
    ''' type, and initializes GlobalData.WHPro so the database is reachable before the first run.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        MyBase._AutoStart = False

        MyBase._Enabled = True
        MyBase._Interface = False

        MyBase._Prefix = True
        MyBase._ServerId = True
        MyBase._ServerName = True
        MyBase._ServerType = True
        MyBase._Started = True

        MyBase._StartTypeSendData = False

        MyBase._StartTypeGetData = False
        MyBase._TimeToGetData = False
        MyBase._TimeToSendData = False

        MyBase._SendDataInterval = False
        MyBase._GetDataInterval = False

        MyBase._GlobalExchangeFolder = True
        MyBase._HTTPAddress = True
        MyBase._GoodsGroupList = False
        MyBase._GoodsIDField = False
        MyBase._GoodsGroup = False
        MyBase._UserLogin = False
        MyBase._UserPassword = False
        MyBase._OnlyTimeToGetData = False
        MyBase._OnlyTimeToSendData = False
        MyBase._MIPrice = False
        MyBase._ServerObject = False
        MyBase._UsePricesWithVAT = False
        MyBase._ImageFolder = False
        MyBase._StartDate = False
        MyBase._EndDate = False
        MyBase._FileType = False
        MyBase._AlternativeUnload = False
        MyBase._StringOption0 = False

        MyBase.LicenseRequired = True

        SupportedInterfaces = New List(Of Interfaces)({Interfaces.WarehousePRO})

        SetCulture()

        GlobalData.WHProInit(True)
        ' GetName.ToString yields the full display name of the assembly, so version, culture and
        ' key token all go into this string.
        AssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.ToString

        FileTypes = New List(Of JalreTia.FileTypes)({JalreTia.FileTypes.XML})
    End Sub

    ''' <summary>
    ''' On any exception the handler logs it, stops the server, marks it not started and posts the
    ''' error text as the server message.
    ''' </summary>
    Private Sub myTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles myTimer.Elapsed
        Dim now As DateTime
        Try
            Select Case StartTypeSendData
                Case StartTypes.DoNotStart
                Case StartTypes.Cycle
                Case StartTypes.EveryDayAtExactTime
                    now = DateTime.Now
                    If now.ToString("HH:mm:ss") = TimeToSendData.ToString("HH:mm:ss") Then
                    End If
                Case StartTypes.ExactDateTime
                    now = DateTime.Now
                    If now.ToString("dd/MM/yyyy HH:mm:ss") = TimeToSendData.ToString("dd/MM/yyyy HH:mm:ss") Then
                    End If
            End Select
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex.Message)
            StopWorking()
            Started = False
            ServerMessage = "Error rebuilding. Error: " & vbNewLine & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Val reads the leading numeric part of the text with a dot as decimal separator, and the
    ''' invariant culture writes the result back with a dot, so the SQL number never depends on the
    ''' thread culture. Examples: "3.75" gives "3.75", "1,5" stops at the comma and gives "1", and
    ''' an empty or DBNull value gives "0".
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As Object) As String
        Return Val(value.ToString).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; "O'Brien"
    ''' becomes "O''Brien", and DBNull becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Processes every ExportRecipes_*.xml file in IN one after another: reads it into
    ''' ImportDataSet, maps its goods to local goods (adding the unmatched ones), remaps operation
    ''' GoodIDs, inserts the recipes not already present, archives the file and posts a summary.
    ''' Errors opening or reading a file end the whole method through StopWorking; errors from the
    ''' goods step propagate to StartWorking's handler.
    ''' </summary>
    Private Sub ImportRecipes()
        Dim exportPath As String
        Dim ArchiveFileName As String
        Dim fileStream As IO.FileStream
        Dim ImportFileName As String
        Dim FileArray As String()
        Dim ImportDataSet As System.Data.DataSet
        Dim ExistingRecipesDataset As System.Data.DataSet
        Dim ExistingGoodsDataset As System.Data.DataSet
        Dim newRow As DataColumn
        Dim GoodRecord As Telbebex.Common.CommonModule.TGood
        Dim NewGoodID As Integer
        Dim SQL As String
        Dim OperationAcct As Integer
        Dim K As Integer
        Dim L As Integer
        Dim N As Integer
        Dim M As Integer
        Dim K1, L1 As Integer

        Dim GroupID As Integer = 0

        ImportDataSet = New System.Data.DataSet()
        ExistingRecipesDataset = New System.Data.DataSet()
        ExistingGoodsDataset = New System.Data.DataSet()
        ' Reset here so StartWorking only sees True when this call actually finished at least one
        ' file.
        HaveImport = False

        ' With no IN folder or no matching file, control jumps to DoWeNeedExport, which only
        ' returns the state to idle.
        If IO.Directory.Exists(GlobalExchangeFolder & "\IN") Then
            Dim filecount = FileIO.FileSystem.GetFiles(GlobalExchangeFolder & "\IN\", FileIO.SearchOption.SearchTopLevelOnly, "ExportRecipes_*.xml").Count
            If filecount = 0 Then
                GoTo DoWeNeedExport
            End If

            FileArray = IO.Directory.GetFiles(GlobalExchangeFolder & "\IN\", "ExportRecipes_*.xml")
            For Each ImportFileName In FileArray
                ServerActiveState = ServerActiveState.DataExchange
                ' DataSet.Clear removes rows but keeps the tables and columns, so each file is
                ' read into the schema left by the previous one.
                ImportDataSet.Clear()
                ExistingGoodsDataset.Clear()
                ExistingRecipesDataset.Clear()
                NewGoodsAdded = 0
                NewSampleRecipesAdded = 0
                NewComplesRecipesAdded = 0

                Try
                    ' A file that cannot be opened stops the server and returns immediately,
                    ' leaving it and any remaining files in IN; files already handled stay
                    ' archived.
                    fileStream = New IO.FileStream(ImportFileName, IO.FileMode.Open)
                Catch ex As Exception
                    MsgBox("Error" & vbNewLine & ex.Message)
                    Me.StopWorking()
                    Exit Sub
                End Try

                Try
                    ' ReadXml expects the Goods and Operations tables written by ExportRecipes;
                    ' since that file carries no schema, read values arrive as text and null
                    ' columns arrive as DBNull, which is why later comparisons rely on late-bound
                    ' conversion. The Finally closes the stream on success and failure alike.
                    ImportDataSet.ReadXml(fileStream)
                Catch ex As Exception
                    MsgBox("Error" & vbNewLine & ex.Message)
                    Me.StopWorking()
                    Exit Sub
                Finally
                    fileStream.Close()
                End Try

                ' The extra column holds the local ID of each incoming good; on the second and
                ' later files the column already exists from the reused schema, the Add throws,
                ' and the empty catch lets processing continue.
                Try
                    newRow = New DataColumn("NewGoodID", System.Type.GetType("System.Int32"))
                    ImportDataset.Tables("Goods").Columns.Add(newRow)
                Catch ex As Exception

                End Try

                ' The snapshot of local recipes is taken once per file, so recipes inserted from
                ' earlier rows of this same file are not in it; repeated headers within one file
                ' are left to the second CheckForDublicatedRecipes call.
                ExistingRecipesDataset = GlobalData.WHPro.dbApp.ExecuteDataset("select * from operations where (opertype=20 or opertype=21) order by acct,opertype desc")
                ExistingGoodsDataset = GlobalData.WHPro.dbApp.ExecuteDataset("select * from goods")

                GroupID = 0

                ' Every good created from this file is placed in the group whose ID AddGroupPath
                ' returns here.
                GroupID = GlobalData.WHPro.groups.AddGroupPath("New Recipes")

                ' Linear scan of local goods for each incoming good: a match needs equal Code and
                ' Name, or an incoming Code of a single space together with an equal Name; either
                ' way NewGoodID receives the local ID and no new good is created.
                For N = 0 To ImportDataset.Tables("Goods").Rows.Count - 1
                    For M = 0 To ExistingGoodsDataset.Tables(0).Rows.Count - 1
                        If ImportDataset.Tables("Goods").Rows(N)("Code") = ExistingGoodsDataset.Tables(0).Rows(M)("Code") _
                        And ImportDataset.Tables("Goods").Rows(N)("Name") = ExistingGoodsDataset.Tables(0).Rows(M)("Name") Then
                            If ImportDataset.Tables("Goods").Rows(N)("ID") <> ExistingGoodsDataset.Tables(0).Rows(M)("ID") Then
                                ImportDataset.Tables("Goods").Rows(N)("NewGoodID") = ExistingGoodsDataset.Tables(0).Rows(M)("ID")
                            Else
                                ImportDataset.Tables("Goods").Rows(N)("NewGoodID") = ExistingGoodsDataset.Tables(0).Rows(M)("ID")
                            End If
                            GoTo NextGood
                        ElseIf ImportDataset.Tables("Goods").Rows(N)("Code").ToString = " " _
                        And ImportDataset.Tables("Goods").Rows(N)("Name") = ExistingGoodsDataset.Tables(0).Rows(M)("Name") Then
                            If ImportDataset.Tables("Goods").Rows(N)("ID") <> ExistingGoodsDataset.Tables(0).Rows(M)("ID") Then
                                ImportDataset.Tables("Goods").Rows(N)("NewGoodID") = ExistingGoodsDataset.Tables(0).Rows(M)("ID")
                            Else
                                ImportDataset.Tables("Goods").Rows(N)("NewGoodID") = ExistingGoodsDataset.Tables(0).Rows(M)("ID")
                            End If
                            GoTo NextGood
                        End If
                    Next

                    ' Reached only when no local good matched. CStr on a DBNull column (an element
                    ' missing from the XML) throws InvalidCastException, which is not caught here
                    ' and ends the run through StartWorking's handler.
                    GoodRecord = New Telbebex.Common.CommonModule.TGood
                    GoodRecord.Code = CStr(ImportDataset.Tables("Goods").Rows(N)("Code"))
                    GoodRecord.BarCode1 = CStr(ImportDataset.Tables("Goods").Rows(N)("Barcode1"))
                    GoodRecord.BarCode2 = CStr(ImportDataset.Tables("Goods").Rows(N)("BarCode2"))
                    GoodRecord.BarCode3 = CStr(ImportDataset.Tables("Goods").Rows(N)("BarCode3"))
                    GoodRecord.BarCode3 = CStr(ImportDataset.Tables("Goods").Rows(N)("BarCode3"))
                    GoodRecord.Catalog1 = CStr(ImportDataset.Tables("Goods").Rows(N)("Catalog1"))
                    GoodRecord.Catalog2 = CStr(ImportDataset.Tables("Goods").Rows(N)("Catalog2"))
                    GoodRecord.Catalog3 = CStr(ImportDataset.Tables("Goods").Rows(N)("Catalog3"))
                    GoodRecord.Description = CStr(ImportDataset.Tables("Goods").Rows(N)("Description"))
                    GoodRecord.DisplayName = CStr(ImportDataset.Tables("Goods").Rows(N)("Name"))
                    GoodRecord.GroupID = GroupID
                    GoodRecord.IsVeryUsed = CBool(ImportDataset.Tables("Goods").Rows(N)("IsVeryUsed"))
                    GoodRecord.Measure1 = CStr(ImportDataset.Tables("Goods").Rows(N)("Measure1"))
                    GoodRecord.Measure2 = CStr(ImportDataset.Tables("Goods").Rows(N)("Measure2"))
                    GoodRecord.MinQtty = CDbl(ImportDataset.Tables("Goods").Rows(N)("MinQtty"))
                    GoodRecord.Name = CStr(ImportDataset.Tables("Goods").Rows(N)("Name"))
                    GoodRecord.NominalQtty = CDbl(ImportDataset.Tables("Goods").Rows(N)("NormalQtty"))
                    GoodRecord.PriceIn = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceIn"))
                    GoodRecord.PriceOut1 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut1"))
                    GoodRecord.PriceOut2 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut2"))
                    GoodRecord.PriceOut3 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut3"))
                    GoodRecord.PriceOut4 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut4"))
                    GoodRecord.PriceOut5 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut5"))
                    GoodRecord.PriceOut6 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut6"))
                    GoodRecord.PriceOut7 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut7"))
                    GoodRecord.PriceOut8 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut8"))
                    GoodRecord.PriceOut9 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut9"))
                    GoodRecord.PriceOut10 = CDbl(ImportDataset.Tables("Goods").Rows(N)("PriceOut10"))
                    GoodRecord.Ratio = CDbl(ImportDataset.Tables("Goods").Rows(N)("Ratio"))
                    GoodRecord.Type = CInt(ImportDataset.Tables("Goods").Rows(N)("Type"))
                    GoodRecord.VATGroupID = 1

                    ' The ID of the new good is read back from goods.Good after Add, so the rows
                    ' below and the remapping step use whatever ID Add assigned.
                    GlobalData.WHPro.goods.Good = GoodRecord
                    GlobalData.WHPro.goods.Add()

                    NewGoodID = GlobalData.WHPro.goods.Good.ID

                    ' The -1 flag values coming from the file are written with direct UPDATE
                    ' statements on the new row.
                    If ImportDataset.Tables("Goods").Rows(N)("IsRecipe") = -1 Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update goods set isrecipe=-1 where id=" & NewGoodID.ToString & "")
                    End If

                    If ImportDataset.Tables("Goods").Rows(N)("IsVeryUsed") = -1 Then
                        GlobalData.WHPro.dbApp.ExecuteNonQuery("Update goods set isveryused=-1 where id=" & NewGoodID.ToString & "")
                    End If

                    ' Stored so the remapping loop below can translate source IDs into local ones.
                    ImportDataset.Tables("Goods").Rows(N)("NewGoodID") = NewGoodID

                    NewGoodsAdded = NewGoodsAdded + 1
NextGood:
                Next

                ' Each operation takes the NewGoodID of the first good row whose source ID equals
                ' its GoodID; for example source good 7 matched to local good 42 turns every
                ' operation with GoodID 7 into 42. Operations whose GoodID has no good row keep
                ' their source value.
                For K = 0 To ImportDataset.Tables("Operations").Rows.Count - 1
                    For L = 0 To ImportDataset.Tables("Goods").Rows.Count - 1
                        If ImportDataset.Tables("Operations").Rows(K)("GoodID") = ImportDataset.Tables("Goods").Rows(L)("ID") Then
                            ImportDataset.Tables("Operations").Rows(K)("GoodID") = ImportDataset.Tables("Goods").Rows(L)("NewGoodID")
                            Exit For
                        End If
                    Next
                Next

                ' Only opertype 21 headers start an insert; their opertype 20 rows are consumed by
                ' the While loop below. This relies on the file's order (acct, then opertype
                ' descending, as ExportRecipes writes it), which places each header directly
                ' before its components.
                For zzz = 0 To ImportDataset.Tables("Operations").Rows.Count - 1
                    If ImportDataset.Tables("Operations").Rows(zzz)("Opertype") = 21 Then
                        For xxx = 0 To ExistingRecipesDataset.Tables(0).Rows.Count - 1
                            ' A header is skipped when a local header already exists for the same
                            ' GoodID with Qtty 1 on both sides; a header with Qtty 2 for the same
                            ' good is still inserted.
                            If ImportDataset.Tables("Operations").Rows(zzz)("GoodID") = ExistingRecipesDataset.Tables(0).Rows(xxx)("GoodID") _
                            And (ImportDataset.Tables("Operations").Rows(zzz)("Opertype") = 21 And ExistingRecipesDataset.Tables(0).Rows(xxx)("Opertype") = 21) _
                            And (ImportDataset.Tables("Operations").Rows(zzz)("Qtty") = 1 And ExistingRecipesDataset.Tables(0).Rows(xxx)("Qtty") = 1) Then
                                GoTo NextRow
                            End If
                        Next

                        ' The new Acct is one past the largest existing recipe Acct; if the query
                        ' fails, including when no recipe exists and max returns DBNull so CInt
                        ' throws, the value stays 1.
                        OperationAcct = 1
                        Try
                            OperationAcct = CInt(GlobalData.WHPro.dbApp.ExecuteScalar("select max(acct)+1 from operations where opertype=21"))
                        Catch ex As Exception

                        End Try

                        Try

                            If ImportDataset.Tables("Operations").Rows(zzz)("Opertype") = 21 Then
                                ' The source Acct identifies which following opertype 20 rows
                                ' belong to this header.
                                K1 = CInt(ImportDataset.Tables("Operations").Rows(zzz)("Acct"))
                                SQL = "INSERT INTO operations (OperType, Acct, GoodID, PartnerID, ObjectID, OperatorID, Qtty, Sign, PriceIn, PriceOut, " _
                                                            & "VATIn, VATOut, Discount, CurrencyID, CurrencyRate, [Date], Lot, LotID, [Note], SrcDocID, UserID, UserRealTime) "
                                ' The header, its components and the nextacct marker share one
                                ' transaction, committed below or rolled back in the catch, so a
                                ' recipe is never left half inserted.
                                GlobalData.WHPro.dbApp.BeginTransaction()
                                ' Besides the row's GoodID, Qtty, prices, VAT values and Note,
                                ' fixed values are written: PartnerID, ObjectID and OperatorID 1,
                                ' Sign 0, Discount 0, CurrencyID 1, CurrencyRate 1, today as Date,
                                ' a single-space Lot, LotID 1, SrcDocID 0, UserID 1 and the
                                ' current time as UserRealTime.
                                GlobalData.WHPro.dbApp.ExecuteNonQuery(SQL & _
                                    " VALUES (21, " & OperationAcct.ToString & "," & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("GoodID")) & ",1,1,1," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("Qtty")) & ",0," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("PriceIn")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("PriceOut")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("VatIn")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(zzz)("VatOut")) & "," _
                                    & "0,1,1,'" & System.DateTime.Now.ToString("yyyy-MM-dd") & "',' ',1,'" _
                                    & SqlText(ImportDataset.Tables("Operations").Rows(zzz)("Note")) & "',0,1,'" _
                                    & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "')")

                                L1 = zzz + 1
                                ' Copies consecutive rows with the same source Acct and opertype
                                ' 20 under the new Acct, stopping at the first row that differs.
                                ' For rows [21 acct 5, 20 acct 5, 20 acct 5, 21 acct 6] and a
                                ' header at index 0, indexes 1 and 2 are inserted and index 3
                                ' stops the loop.
                                While K1 = ImportDataset.Tables("Operations").Rows(L1).Item("Acct") _
                                And ImportDataset.Tables("Operations").Rows(L1).Item("Opertype") = 20
                                    GlobalData.WHPro.dbApp.ExecuteNonQuery(SQL & _
                                    " VALUES (20, " & OperationAcct.ToString & "," & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("GoodID")) & ",1,1,1," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("Qtty")) & ",0," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("PriceIn")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("PriceOut")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("VatIn")) & "," _
                                    & SqlNumber(ImportDataset.Tables("Operations").Rows(L1).Item("VatOut")) & "," _
                                    & "0,1,1,'" & System.DateTime.Now.ToString("yyyy-MM-dd") & "',' ',1,'" _
                                    & SqlText(ImportDataset.Tables("Operations").Rows(L1).Item("Note")) & "',0,1,'" _
                                    & System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "')")
                                    ' Leaves the loop at the last row of the table so Rows(L1) is
                                    ' never read past the end.
                                    If L1 + 1 > ImportDataset.Tables("Operations").Rows.Count - 1 Then
                                        Exit While
                                    End If
                                    L1 = L1 + 1
                                End While

                                ' Deleting before inserting leaves exactly one marker row for this
                                ' Acct; Acct 12 gives the value RCI12.
                                GlobalData.WHPro.dbApp.ExecuteNonQuery("DELETE FROM nextacct WHERE NextAcct = 'RCI" & OperationAcct.ToString & "'")
                                GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO nextacct (NextAcct) VALUES ('RCI" & OperationAcct.ToString & "')")
                                GlobalData.WHPro.dbApp.CommitTransaction()
                                NewSampleRecipesAdded = NewSampleRecipesAdded + 1
                            End If
                            ' Moves on to the next operation row, bypassing the NextRow label used
                            ' by skipped headers.
                            Continue For

                        Catch ex As Exception
                            ' A failure rolls back only the current recipe, logs and stops the
                            ' server, yet the loop still continues with the remaining rows.
                            GlobalData.WHPro.dbApp.RollBackTransaction()
                            Logger.RegisterMessage(Me, ex.Message)
                            StopWorking()
                            Continue For
                        End Try

NextRow:
                        Continue For
                    End If
                Next

                exportPath = String.Empty
                exportPath = IO.Path.GetFileName(ImportFileName)
                ArchiveFileName = String.Empty
                ' Overwrites any file of the same name in ARCHIVE\IN and then deletes the source;
                ' if either step fails the error is ignored and the file stays in IN, where the
                ' next run will import it again.
                ArchiveFileName = GlobalExchangeFolder & "\ARCHIVE\IN\" & exportPath
                Try
                    IO.File.Copy(ImportFileName, ArchiveFileName, True)
                    IO.File.Delete(ImportFileName)
                Catch ex As Exception
                End Try
                ServerMessage = MsgSuccImportString & ImportFileName.ToString & vbNewLine & NewGoodsAdded.ToString & Me.MsgNewGoodsAddedString & vbNewLine & NewSampleRecipesAdded.ToString & Me.MsgNewRecipesAddedString
                ' Set even when the file added no goods or recipes, which is enough for
                ' StartWorking to skip the export.
                HaveImport = True
            Next

        End If
DoWeNeedExport:
        ' Reached when IN is missing, holds no matching file, or after every file was processed.
        ServerActiveState = ServerActiveState.idle
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Writes every recipe operation (opertype 20 and 21) plus the goods they reference into one
    ''' XML file in OUT, in the shape ImportRecipes reads back.
    ''' </summary>
    Private Sub ExportRecipes()
        ServerActiveState = ServerActiveState.DataExchange
        Dim exportfname As String
        Dim Day, Month, Year As String
        Dim ExportDataSet As System.Data.DataSet = New System.Data.DataSet()

        Dim dt As System.Data.DataTable = New System.Data.DataTable()
        dt.TableName = "Operations"
        Dim dtGoods As System.Data.DataTable = New System.Data.DataTable("Goods")
        dtGoods.TableName = "Goods"


        ' Ordering by acct and then opertype descending places each 21 header before its 20 rows,
        ' the order the import's While loop depends on.
        ExportDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("select * from operations where (opertype=20 or opertype=21) order by acct,opertype desc")
        dt = ExportDataSet.Tables(0)

        ' This call replaces ExportDataSet, while dt still holds the operations table of the first
        ' result.
        ExportDataSet = GlobalData.WHPro.dbApp.ExecuteDataset("select * from goods where id in (select goodid from operations where opertype=20 or opertype=21)")
        dtGoods = ExportDataSet.Tables(0)

        dt.TableName = "Operations"
        dtGoods.TableName = "Goods"
        ' The DataSet name becomes the root element of the written XML.
        ExportDataSet.DataSetName = "ExportRecipes"

        ' A DataTable can belong to only one DataSet at a time, so copies are added; adding dt
        ' itself would throw because it still belongs to the first result.
        ExportDataSet.Tables.Clear()
        ExportDataSet.Tables.Add(dt.Copy())
        ExportDataSet.Tables.Add(dtGoods.Copy())

        Year = System.DateTime.Now.Year.ToString
        Month = System.DateTime.Now.Month.ToString
        Day = System.DateTime.Now.Day.ToString


        ' Month and day are not zero-padded (month 3, day 7 gives "37" after the year), and a
        ' second export for the same database on the same day overwrites the file. WriteXml with a
        ' file name writes no schema.
        exportfname = GlobalExchangeFolder & "\OUT\ExportRecipes_" & GlobalData.WHPro.dbApp.DatabaseName & "_" & Year & Month & Day & ".xml"
        ExportDataSet.WriteXml(exportfname)

        ServerMessage = MsgSuccExportString & ControlChars.NewLine & exportfname
        ExportDataSet.Clear()
        dt.Clear()
        dtGoods.Clear()

    End Sub

    ''' <summary>
    ''' Compares the parent of the UI culture, so "bg-BG" yields "bg" and matches, while a neutral
    ''' "bg" culture has the invariant parent, matches nothing and leaves the message fields as they
    ''' were.
    ''' </summary>
    Private Sub TranslateStrings()
        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "bg" Then
            MsgDublicatedRecipesFixed = MsgDublicatedRecipesFixedBG
            MsgSuccExportString = MsgSuccExportStringBG
            MsgSuccImportString = MsgSuccImportStringBG
            MsgNewGoodsAddedString = MsgNewGoodsAddedStringBG
            MsgNewRecipesAddedString = MsgNewRecipesAddedStringBG
        End If

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "en" Then
            MsgDublicatedRecipesFixed = MsgDublicatedRecipesFixedEN
            MsgSuccExportString = MsgSuccExportStringEN
            MsgSuccImportString = MsgSuccImportStringEN
            MsgNewGoodsAddedString = MsgNewGoodsAddedStringEN
            MsgNewRecipesAddedString = MsgNewRecipesAddedStringEN
        End If

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ru" Then
            MsgDublicatedRecipesFixed = MsgDublicatedRecipesFixedRU
            MsgSuccExportString = MsgSuccExportStringRU
            MsgSuccImportString = MsgSuccImportStringRU
            MsgNewGoodsAddedString = MsgNewGoodsAddedStringRU
            MsgNewRecipesAddedString = MsgNewRecipesAddedStringRU
        End If

        If Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString = "ro" Then
            MsgDublicatedRecipesFixed = MsgDublicatedRecipesFixedRO
            MsgSuccExportString = MsgSuccExportStringRO
            MsgSuccImportString = MsgSuccImportStringRO
            MsgNewGoodsAddedString = MsgNewGoodsAddedStringRO
            MsgNewRecipesAddedString = MsgNewRecipesAddedStringRO
        End If
    End Sub

    ''' <summary>
    ''' Keeps one opertype 21 row per GoodID and deletes the rest, with their opertype 20 rows.
    ''' This runs before the import and again after it.
    ''' </summary>
    Private Sub CheckForDublicatedRecipes()
        Dim PresentData As DataSet = New DataSet()
        Dim AllData As DataSet = New DataSet()
        Dim AllIDs As String = String.Empty

        ' Finds each GoodID that has more than one opertype 21 row.
        PresentData = GlobalData.WHPro.dbApp.ExecuteDataset("Select GoodID From Operations where OperType=21 GROUP BY GoodID HAVING Count(GoodID)>1")
        For ITable As Integer = 0 To PresentData.Tables(0).Rows.Count - 1
            AllData = GlobalData.WHPro.dbApp.ExecuteDataset("Select ID From Operations where OperType = 21 and GoodID = " & PresentData.Tables(0).Rows(ITable).Item(0).ToString & "")
            ' Starting at index 1 keeps the first ID the query returns and collects the rest; with
            ' no ORDER BY, which one survives depends on the database's row order. IDs 10, 14 and
            ' 19 give AllIDs "14,19". Each listed good has at least two rows, so J = 1 always runs
            ' and resets AllIDs from the previous good.
            For J As Integer = 1 To AllData.Tables(0).Rows.Count - 1
                If J = 1 Then
                    AllIDs = AllData.Tables(0).Rows(J).Item(0).ToString
                Else
                    AllIDs = AllIDs & "," & AllData.Tables(0).Rows(J).Item(0).ToString
                End If
            Next
            ' Components are deleted first because the subquery needs the header rows still
            ' present to look up their Acct values.
            GlobalData.WHPro.dbApp.ExecuteDataset("Delete From Operations where OperType = 20 and Acct in (Select Acct From Operations where ID in (" & AllIDs & "))")
            GlobalData.WHPro.dbApp.ExecuteDataset("Delete From Operations where ID in (" & AllIDs & ")")
            ' Counts only the removed headers: three rows for one good add 2.
            DublicatedRecipes = DublicatedRecipes + AllData.Tables(0).Rows.Count - 1
        Next


        If DublicatedRecipes > 0 Then
            ServerMessage = DublicatedRecipes.ToString & Me.MsgDublicatedRecipesFixed
            ' Waits one second after posting the count.
            Threading.Thread.Sleep(1000)
        End If

        ' Reset so the next call, for example the one after the import, counts from zero.
        DublicatedRecipes = 0

    End Sub

    ''' <summary>
    ''' Performs the whole exchange synchronously inside the Started guard and ends with
    ''' StopWorking, so each start is a single pass rather than a running service.
    ''' </summary>
    Public Overrides Sub StartWorking()
        MyBase.StartWorking()
        defString = System.Text.Encoding.GetEncoding(GlobalData.EncodingDictionary.Item(ServerEncoding))
        Try
            If Not Started Then
                Started = True
                GlobalData.WHProInit(True)
                Logger.RegisterMessage(Me, "Started")
                Me.TranslateStrings()
                If Not IO.Directory.Exists(GlobalExchangeFolder & "\ARCHIVE\IN\") Then
                    IO.Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE\IN\")
                End If
                If Not IO.Directory.Exists(GlobalExchangeFolder & "\ARCHIVE\OUT\") Then
                    IO.Directory.CreateDirectory(GlobalExchangeFolder & "\ARCHIVE\OUT\")
                End If
                If Not IO.Directory.Exists(GlobalExchangeFolder & "\IN\") Then
                    IO.Directory.CreateDirectory(GlobalExchangeFolder & "\IN\")
                End If
                If Not IO.Directory.Exists(GlobalExchangeFolder & "\OUT\") Then
                    IO.Directory.CreateDirectory(GlobalExchangeFolder & "\OUT\")
                End If
                Me.CheckForDublicatedRecipes()
                Me.ImportRecipes()
                ' Export happens only when no file was imported in this pass.
                If Not HaveImport Then
                    Me.ExportRecipes()
                End If
                Me.CheckForDublicatedRecipes()
                StopWorking()
            End If
        Catch ex As Exception
            ' Any exception escaping the steps above, such as a conversion failure while creating
            ' goods, lands here, is logged and stops the server.
            Logger.RegisterMessage(Me, ex)
            StopWorking()
        End Try
        GC.Collect()
    End Sub

    Public Overrides Sub StopWorking()
        Try
            ' Guarded by Started, so a second call does nothing; for example after ImportRecipes
            ' has already stopped the server, the StopWorking at the end of StartWorking returns
            ' without effect.
            If Started Then
                Started = False
                myTimer.Stop()
                GC.Collect()
                MyBase.StopWorking()
                Logger.RegisterMessage(Me, "Stopped")
                ServerActiveState = ServerActiveState.stopped
            End If
        Catch ex As Exception
            Logger.RegisterMessage(Me, ex)
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' The server's display name is the fixed type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SERVER_TYPE_NAME
    End Function

End Class
