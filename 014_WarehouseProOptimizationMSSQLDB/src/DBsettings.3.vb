' Copies every table from an old database into a new, freshly created one on the same SQL Server,
' then shrinks the new database's log. The click handler checks the form's choices and reads the
' old database's version before it starts the OptimizeAll background worker. DoWork then runs
' three steps in a fixed order: CreateOptimizedDB, importdata and flushsqllog. Each step reports
' progress, and the UI-thread handlers show that progress. The steps share Server, Login,
' Password, DatabaseType, SrvVer, OldDBName and NewDBName, and the messages are chosen by
' Language.
Imports System.Data.SqlClient

Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Doubling "]" keeps a name inside a [bracketed] identifier, so "a]b" becomes "a]]b" and can't
    ''' close the bracket early.
    ''' </summary>
    Private Function QuoteIdentifier(ByVal name As String) As String
        Return Replace(name, "]", "]]")
    End Function

    ''' <summary>
    ''' Quotes in two layers for names placed inside exec('...'). Brackets are doubled first and
    ''' single quotes second, so "o'k]" becomes "o'k]]" and then "o''k]]".
    ''' </summary>
    Private Function QuoteExecIdentifier(ByVal name As String) As String
        Return Replace(QuoteIdentifier(name), "'", "''")
    End Function

    Function importdata(ByVal newdata As String, ByVal olddata As String)
        ' Progress 35 leaves room below it for the database-creation step that runs first in
        ' DoWork.
        OptimizeAll.ReportProgress(35)
        ' The script relies on sys.tables, FOR XML PATH and varchar(max), which first appear in
        ' SQL Server major version 9. Other servers skip the copy entirely.
        If DatabaseType = 1 And SrvVer >= 9 Then
            Dim sqlcom As SqlCommand
            Dim sqlconn As SqlConnection
            Dim sqlcomtext As String
            ' The connection's catalog is the new database, so sys.tables and syscolumns in the
            ' script list the new schema. Every column of a new table must therefore also exist in
            ' the old table of the same name, or that exec fails.
            sqlconn = New SqlConnection("Data Source=" + Server + ";Initial Catalog=" + newdata + ";Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            sqlcom = sqlconn.CreateCommand
            ' Rows are copied with exec('...'), so both names end up inside a T-SQL string literal
            ' and must go through QuoteExecIdentifier. Each target table is emptied before the
            ' insert, so running this again replaces the rows instead of duplicating them. NOCHECK
            ' CONSTRAINT ALL lets tables load in whatever order sys.tables returns despite foreign
            ' keys; CHECK CONSTRAINT ALL turns them on again after the insert. IDENTITY_INSERT keeps the old identity values, and it requires the explicit
            ' column list built from syscolumns. LEFT/LEN drops the trailing comma, so "[a],[b],"
            ' becomes "[a],[b]". Network is never copied. System is copied without IDENTITY_INSERT
            ' or NOCHECK.
            sqlcomtext = "Declare @name as varchar(max)
DECLARE DB_cursor CURSOR FOR
select  name  from sys.tables
OPEN DB_cursor
FETCH NEXT FROM DB_cursor into @name
WHILE @@FETCH_STATUS = 0 
   if @@FETCH_STATUS = 0 
   BEGIN
	   declare @coll as varchar(max)
	   set @coll = (SELECT '['+[name] +']'+','
	   FROM syscolumns
       WHERE id = (SELECT id FROM sysobjects WHERE type = 'U' AND [Name] = @name)
       FOR XML PATH(''))
	   set @coll = LEFT((select @coll),LEN((select @coll))-1)
	  if (@name not in ('Network','System'))
	  begin
	 exec('delete from [" + QuoteExecIdentifier(newdata) + "].[dbo].['+ @name + '] '); 
    exec('ALTER TABLE [" + QuoteExecIdentifier(newdata) + "].[dbo].['+ @name + '] NOCHECK CONSTRAINT ALL'); 
    exec('SET IDENTITY_INSERT [" + QuoteExecIdentifier(newdata) + "].[dbo].['+ @name + '] ON;' + 
    'insert into [" + QuoteExecIdentifier(newdata) + "].[dbo].['+@name+'] ('+@coll+') ' + 
    'select '+@coll +' from [" + QuoteExecIdentifier(olddata) + "].[dbo].['+@name+']'); 
    exec('ALTER TABLE [" + QuoteExecIdentifier(newdata) + "].[dbo].['+ @name + '] CHECK CONSTRAINT ALL'); 
	 end 
    if ( ('['+@name+']')='[System]')
    Begin
	 exec('delete from [" + QuoteExecIdentifier(newdata) + "].[dbo].['+ @name + '] '); 
    exec('insert into [" + QuoteExecIdentifier(newdata) + "].[dbo].['+@name+'] ('+@coll+') ' + 
    'select '+@coll +' from [" + QuoteExecIdentifier(olddata) + "].[dbo].['+@name+']'); 
    End
    FETCH NEXT FROM DB_cursor into @name;
    END
CLOSE DB_cursor
DEALLOCATE DB_cursor"

            OptimizeAll.ReportProgress(40)
            sqlcom.CommandText = sqlcomtext
            ' The timeout is in seconds, so 10,000,000 is about 115 days, which in practice means
            ' no limit for a large copy.
            sqlcom.CommandTimeout = 10000000
            sqlconn.Open()
            ' The whole cursor loop runs as one batch, and an error inside any exec surfaces here
            ' as a SqlException.
            sqlcom.ExecuteNonQuery()
            sqlconn.Close()
            OptimizeAll.ReportProgress(80)
        Else
            Return DBImport = False
        End If
        Return DBImport = True
    End Function

    Function flushsqllog(ByVal database As String)
        If DatabaseType = 1 And SrvVer >= 9 Then
            ' Progress resumes at 85 because importdata stops at 80.
            OptimizeAll.ReportProgress(85)
            Dim sqlcom As SqlCommand
            Dim sqlconn As SqlConnection
            Dim sqlcomtext As String = ""
            ' Under SIMPLE recovery the inactive log can be truncated, so DBCC SHRINKFILE can
            ' shrink file 2 toward a target of 1 MB. File 2 is normally the first log file.
            ' Switching back to FULL restores the recovery model, but log backups can't continue
            ' until a new full backup is taken.
            sqlcomtext = "ALTER DATABASE [" + QuoteIdentifier(database) + "] SET RECOVERY SIMPLE;
DBCC SHRINKFILE (2, 1);
ALTER DATABASE [" + QuoteIdentifier(database) + "] SET RECOVERY FULL;"
            ' The connection uses the target database as its own catalog. The ALTER DATABASE
            ' statements act on that same database.
            sqlconn = New SqlConnection("Data Source=" + Server + ";Initial Catalog=" + database + ";Persist Security Info=True;User ID=" + Login + ";Password=" + Password + ";Packet Size=4096;")
            sqlcom = sqlconn.CreateCommand
            OptimizeAll.ReportProgress(90)
            sqlcom.CommandText = sqlcomtext
            sqlcom.CommandTimeout = 10000000
            sqlconn.Open()
            sqlcom.ExecuteNonQuery()
            sqlconn.Close()
            OptimizeAll.ReportProgress(100)
        Else
            Return False
        End If
        Return True
    End Function

    Private Sub OptimizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OptimizeButton.Click
        Dim oldbasenotvalid As String = ""
        Dim newbasenotname As String = ""
        Dim choosebase As String = ""
        Dim errormsgtext As String = ""
        Dim errormsgtitle As String = ""
        Dim sqlcom As SqlCommand
        Dim sqlconn As SqlConnection
        Dim sqlread As SqlDataReader
        ' If Language is none of the three codes, every message and title stays an empty string.
        If Language = "bg" Then
            errormsgtitle = "Грешка!!!!"
        End If
        If Language = "en" Then
            errormsgtitle = "Error!!!!"
        End If
        If Language = "ru" Then
            errormsgtitle = "Ошибка!!!!"
        End If
        ' The checks run in order: an old database must be chosen, a new name must be typed, and
        ' the two names must differ. Only the first failing check is reported.
        If ComboBox1.SelectedItem Is Nothing Then
            If Language = "bg" Then
                choosebase = "Трябва да изберете стара база за да продължите с оптимизацията!!!!"
            End If
            If Language = "en" Then
                choosebase = "You must choose an old database to continue with the optimization!!!!"
            End If
            If Language = "ru" Then
                choosebase = "Вы должны выбрать старую базу данных, чтобы продолжить оптимизацию!!!"
            End If
            MsgBox(choosebase, MsgBoxStyle.Critical, errormsgtitle)
        Else
            OldDBName = ComboBox1.SelectedItem.ToString
            If TextBox1.Text.ToString = "" Then
                If Language = "bg" Then
                    newbasenotname = "Трябва да напишете име на новата база за да продължите с оптимизацията!!!!"
                End If
                If Language = "en" Then
                    newbasenotname = "You should write the name of the new database to continue with the optimization!!!!"
                End If
                If Language = "ru" Then
                    newbasenotname = "Вы должны написать имя новой базы данных, чтобы продолжить оптимизацию!!!!"
                End If
                MsgBox(newbasenotname, MsgBoxStyle.Critical, errormsgtitle)
            Else
                If TextBox1.Text.ToString = OldDBName Then
                    If Language = "bg" Then
                        oldbasenotvalid = "Не може да имате еднакви имена на базите!!!!"
                    End If
                    If Language = "en" Then
                        oldbasenotvalid = "Choose different name for each database!!!!!"
                    End If
                    If Language = "ru" Then
                        oldbasenotvalid = "Выберите другое имя для каждой базы данных!!!!"
                    End If
                    MsgBox(oldbasenotvalid, MsgBoxStyle.Critical, errormsgtitle)
                Else
                    ' The old database is opened before any work starts, only to read its
                    ' [version] value.
                    sqlconn = New SqlConnection("Data Source=" + Server + ";Initial Catalog=" + OldDBName + ";Persist Security Info=True;User ID=" + Login + ";Password=" + Password)
                    sqlcom = sqlconn.CreateCommand
                    sqlcom.CommandText = "select [version] from [system]"
                    ' A database that can't be read (no [system] table, no connection) is
                    ' reported, and the connection is closed either way.
                    Try
                        sqlconn.Open()
                        sqlread = sqlcom.ExecuteReader
                        ' If several rows come back, the last one read wins. If there are no rows,
                        ' DatabaseVer keeps whatever value it held before. GetString throws if the
                        ' column isn't a string, and the Catch reports that.
                        While sqlread.Read
                            DatabaseVer = sqlread.GetString(0)
                        End While
                        sqlread.Close()
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, errormsgtitle)
                        ' Exit Sub still runs the Finally block, so the connection is closed
                        ' before the handler returns.
                        Exit Sub
                    Finally
                        sqlconn.Close()
                    End Try
                    ' Only the exact string "3.07" is accepted, so "3.7" or "3.070" is rejected.
                    If DatabaseVer = "3.07" Then
                        ' Disabling the inputs blocks a second click, which would call
                        ' RunWorkerAsync while the worker is busy and throw
                        ' InvalidOperationException. They are not re-enabled, because the form
                        ' closes when the worker completes.
                        OptimizeButton.Enabled = False
                        ComboBox1.Enabled = False
                        TextBox1.Enabled = False
                        OptimizeAll.RunWorkerAsync()
                    Else
                        Dim engnotsupportedmsg As String = ""
                        Dim errormsgengtitle As String = ""
                        If Language = "bg" Then
                            engnotsupportedmsg = "Поддържа се версия на базата данни 3.07!!!!"
                        End If
                        If Language = "en" Then
                            engnotsupportedmsg = "Supported database version 3.07!!!!"
                        End If
                        If Language = "ru" Then
                            engnotsupportedmsg = "Поддерживаемые версии базы данных 3.07!!!"
                        End If

                        If Language = "bg" Then
                            errormsgengtitle = "Грешка"
                        End If
                        If Language = "en" Then
                            errormsgengtitle = "Error"
                        End If
                        If Language = "ru" Then
                            errormsgengtitle = "Ошибка"
                        End If

                        MsgBox(engnotsupportedmsg, MsgBoxStyle.Critical, errormsgengtitle)
                    End If
                End If
            End If

        End If
    End Sub


    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        ' Keeps OldDBName in step with the combo box, although the click handler sets it again
        ' before it uses it.
        OldDBName = ComboBox1.SelectedItem.ToString
    End Sub

    Private Sub OptimizeAll_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles OptimizeAll.DoWork
        ' Runs on the worker thread, and the order matters. The new database must exist before
        ' importdata connects to it, and the log is shrunk only after the rows are in. The Boolean
        ' results are discarded, so only an exception reaches RunWorkerCompleted as e.Error.
        CreateOptimizedDB()
        importdata(NewDBName, OldDBName)
        flushsqllog(NewDBName)
    End Sub

    Private Sub OptimizeAll_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles OptimizeAll.ProgressChanged
        ' Raised on the UI thread, so the label and the bar can be updated here directly. Every
        ' value reported (35 to 100) fits a progress bar with the default 0–100 range.
        resultlable.Text = e.ProgressPercentage.ToString + "%"
        resultBar.Value = e.ProgressPercentage
    End Sub

    Private Sub OptimizeAll_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles OptimizeAll.RunWorkerCompleted
        Dim completedMessage As String = ""
        Dim completedTitle As String = ""
        If Language = "bg" Then
            completedMessage = "Създаването на оптимизирана база данни и прехвърлянето на данните от старата база завърши успешно!!!!"
        End If
        If Language = "en" Then
            completedMessage = "Creating optimized database and transfer data from the old database completed successfully!!!!"
        End If
        If Language = "ru" Then
            completedMessage = "Создание оптимизированной базы данных и передача данных из старой базы данных успешно завершена!!!"
        End If
        If Language = "bg" Then
            completedTitle = "Информация"
        End If
        If Language = "en" Then
            completedTitle = "Infromation"
        End If
        If Language = "ru" Then
            completedTitle = "Информация"
        End If
        ' A failure on the worker thread is shown in place of the success message.
        If e.Error IsNot Nothing Then
            MsgBox(e.Error.Message, MsgBoxStyle.Critical)
        Else
            MsgBox(completedMessage, MsgBoxStyle.Information, completedTitle)
        End If
        ' The form closes after either message, so a failed run has to be started again from a new
        ' form.
        Me.Close()
    End Sub
End Class
