' Edits named scripts, each a list of steps with a partner group, a sum, an event and an action,
' and keeps them as rows in an XML file. Load builds the table schema, localizes the form, reads
' the file and fills the tree of partner groups from SQL Server. Picking a script in the combo box
' fills the grid. New and Edit put the grid into edit mode. Save checks the grid, turns the
' localized event and action texts into numeric codes, replaces the script's rows in the table,
' writes the file and reloads it. Mode, CurrentID and MaxID carry state from New or Edit through
' to Save, and Ready stops the grid from filling before Load has finished.
Imports System.Data.SqlClient
Public Class Scripts
    ''' <summary>
    ''' ReadScripts, buttSave_Click and ButtDelete_Click all read from or write to this path.
    ''' </summary>
    Public filename As String = JalreTia.GlobalData.AppWorkingFolder & "EpointsScripts.xml"
    ''' <summary>
    ''' Must be set before the form loads. Translate and CheckForActionEventFromOperTypes act only
    ''' on "bg", "ru", "en" and "ro". With any other value the captions stay as designed, the combo
    ''' columns get no items, and the display columns stay empty.
    ''' </summary>
    Public Language As String
    Public a As New List(Of String)
    Private myConn As SqlConnection
    Private myCmd As SqlCommand
    Private myReader As SqlDataReader
    ''' <summary>
    ''' LoadPartnersGroups builds its connection string from these four values, so they have to be
    ''' assigned before the form loads.
    ''' </summary>
    Public Server As String = "", Login As String = "", Database As String = "", Password As String = ""
    ''' <summary>
    ''' One row per step. A script is every row that shares the ID in column 0, and its name is
    ''' repeated on each of those rows.
    ''' </summary>
    Private dtScripts As DataTable
    ''' <summary>
    ''' The highest script ID that GetScripts has seen. ButtNew_Click raises it by one to get the ID
    ''' for a new script, and nothing in this form lowers it.
    ''' </summary>
    Private MaxID As Short = 0
    ''' <summary>
    ''' The ID of the script being replaced on Save or removed on Delete. In new mode buttSave_Click
    ''' sets it to MaxID.
    ''' </summary>
    Private CurrentID As Short = 1
    ''' <summary>
    ''' Stays False until Load ends. Binding the combo in ReadScripts can raise
    ''' SelectedValueChanged, and this flag makes PlaceScriptInGrid ignore that early call.
    ''' </summary>
    Private Ready As Boolean = False
    ''' <summary>
    ''' "new" means Save appends a script under a new ID. An empty string means Save first removes
    ''' the rows of CurrentID.
    ''' </summary>
    Private Mode As String = ""
    Private strAttention As String = ""
    Private strAreYouSure As String = ""
    Private strMissingStepName As String = ""
    Private strMissingScriptName As String = ""
    Private strMissingPartnersGroups As String = ""
    Private strMissingSum As String = ""
    Private strMissingEvent As String = ""
    Private strMissingAction As String = ""
    ''' <summary>
    ''' The order matters. Translate fills the combo columns before any script is shown, and the
    ''' schema must exist before ReadXml fills it. Ready is set last.
    ''' </summary>
    Private Sub Scripts_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Translate()
        dtScripts = New DataTable
        dtScripts.TableName = "Scripts"
        ' Other code reaches these columns by position: 0 ID, 1 script name, 2 priority, 3 step
        ' name, 4 group code, 5 group name, 6 sum, 7 event code, 8 action code. buttSave_Click
        ' stores the event code in the column named "Action" and the action code in "Opertype".
        dtScripts.Columns.Add("ID", Type.GetType("System.Int16"))
        dtScripts.Columns.Add("ScriptName", Type.GetType("System.String"))
        dtScripts.Columns.Add("Priority", Type.GetType("System.Int16"))
        dtScripts.Columns.Add("StepName", Type.GetType("System.String"))
        dtScripts.Columns.Add("HiddenPartnersGroups", Type.GetType("System.String"))
        dtScripts.Columns.Add("PartnersGroups", Type.GetType("System.String"))
        dtScripts.Columns.Add("Suma", Type.GetType("System.Double"))
        dtScripts.Columns.Add("Action", Type.GetType("System.Int16"))
        dtScripts.Columns.Add("Opertype", Type.GetType("System.Int16"))

        ' Without a file there is nothing to pick, edit or delete, so only New stays usable.
        If IO.File.Exists(filename) Then
            ReadScripts()
        Else
            CbScripts.Enabled = False
            ButtDelete.Enabled = False
            ButtEdit.Enabled = False
        End If
        LoadPartnersGroups()
        ' While the user is only viewing, the grid shows no blank entry row. New and Edit switch
        ' that row back on.
        DGV.AllowUserToAddRows = False
        ' Because Ready was still False when ReadScripts bound the combo, the grid is empty at
        ' this point. ButtEdit_Click covers that case.
        Ready = True
    End Sub

    Private Sub ReadScripts()
        Try
            ' Clearing first stops a reload from adding the file's rows on top of the rows already
            ' in memory. If ReadXml fails, the message is shown and the combo is still bound to
            ' whatever the table holds.
            dtScripts.Clear()
            dtScripts.ReadXml(filename)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Rebinding gives one combo entry per script, shown by name and keyed by ID.
        CbScripts.DataSource = GetScripts()
        CbScripts.DisplayMember = "Name"
        CbScripts.ValueMember = "ID"
    End Sub

    ''' <summary>
    ''' A simple ID and name pair for the combo box. Its property names must match the DisplayMember
    ''' and ValueMember strings set in ReadScripts.
    ''' </summary>
    Public Class ScriptsItems
        Private sID As Integer
        Private sName As String
        Public Sub New(ByVal id As Int32, ByVal name As String)
            sID = id
            sName = name
        End Sub
        Public Property ID() As Integer
            Get
                Return sID
            End Get
            Set(ByVal value As Integer)
                sID = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return sName
            End Get
            Set(ByVal value As String)
                sName = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Walks the table in row order and adds an item whenever the ID differs from the previous
    ''' row's ID. This relies on each script's rows being next to each other, which buttSave_Click
    ''' keeps by appending a script's rows together. Example: IDs 1,1,2,2,2,3 give three items. As a
    ''' side effect it raises MaxID to the largest ID it meets.
    ''' </summary>
    Public Function GetScripts() As List(Of ScriptsItems)
        Dim ScriptsID As New List(Of ScriptsItems)
        ' Starts at 0, so a first row with ID 0 would produce no item. IDs handed out by
        ' ButtNew_Click start at 1.
        Dim temp_scriptID As Int32 = 0
        For i As Int32 = 0 To dtScripts.Rows.Count - 1
            If temp_scriptID <> dtScripts.Rows(i)(0) Then
                If dtScripts.Rows(i)(0) > MaxID Then MaxID = dtScripts.Rows(i)(0)
                ScriptsID.Add(New ScriptsItems(dtScripts.Rows(i)(0), dtScripts.Rows(i)(1)))
                temp_scriptID = dtScripts.Rows(i)(0)
            End If
        Next
        Return ScriptsID
    End Function

    ''' <summary>
    ''' Each language block sets the captions, the messages used by buttSave_Click and
    ''' ButtDelete_Click, and the grid headers, and it adds the choices to the event and action
    ''' combo columns. Items are added on every call, and Load calls it once.
    ''' </summary>
    Private Sub Translate()
        If Language = "bg" Then
            Me.Text = "Скриптове"
            buttSave.Text = "Запис"
            ButtCancel.Text = "Отказ"
            ButtNew.Text = "Нов"
            ButtEdit.Text = "Редакция"
            ButtDelete.Text = "Изтриване"
            LblPartnersGroups.Text = "Група партньори"
            LblAvailableScripts.Text = "Налични скриптове"
            LblScriptName.Text = "Име скрипт"
            strAttention = "Внимание!"
            strAreYouSure = "Наистина ли желаете да изтриете скрипт? "
            strMissingStepName = "Липсва въведено наименование за стъпка "
            strMissingScriptName = "Липсва въведено наименование за скрипта"
            strMissingPartnersGroups = "Не е избрана група партньори за стъпка "
            strMissingSum = "Не е въведена сума за стъпка "
            strMissingEvent = "Не е избрано събитие за стъпка "
            strMissingAction = "Не е избрано действие за стъпка "

            ' Grid layout: 0 ID, 1 step number, 2 step name, 3 group code, 4 group name, 5 sum, 6
            ' and 7 editable event and action combos, 8 and 9 their numeric codes, 10 and 11
            ' read-only text shown when not editing. Columns 10 and 11 get the same headers as 6
            ' and 7.
            DGV.Columns(1).HeaderText = "Стъп- ка"
            DGV.Columns(2).HeaderText = "Име стъпка"
            DGV.Columns(4).HeaderText = "Група партньори"
            DGV.Columns(5).HeaderText = "Сума"
            DGV.Columns(6).HeaderText = "Събитие"
            DGV.Columns(7).HeaderText = "Действие"
            DGV.Columns(10).HeaderText = "Събитие"
            DGV.Columns(11).HeaderText = "Действие"
            ' These item texts must match the strings in CheckForOperTypes and
            ' CheckForActionEventFromOperTypes exactly, because the codes are found by text and
            ' not by list position. Changing a text here means changing it in both methods.
            Dim eventColumn As DataGridViewComboBoxColumn
            eventColumn = DGV.Columns(6)
            eventColumn.Items.Add("Всеки ден")
            eventColumn.Items.Add("Понеделник")
            eventColumn.Items.Add("Вторник")
            eventColumn.Items.Add("Сряда")
            eventColumn.Items.Add("Четвъртък")
            eventColumn.Items.Add("Петък")
            eventColumn.Items.Add("Събота")
            eventColumn.Items.Add("Неделя")
            eventColumn.Items.Add("Първи ден на месеца")
            eventColumn.Items.Add("Последен ден от месеца")
            Dim actionColumn As DataGridViewComboBoxColumn
            actionColumn = DGV.Columns(7)
            actionColumn.Items.Add("Начисляване на сума")
            actionColumn.Items.Add("Нулиране на задължение")
            actionColumn.Items.Add("Разплащане на задължение")
        End If

        If Language = "ru" Then
            Me.Text = "Скрипты"
            buttSave.Text = "Сохранение"
            ButtCancel.Text = "Отмена"
            ButtNew.Text = "Новый"
            ButtEdit.Text = "Редакция"
            ButtDelete.Text = "Удаление"
            LblPartnersGroups.Text = "Группа партнеров"
            LblAvailableScripts.Text = "Доступные скрипты"
            LblScriptName.Text = "Имя скрипта"
            strAttention = "Внимание!"
            strAreYouSure = "Вы действительно хотите удалить скрипт? "
            strMissingStepName = "Отсутствует введенное наименование для шаг "
            strMissingScriptName = "Отсутствует введенное наименование для скрипта"
            strMissingPartnersGroups = "Не выбрана группа партнеров для шага"
            strMissingSum = "Не введена сумма для шага "
            strMissingEvent = "Не выбрано событие для шага "
            strMissingAction = "Не выбрано действие для шага "

            DGV.Columns(1).HeaderText = "Шаг"
            DGV.Columns(2).HeaderText = "Название шага"
            DGV.Columns(4).HeaderText = "Группа партнеров"
            DGV.Columns(5).HeaderText = "Сумма"
            DGV.Columns(6).HeaderText = "Событие"
            DGV.Columns(7).HeaderText = "Действие"
            DGV.Columns(10).HeaderText = "Событие"
            DGV.Columns(11).HeaderText = "Действие"

            Dim eventColumn As DataGridViewComboBoxColumn
            eventColumn = DGV.Columns(6)
            eventColumn.Items.Add("Ежедневно")
            eventColumn.Items.Add("Понедельник")
            eventColumn.Items.Add("Вторник")
            eventColumn.Items.Add("Среда")
            eventColumn.Items.Add("Четверг")
            eventColumn.Items.Add("Пятница")
            eventColumn.Items.Add("Суббота")
            eventColumn.Items.Add("Воскресенье")
            eventColumn.Items.Add("Первый день месяца")
            eventColumn.Items.Add("Последний день месяца")
            Dim actionColumn As DataGridViewComboBoxColumn
            actionColumn = DGV.Columns(7)
            actionColumn.Items.Add("Начисление аванса")
            actionColumn.Items.Add("Зануление аванса")
            actionColumn.Items.Add("Погашение обязательств")
        End If

        If Language = "en" Then
            Me.Text = "Scripts"
            buttSave.Text = "Save"
            ButtCancel.Text = "Cancel"
            ButtNew.Text = "New"
            ButtEdit.Text = "Edit"
            ButtDelete.Text = "Delete"
            LblPartnersGroups.Text = "Partners groups"
            LblAvailableScripts.Text = "Available scripts"
            LblScriptName.Text = "Script name"
            strAttention = "Attention!"
            strAreYouSure = "Do you really want to delete the script? "
            strMissingStepName = "Missing name for step "
            strMissingScriptName = "Missing name for script "
            strMissingPartnersGroups = "Not selected group of partners for step "
            strMissingSum = "Missing sum for step "
            strMissingEvent = "Missing event for step "
            strMissingAction = "Missing action for step "

            DGV.Columns(1).HeaderText = "Step"
            DGV.Columns(2).HeaderText = "Step name"
            DGV.Columns(4).HeaderText = "Partners groups"
            DGV.Columns(5).HeaderText = "Sum"
            DGV.Columns(6).HeaderText = "Event"
            DGV.Columns(7).HeaderText = "Action"
            DGV.Columns(10).HeaderText = "Event"
            DGV.Columns(11).HeaderText = "Action"

            Dim eventColumn As DataGridViewComboBoxColumn
            eventColumn = DGV.Columns(6)
            eventColumn.Items.Add("Daily")
            eventColumn.Items.Add("Monday")
            eventColumn.Items.Add("Tuesday")
            eventColumn.Items.Add("Wednesday")
            eventColumn.Items.Add("Thursday")
            eventColumn.Items.Add("Friday")
            eventColumn.Items.Add("Saturday")
            eventColumn.Items.Add("Sunday")
            eventColumn.Items.Add("First day of the month")
            eventColumn.Items.Add("Last day of month")
            Dim actionColumn As DataGridViewComboBoxColumn
            actionColumn = DGV.Columns(7)
            actionColumn.Items.Add("Add amounts")
            actionColumn.Items.Add("Reset the amounts")
            actionColumn.Items.Add("Payment of obligations")
        End If

        If Language = "ro" Then
            Me.Text = "Script-uri"
            buttSave.Text = "înregistrare"
            ButtCancel.Text = "Refuz"
            ButtNew.Text = "Nou"
            ButtEdit.Text = "Redactare"
            ButtDelete.Text = "Indepărtare"
            LblPartnersGroups.Text = "Parteneri grupurile"
            LblAvailableScripts.Text = "Script-uri disponibile"
            LblScriptName.Text = "Numele scriptului"
            strAttention = "Atenție!"
            strAreYouSure = "Chiar vrei să ștergeți script-ul? "
            strMissingStepName = "Nu există nici un nume pentru etapa "
            strMissingScriptName = "Lipsește nume pentru script "
            strMissingPartnersGroups = "Grup nu este selectat de parteneri pentru pas "
            strMissingSum = "Lipsește suma de pas"
            strMissingEvent = "Lipsește eveniment pentru pas "
            strMissingAction = "Lipsește de acțiune pentru etapa "

            DGV.Columns(1).HeaderText = "Pas"
            DGV.Columns(2).HeaderText = "Numele pas"
            DGV.Columns(4).HeaderText = "Parteneri grupurile"
            DGV.Columns(5).HeaderText = "Sumă"
            DGV.Columns(6).HeaderText = "Eveniment"
            DGV.Columns(7).HeaderText = "Acțiune"
            DGV.Columns(10).HeaderText = "Eveniment"
            DGV.Columns(11).HeaderText = "Acțiune"

            Dim eventColumn As DataGridViewComboBoxColumn
            eventColumn = DGV.Columns(6)
            eventColumn.Items.Add("Zilnic")
            eventColumn.Items.Add("Luni")
            eventColumn.Items.Add("Marți")
            eventColumn.Items.Add("Miercuri")
            eventColumn.Items.Add("Joi")
            eventColumn.Items.Add("Vineri")
            eventColumn.Items.Add("Sâmbătă")
            eventColumn.Items.Add("Duminică")
            eventColumn.Items.Add("Prima zi a lunii")
            eventColumn.Items.Add("Ultima zi a lunii")
            Dim actionColumn As DataGridViewComboBoxColumn
            actionColumn = DGV.Columns(7)
            actionColumn.Items.Add("Aduna sumele")
            actionColumn.Items.Add("Resetati sumele")
            actionColumn.Items.Add("Plata datoriilor")
        End If

    End Sub

    ''' <summary>
    ''' Builds the group tree from codes whose length gives the depth. Three characters is a
    ''' top-level group, and each further three characters goes one level deeper, up to 30 (ten
    ''' levels). Each nodeN holds the last node read at its level, so a child is attached to the
    ''' most recently read node one level up. Example: "001", "001002", "001002003", "002" give 001
    ''' at the root, 001002 under it, 001002003 under that, then 002 as a new root.
    ''' </summary>
    Private Sub LoadPartnersGroups()
        TreeView1.Nodes.Clear()
        Dim node1 As TreeNode
        Dim node2 As TreeNode
        Dim node3 As TreeNode
        Dim node4 As TreeNode
        Dim node5 As TreeNode
        Dim node6 As TreeNode
        Dim node7 As TreeNode
        Dim node8 As TreeNode
        Dim node9 As TreeNode
        Dim node10 As TreeNode
        ' If(x, "") passes any of the four fields left as Nothing as an empty string.
        Dim connBuilder As New SqlConnectionStringBuilder()
        connBuilder.DataSource = If(Server, "")
        connBuilder.InitialCatalog = If(Database, "")
        connBuilder.PersistSecurityInfo = True
        connBuilder.UserID = If(Login, "")
        connBuilder.Password = If(Password, "")
        connBuilder.PacketSize = 4096
        connBuilder.WorkstationID = "Telbebex"
        myConn = New SqlConnection(connBuilder.ConnectionString)
        myCmd = myConn.CreateCommand
        ' The database name is put in square brackets with any "]" doubled, so the name is used as
        ' one identifier. Without wildcards, the "not like" test only leaves out the code '-1'.
        ' Ordering by code puts each parent before its children, which the loop below relies on.
        myCmd.CommandText = "use [" & Replace(Database, "]", "]]") & "] SELECT Name,Code FROM PartnersGroups where code not like '-1' order by code"

        ' If the connection cannot be opened, the user sees a message that Translate does not
        ' localize and the tree stays empty. The form still opens, but no group can be chosen.
        Try
            myConn.Open()
        Catch ex As Exception
            MsgBox("Няма връзка със сървъра. Описание на грешката: " & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try

        ' Finally closes the connection even if reading throws. The exception itself still reaches
        ' Scripts_Load.
        Try
        myReader = myCmd.ExecuteReader

        While myReader.Read()
            ' Each node's key is the group code and its text is the group name.
            ' TreeView1_MouseDoubleClick copies both into the grid. Codes whose length is not one
            ' of these ten values are skipped.
            If Len(myReader.GetString(1).ToString) = 3 Then node1 = TreeView1.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 6 Then node2 = node1.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 9 Then node3 = node2.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 12 Then node4 = node3.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 15 Then node5 = node4.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 18 Then node6 = node5.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 21 Then node7 = node6.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 24 Then node8 = node7.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 27 Then node9 = node8.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
            If Len(myReader.GetString(1).ToString) = 30 Then node10 = node9.Nodes.Add(myReader.GetString(1).ToString, myReader.GetString(0).ToString)
        End While
        Finally
        myConn.Close()
        End Try
    End Sub

    Private Sub ButtUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtUp.Click
        MoveRow(-1)
    End Sub
    Private Sub ButtDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDown.Click
        MoveRow(1)
    End Sub

    ''' <summary>
    ''' Moves the current row by i (-1 up, +1 down). It removes the row, inserts it again at the new
    ''' index, selects the same column there and renumbers the steps. Any exception is swallowed, so
    ''' a move that cannot be done simply does nothing.
    ''' </summary>
    Private Sub MoveRow(ByVal i As Int32)
        Try
            If DGV.SelectedCells.Count > 0 Then
                ' In edit mode the last grid row is the blank entry row, so Rows.Count - 2 is the
                ' last real row. Example: 3 steps plus the entry row give Count 4, and moving row
                ' 2 down is ignored.
                If DGV.CurrentCell.RowIndex = 0 And i = -1 Then
                    Exit Sub
                ElseIf DGV.CurrentCell.RowIndex = DGV.Rows.Count - 2 And i = 1 Then
                    Exit Sub

                End If
                Dim currentRowInd As Integer = DGV.CurrentCell.RowIndex
                Dim currentColInd As Integer = DGV.CurrentCell.ColumnIndex

                Dim row As DataGridViewRow = DGV.CurrentRow
                DGV.Rows.Remove(row)
                DGV.Rows.Insert(currentRowInd + i, row)

                DGV.CurrentCell = DGV.Item(currentColInd, currentRowInd + i)
                ReArangePriority()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Writes 1..n into column 1 in the order the rows are shown, the blank entry row included. The
    ''' step numbers saved to the file therefore always follow the visual order.
    ''' </summary>
    Private Sub ReArangePriority()
        For i As Int16 = 0 To DGV.Rows.Count - 1
            DGV.Rows(i).Cells(1).Value = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Copies the selected group's name into column 4 and its code into column 3 of the current
    ''' row. Column 4 is read-only in edit mode, so this is the only way to set a step's group.
    ''' Nothing happens while the grid is disabled. Errors, such as no node being selected, are
    ''' swallowed.
    ''' </summary>
    Private Sub TreeView1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView1.MouseDoubleClick
        Try
            If Not DGV.Enabled Then Exit Sub
            DGV.CurrentRow.Cells(4).Value = TreeView1.SelectedNode.Text
            DGV.CurrentRow.Cells(3).Value = TreeView1.SelectedNode.Name
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps the grid and tree 180 pixels narrower than the form, with the buttons placed at fixed
    ''' offsets from its right edge.
    ''' </summary>
    Private Sub Scripts_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        DGV.Size = New Size(Me.Size.Width - 180, DGV.Size.Height)
        TreeView1.Size = New Size(Me.Size.Width - 180, TreeView1.Size.Height)
        ButtUp.Location = New Point(Me.Size.Width - 167, ButtUp.Location.Y)
        ButtDown.Location = New Point(Me.Size.Width - 167, ButtDown.Location.Y)
        ButtNew.Location = New Point(Me.Size.Width - 128, ButtNew.Location.Y)
        ButtEdit.Location = New Point(Me.Size.Width - 128, ButtEdit.Location.Y)
        ButtDelete.Location = New Point(Me.Size.Width - 128, ButtDelete.Location.Y)
        buttSave.Location = New Point(Me.Size.Width - 128, buttSave.Location.Y)
        ButtCancel.Location = New Point(Me.Size.Width - 128, ButtCancel.Location.Y)
    End Sub

    ''' <summary>
    ''' Shrinks the grid and moves it down 38 pixels. Save and Cancel undo this, and they are the
    ''' only buttons left enabled, so the shift is undone exactly once.
    ''' </summary>
    Private Sub ButtNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtNew.Click
        DGV.Size = New Size(619, 193)
        DGV.Location = New Point(DGV.Location.X, DGV.Location.Y + 38)
        DGV.Rows.Clear()
        DGV.Columns(6).Visible = True
        DGV.Columns(7).Visible = True
        DGV.Columns(10).Visible = False
        DGV.Columns(11).Visible = False
        CbScripts.Enabled = False
        buttSave.Enabled = True
        ButtCancel.Enabled = True
        ButtUp.Enabled = True
        ButtDown.Enabled = True
        BoxName.Text = ""
        ButtNew.Enabled = False
        ButtEdit.Enabled = False
        ButtDelete.Enabled = False
        ' Turns on the blank entry row so steps can be typed in. Columns 0, 1 and 4 are filled by
        ' code, so they are read-only.
        DGV.AllowUserToAddRows = True
        DGV.Enabled = True
        DGV.Columns(0).ReadOnly = True
        DGV.Columns(1).ReadOnly = True
        DGV.Columns(4).ReadOnly = True
        Mode = "new"
        ' The new script gets the next ID after the largest one seen. Example: scripts 1 and 3
        ' exist, so MaxID goes from 3 to 4. If Cancel is pressed afterwards, MaxID stays at 4.
        If MaxID <> 0 Then
            MaxID = MaxID + 1
        Else
            MaxID = 1
        End If
    End Sub

    ''' <summary>
    ''' Checks the name and then every step. A blank or missing cell raises an exception on
    ''' ToString, and the Catch reports it the same way as an empty value. All checks for a row run,
    ''' which can show several messages, and then the method stops at the first row that has an
    ''' error.
    ''' </summary>
    Private Sub buttSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttSave.Click
        Dim error_ As Boolean = False
        ' Only an empty name or a single space counts as missing.
        If BoxName.Text = "" Or BoxName.Text = " " Then
            MsgBox(strMissingScriptName, MsgBoxStyle.Critical, strAttention)
            Exit Sub
        End If
        ' Stops at Count - 2 so the blank entry row is not checked.
        For i As Integer = 0 To DGV.Rows.Count - 2
            Try
                If DGV.Rows(i).Cells(2).Value.ToString = " " Or DGV.Rows(i).Cells(2).Value.ToString = "" Then
                    MsgBox(strMissingStepName & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                    error_ = True
                End If
            Catch ex As Exception
                MsgBox(strMissingStepName & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                error_ = True
            End Try
            'PG
            Try
                If DGV.Rows(i).Cells(4).Value = " " Or DGV.Rows(i).Cells(4).Value.ToString = "" Then
                    MsgBox(strMissingPartnersGroups & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                    error_ = True
                End If
            Catch ex As Exception
                MsgBox(strMissingPartnersGroups & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                error_ = True
            End Try
            'Sum
            Try
                ' A negative sum, or a value that cannot be compared with 0, is reported as a
                ' missing sum.
                If DGV.Rows(i).Cells(5).Value < 0 Then
                    MsgBox(strMissingSum & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                    error_ = True
                End If
            Catch ex As Exception
                MsgBox(strMissingSum & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                error_ = True
            End Try

            'Event
            Try
                If DGV.Rows(i).Cells(6).Value.ToString = "" Then
                    MsgBox(strMissingEvent & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                    error_ = True
                End If
            Catch ex As Exception
                MsgBox(strMissingEvent & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                error_ = True
            End Try

            'Action
            Try
                If DGV.Rows(i).Cells(7).Value.ToString = "" Then
                    MsgBox(strMissingAction & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                    error_ = True
                End If
            Catch ex As Exception
                MsgBox(strMissingAction & DGV.Rows(i).Cells(1).Value.ToString, MsgBoxStyle.Critical, strAttention)
                error_ = True
            End Try
            If error_ Then Exit Sub
        Next

        DGV.Size = New Size(619, 231)
        DGV.Location = New Point(DGV.Location.X, DGV.Location.Y - 38)

        CbScripts.Enabled = True
        buttSave.Enabled = False
        ButtCancel.Enabled = False
        ButtUp.Enabled = False
        ButtDown.Enabled = False
        ' Turning off the entry row removes it from Rows, so the loop below, which runs to Count -
        ' 1, covers only real steps.
        DGV.AllowUserToAddRows = False
        DGV.Enabled = False
        ' Edit mode replaces the script. RemoveAt shifts the indexes after it, so after each
        ' removal the loop starts again from the top until no row with CurrentID is left.
        If Mode = "new" Then
        Else
LookThroughDT:
            For i As Integer = 0 To dtScripts.Rows.Count - 1
                If dtScripts.Rows(i)(0) = CurrentID Then
                    dtScripts.Rows.RemoveAt(i)
                    GoTo LookThroughDT
                End If
            Next
        End If
        If Mode = "new" Then CurrentID = MaxID
        ' CheckForOperTypes must run first, because the row stores the numeric codes from cells 8
        ' and 9 and not the localized text. BoxName.Text goes onto every row, so a rename during
        ' editing applies to all steps. The rows are appended together, which keeps them next to
        ' each other as GetScripts needs.
        For i As Integer = 0 To DGV.Rows.Count - 1
            CheckForOperTypes(i)
            dtScripts.Rows.Add(CurrentID, BoxName.Text, DGV.Rows(i).Cells(1).Value, DGV.Rows(i).Cells(2).Value, DGV.Rows(i).Cells(3).Value, DGV.Rows(i).Cells(4).Value, DGV.Rows(i).Cells(5).Value, DGV.Rows(i).Cells(8).Value, DGV.Rows(i).Cells(9).Value)
        Next

        Try
            ' A failed write is reported. ReadScripts below reloads the file, so the rows just
            ' added in memory are dropped and the previous file content is shown again.
            dtScripts.WriteXml(filename)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, strAttention)
        End Try
        ' Back in view mode, the combo columns are hidden and the read-only text columns are
        ' shown. The grid is then refilled with whatever script the rebound combo has selected.
        ButtNew.Enabled = True
        ButtEdit.Enabled = True
        ButtDelete.Enabled = True
        DGV.Columns(6).Visible = False
        DGV.Columns(7).Visible = False
        DGV.Columns(10).Visible = True
        DGV.Columns(11).Visible = True
        ReadScripts()
        PlaceScriptInGrid()
        Mode = ""
    End Sub

    ''' <summary>
    ''' Maps the localized texts in cells 6 and 7 to codes in cells 8 and 9. It accepts the strings
    ''' of all four languages, so the stored codes do not depend on the language. Event codes are 1
    ''' every day, 2 to 8 Monday to Sunday, 9 first day of the month and 10 last day. Action codes
    ''' are 1 to 3 in the order the action list is built. Example: "Friday" gives 6. Text that
    ''' matches nothing leaves the code cell as it was.
    ''' </summary>
    Private Sub CheckForOperTypes(ByVal RowCnt As Int16)
        Dim event_ As Object = DGV.Rows(RowCnt).Cells(6).Value
        Dim action_ As Object
        If event_ = "Всеки ден" OrElse event_ = "Ежедневно" OrElse event_ = "Daily" OrElse event_ = "Zilnic" Then
            DGV.Rows(RowCnt).Cells(8).Value = 1
        ElseIf event_ = "Понеделник" OrElse event_ = "Понедельник" OrElse event_ = "Monday" OrElse event_ = "Luni" Then
            DGV.Rows(RowCnt).Cells(8).Value = 2
        ElseIf event_ = "Вторник" OrElse event_ = "Вторник" OrElse event_ = "Tuesday" OrElse event_ = "Marți" Then
            DGV.Rows(RowCnt).Cells(8).Value = 3
        ElseIf event_ = "Сряда" OrElse event_ = "Среда" OrElse event_ = "Wednesday" OrElse event_ = "Miercuri" Then
            DGV.Rows(RowCnt).Cells(8).Value = 4
        ElseIf event_ = "Четвъртък" OrElse event_ = "Четверг" OrElse event_ = "Thursday" OrElse event_ = "Joi" Then
            DGV.Rows(RowCnt).Cells(8).Value = 5
        ElseIf event_ = "Петък" OrElse event_ = "Пятница" OrElse event_ = "Friday" OrElse event_ = "Vineri" Then
            DGV.Rows(RowCnt).Cells(8).Value = 6
        ElseIf event_ = "Събота" OrElse event_ = "Суббота" OrElse event_ = "Saturday" OrElse event_ = "Sâmbătă" Then
            DGV.Rows(RowCnt).Cells(8).Value = 7
        ElseIf event_ = "Неделя" OrElse event_ = "Воскресенье" OrElse event_ = "Sunday" OrElse event_ = "Duminică" Then
            DGV.Rows(RowCnt).Cells(8).Value = 8
        ElseIf event_ = "Първи ден на месеца" OrElse event_ = "Первый день месяца" OrElse event_ = "First day of the month" OrElse event_ = "Prima zi a lunii" Then
            DGV.Rows(RowCnt).Cells(8).Value = 9
        ElseIf event_ = "Последен ден от месеца" OrElse event_ = "Последний день месяца" OrElse event_ = "Last day of month" OrElse event_ = "Ultima zi a lunii" Then
            DGV.Rows(RowCnt).Cells(8).Value = 10
        End If

        action_ = DGV.Rows(RowCnt).Cells(7).Value
        If action_ = "Начисляване на сума" OrElse action_ = "Начисление аванса" OrElse action_ = "Add amounts" OrElse action_ = "Aduna sumele" Then
            DGV.Rows(RowCnt).Cells(9).Value = 1
        ElseIf action_ = "Нулиране на задължение" OrElse action_ = "Зануление аванса" OrElse action_ = "Reset the amounts" OrElse action_ = "Resetati sumele" Then
            DGV.Rows(RowCnt).Cells(9).Value = 2
        ElseIf action_ = "Разплащане на задължение" OrElse action_ = "Погашение обязательств" OrElse action_ = "Payment of obligations" OrElse action_ = "Plata datoriilor" Then
            DGV.Rows(RowCnt).Cells(9).Value = 3
        End If
    End Sub

    ''' <summary>
    ''' The reverse of CheckForOperTypes. It turns the codes in cells 8 and 9 into text for the
    ''' current Language and writes it into display cells 10 and 11. An empty code gives 0 through
    ''' CInt and matches no case, so the display cells stay as they were.
    ''' </summary>
    Private Sub CheckForActionEventFromOperTypes(ByVal RowCnt As Int16)
        Select Case CInt(DGV.Rows(RowCnt).Cells(8).Value)
            Case 1
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Всеки ден"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Daily"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Ежедневно"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Zilnic"
            Case 2
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Понеделник"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Monday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Понедельник"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Luni"
            Case 3
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Вторник"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Tuesday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Вторник"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Marți"
            Case 4
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Сряда"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Wednesday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Среда"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Miercuri"
            Case 5
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Четвъртък"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Thursday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Четверг"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Joi"
            Case 6
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Петък"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Friday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Пятница"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Vineri"
            Case 7
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Събота"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Saturday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Суббота"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Sâmbătă"
            Case 8
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Неделя"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Sunday"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Воскресенье"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Duminică"
            Case 9
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Първи ден на месеца"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "First day of the month"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Первый день месяца"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Prima zi a lunii"
            Case 10
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(10).Value = "Последен ден от месеца"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(10).Value = "Last day of month"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(10).Value = "Последний день месяца"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(10).Value = "Ultima zi a lunii"
        End Select

        Select Case CInt(DGV.Rows(RowCnt).Cells(9).Value)
            Case 1
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(11).Value = "Начисляване на сума"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(11).Value = "Add amounts"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(11).Value = "Начисление аванса"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(11).Value = "Aduna sumele"
            Case 2
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(11).Value = "Нулиране на задължение"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(11).Value = "Reset the amounts"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(11).Value = "Зануление аванса"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(11).Value = "Resetati sumele"
            Case 3
                If Language = "bg" Then DGV.Rows(RowCnt).Cells(11).Value = "Разплащане на задължение"
                If Language = "en" Then DGV.Rows(RowCnt).Cells(11).Value = "Payment of obligations"
                If Language = "ru" Then DGV.Rows(RowCnt).Cells(11).Value = "Погашение обязательств"
                If Language = "ro" Then DGV.Rows(RowCnt).Cells(11).Value = "Plata datoriilor"
        End Select
    End Sub

    ''' <summary>
    ''' Right after Load the grid is still empty, because Ready blocked the first fill, so it is
    ''' filled here before row 0 is read. CurrentID comes from the first row's ID cell, which means
    ''' the grid must hold the selected script at this point. Setting Mode to "" makes Save replace
    ''' that script's rows.
    ''' </summary>
    Private Sub ButtEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEdit.Click
        If DGV.Rows.Count = 0 Then PlaceScriptInGrid()
        DGV.Size = New Size(619, 193)
        DGV.Location = New Point(DGV.Location.X, DGV.Location.Y + 38)

        CbScripts.Enabled = False
        ' The current name is loaded into the box so it can be changed. Save writes it onto every
        ' step.
        BoxName.Text = CbScripts.Text
        buttSave.Enabled = True
        ButtCancel.Enabled = True
        ButtUp.Enabled = True
        ButtDown.Enabled = True
        ButtNew.Enabled = False
        ButtEdit.Enabled = False
        ButtDelete.Enabled = False
        DGV.AllowUserToAddRows = True
        DGV.Enabled = True
        DGV.Columns(0).ReadOnly = True
        DGV.Columns(1).ReadOnly = True
        DGV.Columns(4).ReadOnly = True
        DGV.Columns(6).Visible = True
        DGV.Columns(7).Visible = True
        DGV.Columns(10).Visible = False
        DGV.Columns(11).Visible = False
        CurrentID = DGV.Rows(0).Cells(0).Value
        Mode = ""
    End Sub

    ''' <summary>
    ''' Drops any grid edits by rebuilding the grid from dtScripts. Neither the file nor the table
    ''' has changed since New or Edit, so the last saved state is shown again.
    ''' </summary>
    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        DGV.Size = New Size(619, 231)
        DGV.Location = New Point(DGV.Location.X, DGV.Location.Y - 38)

        CbScripts.Enabled = True
        buttSave.Enabled = False
        ButtCancel.Enabled = False
        ButtNew.Enabled = True
        ButtEdit.Enabled = True
        ButtDelete.Enabled = True
        ButtUp.Enabled = False
        ButtDown.Enabled = False
        DGV.AllowUserToAddRows = False
        DGV.Enabled = False
        DGV.Columns(6).Visible = False
        DGV.Columns(7).Visible = False
        DGV.Columns(10).Visible = True
        DGV.Columns(11).Visible = True
        PlaceScriptInGrid()
        Mode = ""
    End Sub

    Private Sub CbScripts_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CbScripts.SelectedValueChanged
        PlaceScriptInGrid()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the table rows whose ID equals the combo's value. RowCnt counts grid
    ''' rows apart from the table index, because only matching rows are added. Cells 6 and 7 start
    ''' empty, and then they receive the text that CheckForActionEventFromOperTypes derived from the
    ''' codes, so the combos show the current choices when editing starts.
    ''' </summary>
    Private Sub PlaceScriptInGrid()
        If Not Ready Then Exit Sub
        ' An empty combo (index -1) leaves the grid as it is.
        If CbScripts.SelectedIndex = -1 Then Exit Sub
        DGV.Rows.Clear()
        Dim RowCnt As Int16 = 0
        For i As Int32 = 0 To dtScripts.Rows.Count - 1
            If dtScripts.Rows(i)(0) = CbScripts.SelectedValue Then
                ' Adding a row raises RowsAdded, which renumbers column 1 by position. The stored
                ' priority is therefore replaced by the row's place in the table order.
                DGV.Rows.Add(dtScripts.Rows(i)(0), dtScripts.Rows(i)(2), dtScripts.Rows(i)(3), dtScripts.Rows(i)(4), dtScripts.Rows(i)(5), dtScripts.Rows(i)(6), "", "", dtScripts.Rows(i)(7), dtScripts.Rows(i)(8))
                CheckForActionEventFromOperTypes(RowCnt)
                DGV.Rows(RowCnt).Cells(6).Value = DGV.Rows(RowCnt).Cells(10).Value
                DGV.Rows(RowCnt).Cells(7).Value = DGV.Rows(RowCnt).Cells(11).Value
                RowCnt = RowCnt + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Fires for every added row, including the blank entry row, so step numbers always follow the
    ''' grid order.
    ''' </summary>
    Private Sub DGV_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles DGV.RowsAdded
        ReArangePriority()
    End Sub

    ''' <summary>
    ''' Takes the ID from the combo and asks for confirmation. On Yes it removes every row of that
    ''' script with the same restart loop as Save, writes the file and reloads the combo.
    ''' </summary>
    Private Sub ButtDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDelete.Click
        Dim result As MsgBoxResult
        CurrentID = CbScripts.SelectedValue
        result = MsgBox(strAreYouSure & vbNewLine & CbScripts.Text, MsgBoxStyle.YesNo, strAttention)
        If result = MsgBoxResult.Yes Then
LookThroughDT:
            For i As Integer = 0 To dtScripts.Rows.Count - 1
                If dtScripts.Rows(i)(0) = CurrentID Then
                    dtScripts.Rows.RemoveAt(i)
                    GoTo LookThroughDT
                End If
            Next
            Try
                ' As in buttSave_Click, a failed write is reported, and the reload below
                ' brings back the file as it was.
                dtScripts.WriteXml(filename)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, strAttention)
            End Try
            ReadScripts()
        End If
    End Sub
End Class
