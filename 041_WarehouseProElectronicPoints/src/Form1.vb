' Shows the partners of one partner group in a grid with each partner's obligation and unused
' advance, and lets the user credit, reset or settle those amounts by inserting rows into the
' Payments table on SQL Server. The caller sets Server, Login, Database, Password, Language and
' PartnersGroupsCode before the form loads, because every handler builds its connection string
' from those fields. Each database action opens a new connection into the shared
' myConn/myCmd/myReader fields and closes it before returning. The grid columns are filled by
' ButtRefresh_Click and read by position in every other handler: 0 mark, 1 partner name, 2
' obligation, 3 partner id, 4 unused advance. changelanguage fills the msg fields that all the
' message boxes use, and Timer1, started by the first refresh, keeps the marked totals and labels
' current.
Imports System.Threading
Public Class Form1
    ''' <summary>
    ''' Shared by every handler: each one replaces myConn and myCmd with new objects, so no command
    ''' or reader outlives the handler that created it.
    ''' </summary>
    Dim myConn As SqlClient.SqlConnection
    Dim myCmd As SqlClient.SqlCommand
    Dim myReader As SqlClient.SqlDataReader
    Dim WorkWithScripts As Boolean = False
    ''' <summary>
    ''' Filled in Form1_Load from the default Registration row and appended to the window title by
    ''' changelanguage; it stays empty if no such row exists.
    ''' </summary>
    Public company As String = ""
    Public markedpartners As Integer = 0
    Public initialisation As Integer = 0
    ''' <summary>
    ''' Used as the LIKE pattern for the partner list in ButtRefresh_Click exactly as given, but
    ''' with '%' appended in ButtCheckOut_Click. A code "A1" therefore lists only group "A1" in the
    ''' grid, yet settles "A1", "A10", "A1B" and so on.
    ''' </summary>
    Public PartnersGroupsCode As String = ""

    ''' <summary>
    ''' All msg fields stay empty until changelanguage runs with one of the codes "bg", "ru", "en"
    ''' or "ro". For any other Language value every message box shows an empty text or only the
    ''' appended details.
    ''' </summary>
    Public msgNoConnection As String = ""
    Public msgErrorWhenReadingGroups As String = ""
    Public msgErrorWhenReadingObjects As String = ""
    Public msgErrorWhenReadingPartnersGroups As String = ""
    Public msgErrorNoMarkedPartner As String = ""
    Public msgErrorReadNextAcctAP As String = ""
    Public msgErrorWhenWritingNextAcctAP As String = ""
    Public msgErrorWhenWritingAP As String = ""
    Public msgErrorNoMarkedPartnerWithSum As String = ""
    Public msgErrorNoPartnerswithObligations As String = ""
    Public msgSuccessfulSaving As String = ""
    Public msgSuccessfulClearing As String = ""
    Public msgSuccessfulPaying As String = ""
    Public msgAttPartnerWithBalance As String = ""
    Public msgEnterSumforAdd As String = ""
    Public msgEnteredSumIsSmallerThan0 As String = ""
    Public msgCountMarkedPartners As String = ""
    Public msgTotalSumForAdd As String = ""
    Public msgAreYouSureWanttoContinue As String = ""
    Public msgTotalSumForClear As String = ""
    Public msgCountPartnersWithObligations As String = ""
    Public msgTotalSumToBePayed As String = ""
    Public Language As String
    Public Server As String = ""
    Public Login As String = ""
    Public Database As String = ""
    Public Password As String = ""
    ''' <summary>
    ''' Countdown for Timer2: each tick subtracts one until zero. Starting from 2, the first tick
    ''' gives 1, the second gives 0, and the third shows the message and stops the timer.
    ''' </summary>
    Public timeout As Integer = 2



    ''' <summary>
    ''' Runs once when the form is shown. It reads the company name, applies the language, and loads
    ''' the object list, in that order.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DateTimePicker1.Value = Today.Date
        ' The connection string is assembled from the public fields, so they must be assigned
        ' before Show; if they are empty, Open fails in the Try below.
        Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")
        Me.myCmd = myConn.CreateCommand
        ' Registration rows with isdefault = -1 are taken as the default company.
        myCmd.CommandText = "Select Company from Registration where isdefault=-1"
        Try
            myConn.Open()
        Catch ex As Exception
            MsgBox(msgNoConnection & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        myReader = myCmd.ExecuteReader
        ' If several rows match, the last one read wins; if none match, company keeps its previous
        ' value.
        While myReader.Read
            company = myReader.GetString(0).ToString
        End While
        myConn.Close()
        ' Setting Checked raises CheckedChanged when the button was not already checked, and that
        ' handler also calls changelanguage. The explicit call below still relabels the form when
        ' the button was already checked and no event fires.
        If Language = "bg" Then
            RadioButtonBG.Checked() = True
            changelanguage()
        End If
        If Language = "ru" Then
            RadioButtonRU.Checked() = True
            changelanguage()
        End If
        If Language = "en" Then

            RadioButtonEN.Checked = True

            changelanguage()
        End If

        If Language = "ro" Then
            RadioButtonRO.Checked = True
            changelanguage()
        End If

        ' Filled after the language so that msgErrorWhenReadingObjects already has text if the
        ' read fails.
        readgroupsandobjects()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the database for the current PartnersGroupsCode, and all marks are
    ''' lost. The other handlers work only on what this method put in the grid.
    ''' </summary>
    Private Sub ButtRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtRefresh.Click
        DataGridView1.Rows.Clear()
        Dim dt As New DataTable
        Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")
        Me.myCmd = myConn.CreateCommand
        ' For each partner, zadylj is the negated signed sum (Qtty*Sign*Mode) of payment types 2
        ' and 16, and avansovo is the signed sum of type 36. Both are rounded to 2 decimals, and 0
        ' is used when no rows exist. Example: type-2 rows giving -15 and +5 sum to -10, shown as
        ' obligation 10. The WHERE on PartnersGroups.code drops partners without a group even
        ' though the join is outer.
        myCmd.CommandText = "select partners.company ,(select isnull(round(SUM(payments.qtty*payments.sign*payments.mode)*-1,2),0) from Payments where Partners.id=payments.partnerid and (payments.OperType=2 or Payments.opertype=16)) as zadylj,partners.id,(select isnull(round(SUM(payments.qtty*payments.sign*payments.mode),2),0) from Payments where Partners.id=payments.partnerid and (Payments.opertype=36)) as avansovo from Partners left outer join PartnersGroups on  Partners.GroupID=PartnersGroups.ID where PartnersGroups.code like @code group by partners.company,partners.id"
        ' The code goes in as a parameter, so the pattern matches wildcards only if the code
        ' itself contains them.
        myCmd.Parameters.AddWithValue("@code", PartnersGroupsCode.ToString)
        Try
            myConn.Open()
        Catch ex As Exception
            MsgBox(msgErrorWhenReadingPartnersGroups & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        myReader = myCmd.ExecuteReader
        dt.Load(myReader)

        For x = 0 To dt.Rows.Count - 1
            ' Query columns 0 to 3 are company, zadylj, id and avansovo, so obligation lands in
            ' grid column 2 and id in column 3. All values are stored as text, and later
            ' comparisons such as Value > 0 rely on late binding to convert that text to a number.
            DataGridView1.Rows.Add(0, dt.Rows(x).Item(0).ToString, dt.Rows(x).Item(1).ToString, dt.Rows(x).Item(2).ToString, dt.Rows(x).Item(3).ToString)
        Next
        ' Mark and unmark become usable only once a list has been loaded.
        ButtMarkAll.Enabled = True
        ButtDeMarkAll.Enabled = True
        myConn.Close()
        ' Starts the periodic recalculation of the marked totals in Timer1_Tick.
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Loads the Objects combo from the Objects table, skipping ID 1, with Name shown and ID as the
    ''' value. The write handlers call this after saving; it does not reload the grid, so the grid's
    ''' amounts stay as they were until Refresh is pressed.
    ''' </summary>
    Private Sub readgroupsandobjects()
        Dim dt As New DataTable
        Dim dtSource As New DataTable
        Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")
        Me.myCmd = myConn.CreateCommand
        myCmd.CommandText = "Select Name,id from Objects where ID<>1 order by ID asc"
        Try
            myConn.Open()
        Catch ex As Exception
            MsgBox(msgErrorWhenReadingObjects & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        Me.myReader = myCmd.ExecuteReader
        dtSource.Load(myReader)
        Objects.DataSource = dtSource
        Objects.DisplayMember = "Name"
        Objects.ValueMember = "ID"
        myConn.Close()

    End Sub

    ''' <summary>
    ''' Marks only rows whose obligation is zero or more. Rows with a negative obligation keep
    ''' whatever mark they already had.
    ''' </summary>
    Private Sub ButtMarkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtMarkAll.Click
        For x = 0 To DataGridView1.Rows.Count - 1
            If DataGridView1.Rows.Item(x).Cells(2).Value >= 0 Then DataGridView1.Rows.Item(x).Cells(0).Value = True
        Next
    End Sub

    Private Sub ButtDeMarkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDeMarkAll.Click
        For x = 0 To DataGridView1.Rows.Count - 1
            DataGridView1.Rows.Item(x).Cells(0).Value = False
        Next
    End Sub

    ''' <summary>
    ''' Credits the same entered sum to every marked partner, one INSERT per partner, all on one
    ''' connection inside one transaction.
    ''' </summary>
    Private Sub AddMoneyToGroup_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles ButtAddMoneyToGroup.Click


        Dim AcctUsed As Integer = 0
        Dim dt As New DataTable
        Dim MarkedPartnersCount As Integer = 0
        Dim TotalAmount As Double = 0
        Dim MarkedPartnersWithBalance As Integer = 0
        Dim MarkedCount As Integer


        For x = 0 To DataGridView1.Rows.Count - 1
            ' Counts all marked rows, and separately the marked rows whose advance (column 4) is
            ' already above zero, for the warning below.
            If DataGridView1.Rows.Item(x).Cells(0).Value = True Then MarkedPartnersCount += 1
            If DataGridView1.Rows.Item(x).Cells(0).Value = True And DataGridView1.Rows(x).Cells(4).Value > 0 Then MarkedPartnersWithBalance += 1
        Next
        If MarkedPartnersCount < 1 Then
            MsgBox(msgErrorNoMarkedPartner, MsgBoxStyle.Information)
            Exit Sub

        End If
        ' The question is asked whenever at least one marked partner already has a positive
        ' advance.
        If MarkedPartnersWithBalance > 0 Then
            Dim MyResult = MsgBox(msgAttPartnerWithBalance, MsgBoxStyle.YesNo)
            If MyResult = MsgBoxResult.No Then
                Exit Sub
            End If

        End If

        ' InputBox returns an empty string on Cancel, which skips the whole operation.
        Dim AdvancePaymentToGroup As String = InputBox(msgEnterSumforAdd, msgEnterSumforAdd, "0.00")
        If AdvancePaymentToGroup <> "" Then

            ' Text that is not a number, zero, negative amounts and anything under 0.01 are refused.
            Dim EnteredAmount As Double
            ' Parsing follows the current culture's number format, so "12,50" and "12.50" are read
            ' differently depending on the machine. Example: "0.005" and "-3" are both refused.
            If Not Double.TryParse(AdvancePaymentToGroup, EnteredAmount) OrElse EnteredAmount < 0.01 Then
                MsgBox(msgEnteredSumIsSmallerThan0, MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            TotalAmount = 0
            MarkedCount = 0
            For x = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows.Item(x).Cells(0).Value = True Then
                    ' Adding the text to a Double converts it each time, so the total is the
                    ' entered amount times the number of marked rows; 12.5 for 3 partners gives
                    ' 37.5.
                    TotalAmount = TotalAmount + AdvancePaymentToGroup
                    MarkedCount += 1
                End If
            Next
            Dim myresult = MsgBox(msgCountMarkedPartners & MarkedCount.ToString & msgTotalSumForAdd & TotalAmount.ToString, MsgBoxStyle.YesNo, msgAreYouSureWanttoContinue)
            If myresult = MsgBoxResult.No Then
                Exit Sub
            End If

            ' Everything below runs on one connection, with every insert enlisted in myTran so
            ' that the whole group is committed or rolled back together.
            Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")
            Dim myTran As SqlClient.SqlTransaction = Nothing
            Try
                myConn.Open()
                myTran = myConn.BeginTransaction()
            Catch ex As Exception
                MsgBox(msgErrorWhenWritingAP & vbNewLine & ex.Message, MsgBoxStyle.Critical)
                myConn.Close()
                Exit Sub
            End Try

            For x = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows.Item(x).Cells(0).Value = True Then


                    ' A new command per partner keeps the parameter list to just this partner's
                    ' two values.
                    Me.myCmd = myConn.CreateCommand
                    myCmd.Transaction = myTran

                    ' Acct is always 0 here, and OperType 36 is the type that the grid's advance
                    ' column sums. Mode 1 and Sign 1 make the row count as a positive advance, so
                    ' a partner with advance 4 who is credited 10 afterwards reads 14.
                    myCmd.CommandText = "INSERT INTO [Payments] ([Acct],[OperType],[PartnerID],[Qtty],[Mode],[Sign],[Date],[UserID],[ObjectID],[UserRealTime],[Type],[TransactionNumber],[EndDate]) VALUES (" & AcctUsed.ToString & ",36,@partnerid,@qtty,1,1,getdate(),1,1,getdate(),1,'Служебно начисляване',getdate())"
                    myCmd.Parameters.AddWithValue("@partnerid", DataGridView1.Rows.Item(x).Cells(3).Value)
                    ' The amount is sent as the typed text, and the server converts it to the Qtty
                    ' column's type.
                    myCmd.Parameters.AddWithValue("@qtty", AdvancePaymentToGroup.ToString)

                    Try

                        myCmd.ExecuteNonQuery()
                    Catch ex As Exception
                        myTran.Rollback()
                        myConn.Close()
                        MsgBox(msgErrorWhenWritingAP & vbNewLine & ex.Message, MsgBoxStyle.Critical)
                        ' Rows already inserted for earlier partners are rolled back, and the
                        ' remaining partners are skipped.
                        Exit Sub
                    End Try
                End If

            Next
            Try
                ' A commit failure closes the connection without reporting success, and the grid
                ' is left unchanged.
                myTran.Commit()
            Catch ex As Exception
                myConn.Close()
                MsgBox(msgErrorWhenWritingAP & vbNewLine & ex.Message, MsgBoxStyle.Critical)
                Exit Sub
            End Try
            myConn.Close()

            MsgBox(msgSuccessfulSaving, MsgBoxStyle.Information)
            readgroupsandobjects()
        End If
    End Sub

    ''' <summary>
    ''' Writes, for every marked partner with a positive advance, one type-36 row that cancels that
    ''' advance. After a refresh the partner's advance column reads 0.
    ''' </summary>
    Private Sub MinusMoneyToGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtMinusMoneyToGroup.Click
        Dim MarkedCount As Integer
        Dim AcctUsed As Integer = 0
        Dim dt As New DataTable
        Dim MarkedPartnersCount As Integer = 0
        Dim AdvancePaymentInObject As Double = 0
        Dim MyResult As MsgBoxResult

        For x = 0 To DataGridView1.Rows.Count - 1
            ' Only marked rows with an advance above zero count, so marked partners with a zero or
            ' negative advance alone give the error message.
            If DataGridView1.Rows.Item(x).Cells(0).Value = True And DataGridView1.Rows(x).Cells(4).Value > 0 Then MarkedPartnersCount += 1
        Next
        If MarkedPartnersCount < 1 Then
            MsgBox(msgErrorNoMarkedPartnerWithSum, MsgBoxStyle.Information)
            Exit Sub
        End If

        AdvancePaymentInObject = 0
        MarkedCount = 0
        For x = 0 To DataGridView1.Rows.Count - 1
            ' This threshold is -0.005, while the write loop uses 0. A marked row with advance 0
            ' is therefore included in the count shown for confirmation but gets no row written,
            ' so the displayed count can exceed the number of partners actually reset.
            If DataGridView1.Rows.Item(x).Cells(0).Value = True And DataGridView1.Rows(x).Cells(4).Value > -0.005 Then
                AdvancePaymentInObject = AdvancePaymentInObject + DataGridView1.Rows(x).Cells(4).Value
                MarkedCount += 1
            End If
        Next
        MyResult = MsgBox(msgCountMarkedPartners & MarkedCount.ToString & msgTotalSumForClear & AdvancePaymentInObject.ToString & msgAreYouSureWanttoContinue, MsgBoxStyle.YesNo, msgAreYouSureWanttoContinue)
        If MyResult = MsgBoxResult.No Then
            Exit Sub
        End If


        For x = 0 To DataGridView1.Rows.Count - 1
            ' Mode -1 with the partner's current advance as Qtty makes the type-36 sum net to
            ' zero. Example: an advance of 7.30 gets a row with Qtty 7.30 and Mode -1.
            If DataGridView1.Rows.Item(x).Cells(0).Value = True And DataGridView1.Rows(x).Cells(4).Value > 0 Then
                ' Each partner is written on its own connection with no transaction. If one insert
                ' fails, the rows already written for earlier partners remain and the later
                ' partners are skipped.
                Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")

                Me.myCmd = myConn.CreateCommand

                myCmd.CommandText = "INSERT INTO [Payments] ([Acct],[OperType],[PartnerID],[Qtty],[Mode],[Sign],[Date],[UserID],[ObjectID],[UserRealTime],[Type],[TransactionNumber],[EndDate]) VALUES (" & AcctUsed.ToString & ",36,@partnerid,@qtty,-1,1,getdate(),1,1,getdate(),1,'Служебно нулиране',getdate())"
                myCmd.Parameters.AddWithValue("@partnerid", DataGridView1.Rows.Item(x).Cells(3).Value)
                ' The amount comes from the grid text, which the refresh query rounded to 2
                ' decimals.
                myCmd.Parameters.AddWithValue("@qtty", CStr(DataGridView1.Rows.Item(x).Cells(4).Value))

                Try
                    myConn.Open()
                    myCmd.ExecuteNonQuery()
                Catch ex As Exception
                    myConn.Close()
                    MsgBox(msgErrorWhenWritingAP & vbNewLine & ex.Message, MsgBoxStyle.Critical)
                    Exit Sub
                End Try
                myConn.Close()
            End If
        Next

        MsgBox(msgSuccessfulClearing, MsgBoxStyle.Information)
        readgroupsandobjects()
    End Sub

    ''' <summary>
    ''' Settles the obligations of every partner in the group on the server in one batch. The grid
    ''' is used only to check that some obligation exists and to show the total for confirmation.
    ''' </summary>
    Private Sub ButtCheckOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCheckOut.Click
        Dim PartnersCount As Integer
        Dim AcctUsed As Integer = 0
        Dim dt As New DataTable
        Dim PartnersWithCheckOut As Integer = 0
        Dim SUMToBePayed As Double = 0.0
        Dim MyResult As MsgBoxResult


        ' Counts rows with a positive obligation whether marked or not, matching the server batch,
        ' which also ignores marks.
        For x = 0 To DataGridView1.Rows.Count - 1
            If DataGridView1.Rows(x).Cells(2).Value > 0 Then PartnersWithCheckOut += 1
        Next
        If PartnersWithCheckOut < 1 Then
            MsgBox(msgErrorNoPartnerswithObligations, MsgBoxStyle.Information)
            Exit Sub
        End If

        SUMToBePayed = 0
        PartnersCount = 0
        For x = 0 To DataGridView1.Rows.Count - 1
            ' Uses 0.005 as the threshold, the same as the server batch's -0.005 on the unnegated
            ' sum. A row showing 0.003 passes the check above but is left out of this total and is
            ' not settled.
            If DataGridView1.Rows(x).Cells(2).Value > 0.005 Then
                SUMToBePayed = SUMToBePayed + DataGridView1.Rows(x).Cells(2).Value
                PartnersCount += 1
            End If
        Next
        MyResult = MsgBox(msgCountPartnersWithObligations & PartnersCount.ToString & msgTotalSumToBePayed & SUMToBePayed.ToString & msgAreYouSureWanttoContinue, MsgBoxStyle.YesNo, msgAreYouSureWanttoContinue)
        If MyResult = MsgBoxResult.No Then
            Exit Sub
        End If

        'If all is ok for now is time to create payment
        Me.myConn = New SqlClient.SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")


        ' The batch below runs without a transaction. If a later statement fails, the temp table
        ' is still dropped when the connection closes because it belongs to that session.
        Me.myCmd = myConn.CreateCommand

        ' The whole settlement runs as one batch on the server and ignores the grid marks: every
        ' partner in the group is settled. The # prefix makes a local temp table that only this
        ' session sees, and any leftover copy is dropped first. Payments of types 2 and
        ' 16 are grouped per Acct, partner, OperType, object and EndDate. Each group whose signed
        ' sum is below -0.005 gets one row with the negated sum, Mode 1 and Sign 1, and the same
        ' Acct, OperType, ObjectID and EndDate, so that group then nets to zero. Example: a group
        ' summing to -12.40 gets a row with qtty 12.40.
        myCmd.CommandText = "IF object_id('tempdb..#temppayments') IS NOT NULL BEGIN DROP TABLE #temppayments END " & _
         "create table #temppayments(acct int,opertype int,PartnerID int,qtty float,mode int,sign int,date smalldatetime,userid int,objectid int,Userrealtime datetime,type int,Transactionnumber nvarchar(255),Enddate smalldatetime) " & _
         "insert into #temppayments(Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate)  " & _
         "SELECT Payments.Acct,Payments.opertype,Payments.PartnerID,sum(Payments.Qtty*Payments.Mode*Payments.Sign)*-1 as qtty,1,1,GETDATE(),1,Payments.objectid,GETDATE(),1,'Служебно Разплащане',Payments.EndDate FROM Payments join Partners on Payments.PartnerID=Partners.ID join PartnersGroups on Partners.GroupID=PartnersGroups.ID where PartnersGroups.code like @code + '%' and (Payments.OperType=2 or Payments.OperType=16) group by Payments.Acct,Payments.partnerid,Payments.opertype,Payments.objectid,Payments.EndDate,PartnersGroups.code having sum(Qtty*Mode*Sign)<-0.005 " & _
         "insert into payments(Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate) " & _
         "select Acct,opertype,Partnerid,qtty,mode,sign,date,userid,objectid,Userrealtime,type,Transactionnumber,Enddate from #temppayments " & _
         " drop table #temppayments"
        ' The same group code is used here with '%' appended inside the SQL, unlike the grid
        ' query.
        myCmd.Parameters.AddWithValue("@code", PartnersGroupsCode.ToString)

        Try
            myConn.Open()
            ' All statements in the batch run in this single call; any error surfaces as one
            ' exception.
            myCmd.ExecuteNonQuery()
        Catch ex As Exception
            myConn.Close()
            MsgBox(msgErrorWhenWritingAP & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        myConn.Close()

        MsgBox(msgSuccessfulPaying, MsgBoxStyle.Information)
        readgroupsandobjects()
    End Sub

    ''' <summary>
    ''' CheckedChanged also fires on the button being unchecked, so the checks in these handlers
    ''' relabel only for the newly selected language.
    ''' </summary>
    Private Sub RadioButtonRU_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonRU.CheckedChanged
        If RadioButtonRU.Checked() = True Then
            Language = "ru"
            changelanguage()
        End If
    End Sub

    Private Sub RadioButtonBG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonBG.CheckedChanged
        If RadioButtonBG.Checked = True Then
            Language = "bg"
            changelanguage()
        End If
    End Sub

    Private Sub RadioButtonEN_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonEN.CheckedChanged
        If RadioButtonEN.Checked = True Then
            Language = "en"
            changelanguage()
        End If
    End Sub

    Private Sub RadioButtonRO_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButtonRO.CheckedChanged
        If RadioButtonRO.Checked = True Then
            Language = "ro"
            changelanguage()
        End If
    End Sub

    ''' <summary>
    ''' Sets the form title, labels, buttons, grid headers and every msg field for the language in
    ''' Language. Codes other than the four handled leave everything as it was. Timer1 calls this on
    ''' every tick, so any text set elsewhere on these controls is overwritten. Column 3, the
    ''' partner id, gets no header here.
    ''' </summary>
    Private Sub changelanguage()
        If Language = "bg" Then
            Me.Text = "Електронни точки/Клубна Система: " & company.ToString
            LabelChoosePartner.Text = "Избор Група Партньори"
            LabelChooseObject.Text = "Избор на Обект"
            LabelTodate.Text = "Към дата"
            LabelTotalMarked.Text = "Сума маркирани"

            GroupBoxLanguage.Text = "Език"
            GroupBoxPartners.Text = "Партньори в Групата"

            ButtMarkAll.Text = "Марк Всички"
            ButtDeMarkAll.Text = "Размарк Всички"
            ButtAddMoneyToGroup.Text = "Начисляване на суми по партньори"
            ButtMinusMoneyToGroup.Text = "Нулиране на начислени суми по партньори"
            ButtCreateEditScript.Text = "Създаване / Редактиране на скриптове"
            ButtCheckOut.Text = "Разплащане на Задължения"

            ' Headers are set by column index, so the grid's column order must stay as
            ' ButtRefresh_Click fills it.
            DataGridView1.Columns(0).HeaderText = "Марк"
            DataGridView1.Columns(1).HeaderText = "Партньор"
            DataGridView1.Columns(2).HeaderText = "Задължение"
            DataGridView1.Columns(4).HeaderText = "Неизполз. Авансово Плащане"


            ' The handlers join these texts with counts and sums, for example
            ' msgCountMarkedPartners & count & msgTotalSumForAdd & total, so the trailing spaces
            ' and leading commas in them form the final sentence.
            msgNoConnection = "Няма връзка с базата от данни"
            msgErrorWhenReadingGroups = "Настъпила е грешка по време на прочитането на Групите!"
            msgErrorWhenReadingObjects = "Настъпила е грешка по време на прочитането на Обектите!"
            msgErrorWhenReadingPartnersGroups = "Настъпила е грешка по време на прочитането на партньорите от групите!"
            msgErrorNoMarkedPartner = "Внимание няма маркиран Партньор"
            msgErrorReadNextAcctAP = "Настъпила е грешка по време на прочитането на следващ номер за авансово плащане или няма връзка с базата от данни"
            msgErrorWhenWritingNextAcctAP = "Настъпила е грешка по време на записването на номера на авансовото плащане"
            msgErrorWhenWritingAP = "Настъпила е грешка по време на записването на плащане"
            msgErrorNoMarkedPartnerWithSum = "Внимание няма маркиран Партньор, или маркираните партньори са със салдо 0 или <0"
            msgErrorNoPartnerswithObligations = "Внимание в избраната група няма Партньор/и със задължения"

            msgSuccessfulSaving = "Успешно Начисляване!"
            msgSuccessfulClearing = "Успешно Нулиране!"
            msgSuccessfulPaying = "Успешно Разплащане!"

            msgAttPartnerWithBalance = "Внимание има маркирани партньори с Баланс>0.Избраната сума ще се добави към сумата на партньора.Желаете ли продължение!"
            msgEnterSumforAdd = "Въведете сума за начисляване"
            msgEnteredSumIsSmallerThan0 = "Въведената сума е < 0.01"
            msgCountMarkedPartners = "Брой маркирани партньори: "
            msgTotalSumForAdd = ", Обща сума за начисляване: "
            msgAreYouSureWanttoContinue = "Желаете ли продължение"
            msgTotalSumForClear = ", Обща сума за нулиране: "
            msgCountPartnersWithObligations = "Брой партньори в групата със задължения: "
            msgTotalSumToBePayed = ", Обща сума за разплащане: "

        End If
        If Language = "ru" Then
            Me.Text = "Электронный Точки / Клубная система: " & company.ToString

            LabelChoosePartner.Text = "Выбор группы Партнеров"
            LabelChooseObject.Text = "Выбор объекта"
            LabelTodate.Text = "К дате"
            LabelTotalMarked.Text = "Сумма отмеченных"

            GroupBoxLanguage.Text = "Язык"
            GroupBoxPartners.Text = "Партнеры в Группе"

            ButtMarkAll.Text = "Отметить все"
            ButtDeMarkAll.Text = "Oтменить все"
            ButtAddMoneyToGroup.Text = "Начисление аванса"
            ButtMinusMoneyToGroup.Text = "Зануление аванса"
            ButtCheckOut.Text = "Погашение обязательств"
            ButtCreateEditScript.Text = "Создание / редактирование скриптов"

            DataGridView1.Columns(0).HeaderText = "Отметка"
            DataGridView1.Columns(1).HeaderText = "Партнeр"
            DataGridView1.Columns(2).HeaderText = "Задолженность"
            DataGridView1.Columns(4).HeaderText = "Неизползув. Авансов. платеж"


            msgNoConnection = "Нет связи с базой данных!"
            msgErrorWhenReadingGroups = "Ошибка при загрузке групп!"
            msgErrorWhenReadingObjects = "Ошибка при загрузке объектов!"
            msgErrorWhenReadingPartnersGroups = "Ошибка при загрузке партнеров из группы!"
            msgErrorNoMarkedPartner = "Партнер не выбран!"
            msgErrorReadNextAcctAP = "Ошибка получения порядкового номера авансового платежа или нет связи с базой данных."
            msgErrorWhenWritingNextAcctAP = "Ошибка записи номера авансового платежа."
            msgErrorWhenWritingAP = "Ошибка записи платежа."
            msgErrorNoMarkedPartnerWithSum = "Партнер не выбран или выбраны партнеры с отрицательным или нулевым сальдо."
            msgErrorNoPartnerswithObligations = "В выбранной группе нет партнера(ов) с задолженностями"


            msgSuccessfulSaving = "Операция сохранена успешно!"
            msgSuccessfulClearing = "Операция выполнена успешно!"
            msgSuccessfulPaying = "Операция выполнена успешно!"

            msgAttPartnerWithBalance = "Выбраны партнеры с положительным балансом. Указанная сумма будет добавлена к балансу. Продолжить?"
            msgEnterSumforAdd = "Введите сумму для начисления"
            msgEnteredSumIsSmallerThan0 = "Введенная сумма меньше < 0.01"
            msgCountMarkedPartners = "Количество выбранных партнеров: "
            msgTotalSumForAdd = ", Итоговая сумма к начислению: "
            msgAreYouSureWanttoContinue = "Продолжить?"
            msgTotalSumForClear = ", Итоговая сумма к обнулению: "
            msgCountPartnersWithObligations = "Количество партнеров с задолженностями: "
            msgTotalSumToBePayed = ", Итоговая сумма к оплате: "

        End If

        ' Same set of assignments as the branches above; a new language needs every one of these
        ' fields and controls set, or it keeps the previous language's text.
        If Language = "en" Then
            Me.Text = "Electronic Points / Club System: " & company.ToString

            LabelChoosePartner.Text = "Choose Partners Groups"
            LabelChooseObject.Text = "Choose Object"
            LabelTodate.Text = "To Date"
            LabelTotalMarked.Text = "Amount marked"

            GroupBoxLanguage.Text = "Language"
            GroupBoxPartners.Text = "Partners in this Group"

            ButtMarkAll.Text = "Mark All"
            ButtDeMarkAll.Text = "Unmark All"
            ButtAddMoneyToGroup.Text = "Add amounts to Partners"
            ButtMinusMoneyToGroup.Text = "Reset the amounts by partners"
            ButtCheckOut.Text = "Payment of Obligations"
            ButtCreateEditScript.Text = "Create / Edit scripts"

            DataGridView1.Columns(0).HeaderText = "Mark"
            DataGridView1.Columns(1).HeaderText = "Partner"
            DataGridView1.Columns(2).HeaderText = "Obligations"
            DataGridView1.Columns(4).HeaderText = "Unused Advance Payment"


            msgNoConnection = "No connection to the database"
            msgErrorWhenReadingGroups = "An error occurred during reading groups!"
            msgErrorWhenReadingObjects = "An error occurred while reading the objects!"
            msgErrorWhenReadingPartnersGroups = "An error occurred during the reading of the partners of the groups!"
            msgErrorNoMarkedPartner = "Attention, no marked Partner"
            msgErrorReadNextAcctAP = "An error occurred while reading the next number for advance payment."
            msgErrorWhenWritingNextAcctAP = "An error occurred during the recording of the number of advance payment."
            msgErrorWhenWritingAP = "An error occurred during the recording of payment"
            msgErrorNoMarkedPartnerWithSum = "Attention will marked Partner or partners are marked with a balance of 0 or <0"
            msgErrorNoPartnerswithObligations = "Attention in the selected group will partner/s with obligations"


            msgSuccessfulSaving = "The operation was successful!"
            msgSuccessfulClearing = "The operation was successful!"
            msgSuccessfulPaying = "The operation was successful!"

            msgAttPartnerWithBalance = "Attention is marked with partners Balance> 0. The selected amount will be added to the sum of the partner. Do you want to continue?"
            msgEnterSumforAdd = "Enter amount"
            msgEnteredSumIsSmallerThan0 = "The entered amount is <0.01"
            msgCountMarkedPartners = "Number marked partners: "
            msgTotalSumForAdd = ", the total amount of enrollment: "
            msgAreYouSureWanttoContinue = "Do you want to continue?"
            msgTotalSumForClear = ", total sum for reset: "
            msgCountPartnersWithObligations = "Number of partners in the group with obligations"
            msgTotalSumToBePayed = " ,the total amount of payment: "


        End If

        ' Each branch assigns the full set, so switching from one language to another leaves no
        ' mixed texts.
        If Language = "ro" Then
            Me.Text = "Puncte electronice / Fidelizare: " & company.ToString

            LabelChoosePartner.Text = "Alegeti grupele de parteneri"
            LabelChooseObject.Text = "Alegeti locatia"
            LabelTodate.Text = "Pana la"
            LabelTotalMarked.Text = "Suma selectata"

            GroupBoxLanguage.Text = "Limba"
            GroupBoxPartners.Text = "Parteneri din grup"

            ButtMarkAll.Text = "Selectati tot"
            ButtDeMarkAll.Text = "Deselectati tot"
            ButtAddMoneyToGroup.Text = "Aduna sumele la parteneri"
            ButtMinusMoneyToGroup.Text = "Resetati sumele partenerilor"
            ButtCheckOut.Text = "Plata datoriilor"
            ButtCreateEditScript.Text = "Creaza / Modifica "


            DataGridView1.Columns(0).HeaderText = "Selecteaza"
            DataGridView1.Columns(1).HeaderText = "Partener"
            DataGridView1.Columns(2).HeaderText = "Datorii"
            DataGridView1.Columns(4).HeaderText = "Platati in avans neutilizate"


            msgNoConnection = "Nu exista conexiune la baza de date"
            msgErrorWhenReadingGroups = "A aparut o eroare la citirea grupelor!"
            msgErrorWhenReadingObjects = "A aparut o eroare la citirea locatiilor!"
            msgErrorWhenReadingPartnersGroups = "A aparut o eroare la citirea partenerilor din grupa!"
            msgErrorNoMarkedPartner = "Atentie, nu e selectat nici un partener"
            msgErrorReadNextAcctAP = "A aparut o eroare la citirea numarului urmator al platii in avans."
            msgErrorWhenWritingNextAcctAP = "A aparut o eroare la salvarea numarului urmator al platii in avans."
            msgErrorWhenWritingAP = "A aparut o eroare la salvarea platii"
            msgErrorNoMarkedPartnerWithSum = "Atentie, sunt selectati parteneri cu sold=0 sau <0"
            msgErrorNoPartnerswithObligations = "Atentie, in grupa selectat sunt parteneri cu datorii"


            msgSuccessfulSaving = "Operatiune incheiata cu succes!"
            msgSuccessfulClearing = "Operatiune incheiata cu succes!"
            msgSuccessfulPaying = "Operatiune incheiata cu succes!"

            msgAttPartnerWithBalance = "Atentie, sunt selectati parteneri cu sold>0. Suma va fi adaugata in contul partenerului. Doriti sa continuati?"
            msgEnterSumforAdd = "Introduceti suma"
            msgEnteredSumIsSmallerThan0 = "Suma introdusa este <0.01"
            msgCountMarkedPartners = "Parteneri selectati: "
            msgTotalSumForAdd = ", suma totala inregistrata:: "
            msgAreYouSureWanttoContinue = "Doriti sa continuati?"
            msgTotalSumForClear = ", suma totala pentru resetare: "
            msgCountPartnersWithObligations = "Numarul total de parteneri cu datorii"
            msgTotalSumToBePayed = " , suma totala de plata: "
        End If

    End Sub


    ''' <summary>
    ''' Recomputes the marked totals on every tick and reapplies the current language first.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        changelanguage()
        Dim SumMarkedObligationsS As Double = 0
        Dim AvansPayment As Double = 0

        ' With an empty grid the two totals keep their last displayed values.
        If DataGridView1.Rows.Count > 0 Then

            For x = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows.Item(x).Cells(0).Value = True Then
                    ' Adds the obligation and the advance of each marked row; marked obligations
                    ' of 10 and 2.5 show as 12.5.
                    SumMarkedObligationsS = SumMarkedObligationsS + DataGridView1.Rows(x).Cells(2).Value
                    AvansPayment = AvansPayment + DataGridView1.Rows(x).Cells(4).Value
                End If
            Next

            SumMarkedObligations.Text = SumMarkedObligationsS.ToString
            SummAdvancePayment.Text = AvansPayment.ToString
        End If
    End Sub

    ''' <summary>
    ''' Opens the PartnersGroups form, passing on the same connection settings, and hides this form
    ''' without closing it.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles LabelChoosePartner.CheckedChanged
        If LabelChoosePartner.Checked = True Then
            Dim PartnersGroups As New PartnersGroups

            PartnersGroups.Server = Server
            PartnersGroups.Login = Login
            PartnersGroups.Database = Database
            PartnersGroups.Password = Password
            ' For a specific UI culture such as "bg-BG", the parent culture's name "bg" matches
            ' the language codes used in this form.
            PartnersGroups.Language = Thread.CurrentThread.CurrentUICulture.Parent.ToString
            PartnersGroups.Show()
            Me.Hide()
        End If
    End Sub

    ''' <summary>
    ''' Counts down timeout once per tick; at zero it shows the current Language code, relabels the
    ''' form and stops itself.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        If timeout = 0 Then
            MsgBox(Language, MsgBoxStyle.OkOnly)
            changelanguage()
            Timer2.Enabled = False
        Else
            timeout = timeout - 1
        End If
    End Sub

    ''' <summary>
    ''' Opens the Scripts form with the same connection settings and a language taken from the UI
    ''' culture, then hides this form.
    ''' </summary>
    Private Sub ButtCreateEditScript_Click(sender As Object, e As EventArgs) Handles ButtCreateEditScript.Click
        Dim Scripts As New Scripts

        Scripts.Server = Server
        Scripts.Login = Login
        Scripts.Database = Database
        Scripts.Password = Password
        Scripts.Language = Thread.CurrentThread.CurrentUICulture.Parent.ToString
        Scripts.Show()
        Me.Hide()
    End Sub
End Class
