' Extends the main form with handlers that open the Registration form prefilled from this form's
' fields or from the selected grid row, delete an object row, and load the objects grid, plus two
' small XML writer helpers. Object rows come from ReadObjects, whose column order (ID, Objectid,
' Name, Address, KPP) the edit and delete handlers rely on through cell indexes. Opening
' Registration hides this form. A timer blinks LabelInfo until GlobalCounter runs out.
Imports System.Xml
Imports Microsoft.Win32
Imports JalreTia

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    'data
    'АДРЕС

    Private Sub createNode(ByVal FormatedString As String, ByVal writer As XmlTextWriter)
        ' Writes an empty element named by the argument; the writer stays at the same nesting
        ' level after the call.
        writer.WriteStartElement(FormatedString)
        writer.WriteEndElement()
    End Sub

    Private Sub AddElement(ByVal Element As String, ByVal Value As String, ByVal writer As XmlTextWriter)
        ' Adds an attribute to the element whose start tag is still open, so it must be called
        ' before any child content is written.
        writer.WriteStartAttribute(Element)
        writer.WriteValue(Value)
        writer.WriteEndAttribute()
    End Sub

    Private Sub ButtChangeAddress_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtChangeAddress.Click
        Dim newfrom As New Registration
        newfrom.Show()
        ' Registration is shown before its fields are filled; the assignments after Show still
        ' update the visible controls.
        newfrom.RegionCode = CodeRegion

        newfrom.BoxCompany.Text = Company
        newfrom.BoxMol.Text = MOL
        newfrom.BoxAccountant.Text = Accountant
        newfrom.BoxINN.Text = INN
        newfrom.BoxKPP.Text = KPP
        newfrom.BoxEmail.Text = Email
        newfrom.BoxPhone.Text = Phone
        newfrom.BoxRaion.Text = Raion
        newfrom.BoxGrad.Text = City
        newfrom.BoxNasPunkt.Text = NaselPunkt
        newfrom.BoxUlica.Text = Street
        newfrom.BoxIndeks.Text = Indeks
        newfrom.BoxDom.Text = Nomer
        newfrom.BoxKorpus.Text = Korpus
        newfrom.BoxKvartira.Text = Kvart
        newfrom.BoxLitera.Text = Litera

        Try
            ' Region codes are one-based while combo indexes are zero-based, so code "5" selects
            ' index 4; a non-numeric or out-of-range code throws and leaves the combo unchanged.
            newfrom.ComboRegion.SelectedIndex = Convert.ToInt16(CodeRegion) - 1
        Catch ex As Exception

        End Try

        newfrom.dbtype = DatabaseType
        newfrom.ExportFolder = ExportFolder
        Me.Hide()
    End Sub

    Private Sub ButtRefresh_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtRefresh.Click
        ReadMyInfo()
    End Sub

    Private Sub ButtAddObject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtAddObject.Click
        Dim newfrom As New Registration
        newfrom.mode = "objectnew"
        newfrom.dbtype = DatabaseType
        newfrom.ExportFolder = ExportFolder
        newfrom.Show()
        Me.Hide()
    End Sub

    Private Sub ButtEditObject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtEditObject.Click
        Dim id As Integer
        Try
            ' SelectedRows(0) throws when no row is selected, which is what triggers the message
            ' and early exit.
            id = DataGridObjects.SelectedRows(0).Cells(0).Value
        Catch ex As Exception
            MsgBox("Ни один объект не выбран", MsgBoxStyle.Critical, "Aлкогольные декларации")
            Exit Sub
        End Try

        Dim newfrom As New Registration
        newfrom.mode = "ObjectEdit"

        newfrom.Objectid = DataGridObjects.SelectedRows(0).Cells(0).Value
        newfrom.dbtype = DatabaseType
        newfrom.BoxObject.Text = DataGridObjects.SelectedRows(0).Cells(2).Value.ToString
        newfrom.ObjectAddress = DataGridObjects.SelectedRows(0).Cells(3).Value
        newfrom.BBoxKPP.Text = DataGridObjects.SelectedRows(0).Cells(4).Value

        Dim result() As String
        ' The address cell holds caret-separated parts, and at least eleven are required. Part 0
        ' goes to this form's CodeCountry, not to Registration. Part 3 is the one-based region
        ' code, so "x^y^z^5^…" gives RegionCode 4.
        result = Split(DataGridObjects.SelectedRows(0).Cells(3).Value, "^")

        CodeCountry = result(0)
        newfrom.BoxGrad.Text = result(1)
        newfrom.BoxIndeks.Text = result(2)
        newfrom.RegionCode = Convert.ToInt16(result(3)) - 1
        newfrom.BoxRaion.Text = result(4)
        newfrom.BoxNasPunkt.Text = result(5)
        newfrom.BoxUlica.Text = result(6)
        newfrom.BoxDom.Text = result(7)
        newfrom.BoxKorpus.Text = result(8)
        newfrom.BoxKvartira.Text = result(9)
        newfrom.BoxLitera.Text = result(10)
        newfrom.Show()

        newfrom.dbtype = DatabaseType
        newfrom.ExportFolder = ExportFolder
        Me.Hide()
    End Sub

    Private Sub ButtDeleteObject_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtDeleteObject.Click
        Dim id As Integer
        Try
            id = DataGridObjects.SelectedRows(0).Cells(0).Value
        Catch ex As Exception
            MsgBox("Ни один объект не выбран", MsgBoxStyle.Critical, "Aлкогольные декларации")
            Exit Sub
        End Try
        ' The prompt shows the row's ID and its Objectid column so the user can confirm which
        ' record is removed.
        Dim MessageBoxResult As DialogResult = MessageBox.Show("​Желаете удалить следующий обьект:" + DataGridObjects.SelectedRows(0).Cells(0).Value.ToString + " номер:" + DataGridObjects.SelectedRows(0).Cells(1).Value.ToString + " ?", "Внимание!", MessageBoxButtons.YesNo)
        If MessageBoxResult = Windows.Forms.DialogResult.Yes Then
            GlobalData.WHPro.dbApp.ExecuteNonQuery("delete from ObjectsAlko where id=" + id.ToString + "")
            ' The grid row is removed directly rather than reloading through ReadObjects.
            DataGridObjects.Rows.Remove(DataGridObjects.SelectedRows(0))
        End If
    End Sub

    Private Sub ReadObjects()
        ' The left join keeps ObjectsAlko rows with no matching Objects record, leaving their Name
        ' cell null. The result is stored in the shared ds field.
        ds = GlobalData.WHPro.dbApp.ExecuteDataset("select oa.ID,oa.Objectid,ob.Name,oa.Address,oa.KPP from ObjectsAlko oa left join Objects ob on oa.objectid=ob.id")
        DataGridObjects.Rows.Clear()
        Dim i As Integer
        For i = 0 To ds.Tables(0).Rows.Count - 1
            DataGridObjects.Rows.Add(ds.Tables(0).Rows(i).Item(0), ds.Tables(0).Rows(i).Item(1), _
                                     ds.Tables(0).Rows(i).Item(2), ds.Tables(0).Rows(i).Item(3), _
                                     ds.Tables(0).Rows(i).Item(4))
        Next
        DataGridObjects.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridObjects.ReadOnly = True

        ' Edit and delete are enabled only when rows were loaded; nothing here disables them for
        ' an empty result.
        If DataGridObjects.Rows.Count > 0 Then
            ButtDeleteObject.Enabled = True
            ButtEditObject.Enabled = True
            DataGridObjects.Select()
        End If
    End Sub

    Private Sub ButtReadObjects_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtReadObjects.Click
        ReadObjects()
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        ' Each tick swaps the label colour, so a counter of 6 gives six ticks (three red/black
        ' cycles) before the timer stops. It stops only when the counter hits exactly zero.
        GlobalCounter = GlobalCounter - 1
        If LabelInfo.ForeColor = Color.Black Then
            LabelInfo.ForeColor = Color.Red
        Else
            LabelInfo.ForeColor = Color.Black
        End If

        If GlobalCounter = 0 Then
            Timer1.Enabled = False
            LabelInfo.Visible = False
        End If
    End Sub

    Private Sub Label3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label3.Click
        ' Clicking Label3 reveals the two otherwise hidden text boxes.
        TextBox1.Visible = True
        TextBox2.Visible = True
    End Sub
End Class
