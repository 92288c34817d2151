' Acts as a settings window for optimizing a SQL Server database. When it loads, it translates its
' captions and then checks the target server over several short-lived connections to master. The
' caller fills the public connection and language fields before Load runs. Load turns on
' xp_cmdshell, reads the free space on drive C, turns xp_cmdshell off again, reads the server's
' major version and finally fills the old-database drop-down; a low free-space reading, an old or
' unmatched version or a DatabaseType other than 1 shows a localized message and closes the form.
Imports System.Data.SqlClient

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DBsettings
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form release its own resources even if disposing the
        ' component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.TextBox1 = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.OptimizeButton = New System.Windows.Forms.Button
        Me.OptimizeAll = New System.ComponentModel.BackgroundWorker
        Me.resultBar = New System.Windows.Forms.ProgressBar
        Me.resultlable = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ComboBox1
        '
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(14, 28)
        Me.ComboBox1.MaxDropDownItems = 20
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(251, 21)
        Me.ComboBox1.TabIndex = 0
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(14, 74)
        Me.TextBox1.MaxLength = 100
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(251, 20)
        Me.TextBox1.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Старая база:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 58)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(69, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Новая база:"
        '
        'OptimizeButton
        '
        Me.OptimizeButton.Location = New System.Drawing.Point(130, 129)
        Me.OptimizeButton.Name = "OptimizeButton"
        Me.OptimizeButton.Size = New System.Drawing.Size(135, 23)
        Me.OptimizeButton.TabIndex = 4
        Me.OptimizeButton.Text = "Оптимизация"
        Me.OptimizeButton.UseVisualStyleBackColor = True
        '
        'resultBar
        '
        Me.resultBar.Location = New System.Drawing.Point(15, 100)
        Me.resultBar.Name = "resultBar"
        Me.resultBar.Size = New System.Drawing.Size(250, 23)
        Me.resultBar.TabIndex = 5
        '
        'resultlable
        '
        Me.resultlable.AutoSize = True
        Me.resultlable.Location = New System.Drawing.Point(22, 134)
        Me.resultlable.Name = "resultlable"
        Me.resultlable.Size = New System.Drawing.Size(0, 13)
        Me.resultlable.TabIndex = 6
        '
        'DBsettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(281, 163)
        Me.Controls.Add(Me.resultlable)
        Me.Controls.Add(Me.resultBar)
        Me.Controls.Add(Me.OptimizeButton)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ComboBox1)
        Me.Name = "DBsettings"
        Me.ShowIcon = False
        Me.Text = "Настройки"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents OptimizeButton As System.Windows.Forms.Button
    ''' <summary>
    ''' Unlike the other controls, which are Friend, this text box is Public and so can be reached
    ''' from outside the form.
    ''' </summary>
    Public WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents OptimizeAll As System.ComponentModel.BackgroundWorker
    Friend WithEvents resultBar As System.Windows.Forms.ProgressBar
    Friend WithEvents resultlable As System.Windows.Forms.Label

    ''' <summary>
    ''' Load reads Language, DatabaseType, Server, Login and Password as soon as it runs, so they
    ''' must be assigned before the form is shown. SrvVer and freespace are filled by Load's queries
    ''' and start at 0, which fails both checks if a query returns no usable row.
    ''' </summary>
    Public DBcreated As Boolean
    Public DBImport As Boolean
    Public Language As String = ""
    Public DatabaseType As Integer = 0
    Public DatabaseVer As String = ""
    Public SrvVer As Integer = 0
    Public Login As String = ""
    Public Password As String = ""
    Public Server As String = ""
    Public OldDBName As String = ""
    Public NewDBName As String = ""
    Public freespace As Integer = 0
    Private myConn As SqlConnection
    Private myCmd As SqlCommand
    Private myReader As SqlDataReader
    Private Property message1 As String
    ''' <summary>
    ''' Char.IsLetter accepts letters of any script, including Cyrillic, while digits, spaces,
    ''' underscores and punctuation are swallowed. Control characters such as Backspace have to pass
    ''' so the user can still edit the name.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        If Char.IsLetter(e.KeyChar) Or Char.IsControl(e.KeyChar) Then
            e.Handled = False
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub DBsettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The worker is configured here rather than in the designer: it cannot be cancelled once
        ' started, and it may raise progress reports.
        OptimizeAll.WorkerSupportsCancellation = False
        OptimizeAll.WorkerReportsProgress = True
        ' Any Language value other than "bg", "en" or "ru" keeps the designer's Russian captions,
        ' and later leaves MessageString empty, so the message box is blank.
        If Language = "bg" Then
            Label1.Text = "Стара база:"
            Label2.Text = "Нова база:"
            OptimizeButton.Text = "Оптимизация"
            Me.Text = "Настройки"
        End If
        If Language = "en" Then
            Label1.Text = "Old database:"
            Label2.Text = "New database:"
            OptimizeButton.Text = "Optimization"
            Me.Text = "Settings"
        End If
        If Language = "ru" Then
            Label1.Text = "Старая база:"
            Label2.Text = "Новая база:"
            OptimizeButton.Text = "Оптимизация"
            Me.Text = "Настройки"
        End If
        
        ' Only DatabaseType 1 goes on to query the server; any other value drops to the version
        ' message at the end and closes the form.
        If DatabaseType = 1 Then
            Dim ConfigureConnection As New SqlConnection("Data Source=" & Server & ";" & "Initial Catalog=master;User ID=" & Login & ";Password=" & Password)
            Dim ConfigureCommand As SqlCommand = ConfigureConnection.CreateCommand
            ConfigureConnection.Open()
            Try
            ' sp_configure accepts 'xp_cmdshell' only after advanced options are shown, and
            ' RECONFIGURE applies each change. Finally closes the connection if either call fails,
            ' but the exception still leaves Load.
            ConfigureCommand.CommandText = "sp_configure 'show advanced options', 1" & vbCrLf & "RECONFIGURE"
            ConfigureCommand.ExecuteNonQuery()
            ConfigureCommand.CommandText = "sp_configure 'xp_cmdshell', 1" & vbCrLf & "RECONFIGURE"
            ConfigureCommand.ExecuteNonQuery()
            Finally
            ConfigureConnection.Close()
            End Try

            Dim FreeSpaceConnection As New SqlConnection("Data Source=" & Server & ";" & _
            "Initial Catalog=master;" & _
            "Persist Security Info=True;" & _
            "User ID=" + Me.Login & ";Password=" + Me.Password)
            Dim FreeSpaceCommand As SqlCommand = FreeSpaceConnection.CreateCommand
            ' xp_fixeddrives reports free megabytes per drive; the session temp table #in captures
            ' that result so only drive C is selected, and is dropped in the same batch. If there
            ' is no C row, freespace keeps its previous value, which starts at 0. xp_cmdshell is
            ' switched off again in the same batch.
            FreeSpaceCommand.CommandText = "create table #in (drv varchar(1),freespace int)" & vbCrLf & _
            "insert into #in" & vbCrLf & _
            "exec master..xp_fixeddrives" & vbCrLf & _
            "select freespace from #in where drv='C'" & vbCrLf & _
            "drop table #in" & vbCrLf & _
            "exec sp_configure 'xp_cmdshell', 0" & vbCrLf & "RECONFIGURE"
            Dim FreeSpaceReader As SqlDataReader
            FreeSpaceConnection.Open()
            Try
            FreeSpaceReader = FreeSpaceCommand.ExecuteReader
            Do While FreeSpaceReader.Read
                freespace = FreeSpaceReader.GetInt32(0)
            Loop
            FreeSpaceReader.Close()
            Finally
            FreeSpaceConnection.Close()
            End Try
            ' freespace is in megabytes, so 10000 matches the 10GB named in the message. For
            ' example, 9500 MB free shows the warning and closes the form.
            If freespace < 10000 Then
                Dim MessageString As String = ""
                If Language = "bg" Then
                    MessageString = "Няма достатъчно свободно пространство за оптимизация. Изискват се поне 10GB " _
                    & "свободно пространство на диск C !!!"
                End If
                If Language = "en" Then
                    MessageString = "Not enough free space for optimization. It requires at least 10GB of free space " _
                    & "on drive C!!!"
                End If
                If Language = "ru" Then
                    MessageString = "Существует не хватает места для оптимизации. Это требуется по крайней мере 10 ГБ " _
                    & "свободного места на диске C!!!"
                End If
                MsgBox(MessageString)
                Me.Close()
            End If
            Dim VersionConnection As New SqlConnection("Data Source=" & Server & ";" & _
            "Initial Catalog=master;" & _
            "Persist Security Info=True;" & _
            "User ID=" + Me.Login + ";Password=" + Me.Password)
            Dim VersionCommand As SqlCommand = VersionConnection.CreateCommand
            ' PARSENAME(...,4) takes the leftmost dotted part of productversion, so "10.50.1600.1"
            ' gives 10. Only 9 and 10 set @version; any other major version leaves it NULL.
            VersionCommand.CommandText = "declare @version as int" & vbCrLf & _
            "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 10" & vbCrLf & _
            "begin" & vbCrLf & _
            "set @version = 10" & vbCrLf & _
            "end" & vbCrLf & _
            "if (select PARSENAME(cast((SELECT  SERVERPROPERTY('productversion')) as varchar),4)) = 9" & vbCrLf & _
            "begin" & vbCrLf & _
            "set @version = 9" & vbCrLf & _
            "end" & vbCrLf & _
            "select cast(@version as int)"
            Dim VersionReader As SqlDataReader
            VersionConnection.Open()
            Try
            VersionReader = VersionCommand.ExecuteReader
            Do While VersionReader.Read
                ' A NULL result leaves SrvVer at its previous value, 0 on first load, which the
                ' check below treats as too old.
                If Not VersionReader.IsDBNull(0) Then
                    SrvVer = VersionReader.GetInt32(0)
                End If
            Loop
            VersionReader.Close()
            Finally
            VersionConnection.Close()
            End Try
            ' With SrvVer at 9 or 10 the database list is loaded. A value of 0 (no match) or
            ' anything below 9 shows the message and closes the form.
            If SrvVer < 9 Then
                Dim MessageString As String = ""
                If Language = "bg" Then
                    MessageString = "Оптимизацията работи само със сървъри от версия Microsoft SQL Server 2005 нагоре!!!"
                End If
                If Language = "en" Then
                    MessageString = "The optimization works only with servers from version Microsoft SQL Server 2005 upwards!!!"
                End If
                If Language = "ru" Then
                    MessageString = "Оптимизация работает только с серверами версии Microsoft SQL Server 2005 вверх!!!"
                End If
                MsgBox(MessageString)
                Me.Close()
            Else
                Dim DatabaseList As String = ""
                    Dim DatabaseListConnection As New SqlConnection("Data Source=" & Server & ";" & _
                    "Initial Catalog=master;" & _
                    "Persist Security Info=True;" & _
                    "User ID=" + Me.Login + ";Password=" + Me.Password + ";Packet Size=4096;")
                    Dim DatabaseListCommand As SqlCommand = DatabaseListConnection.CreateCommand
                    ' System databases and the distribution and ReportServer databases are
                    ' filtered out, so only the remaining databases can be chosen as the old
                    ' database.
                    DatabaseListCommand.CommandText = "SELECT name FROM dbo.sysdatabases where name not in ('distribution','ReportServer'," & _
                        "'ReportServerTempDB','tempdb','master','model','msdb')"
                    Dim DatabaseListReader As SqlDataReader
                    DatabaseListConnection.Open()
                    Try
                    DatabaseListReader = DatabaseListCommand.ExecuteReader
                    ' BeginUpdate and EndUpdate stop repainting while names are added one at a
                    ' time. Because ComboBox1 is a DropDownList, the user can pick only names
                    ' returned by this query.
                    ComboBox1.BeginUpdate()
                    Do While DatabaseListReader.Read
                        ComboBox1.Items.Add(DatabaseListReader.GetString(0))
                    Loop
                    ComboBox1.EndUpdate()
                DatabaseListReader.Close()
                    Finally
                DatabaseListConnection.Close()
                    End Try
            End If
        Else
            ' This branch runs when DatabaseType is not 1, and it shows the same message as an
            ' unsupported server version.
            Dim MessageString As String = ""
            If Language = "bg" Then
                MessageString = "Оптимизацията работи само със сървъри от версия Microsoft SQL Server 2005 нагоре!!!"
            End If
            If Language = "en" Then
                MessageString = "The optimization works only with servers from version Microsoft SQL Server 2005 upwards!!!"
            End If
            If Language = "ru" Then
                MessageString = "Оптимизация работает только с серверами версии Microsoft SQL Server 2005 вверх!!!"
            End If
            MsgBox(MessageString)
            Me.Close()
        End If
    End Sub

End Class
