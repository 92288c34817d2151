' Handles the buttons on the declaration form: exporting the declaration, and keeping two licence
' grids. The company's own licences in DataGridLicenses are saved as '@'-joined cell text into
' note1 and note2 of the registration row whose code is 999. Supplier licences in
' DataGridLicensesSuppliers are saved one partner at a time into partners.bankvatname. Each grid
' moves between a read-only full-row view and a cell-editing mode, with Save and Cancel shown only
' while editing. WorkWithPartner records whether the supplier grid is in an add or edit session,
' so Cancel knows whether to drop the new row or reload.
Imports System.Globalization
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Looks up Code by a linear scan of column 0 in the first table of dsAlkProd and returns
    ''' column 1 of the first matching row, or "" when no row matches.
    ''' </summary>
    Private Function CheckAlkCode(ByVal Code As Int32)
        Dim i As Int32
        For i = 0 To dsAlkProd.Tables(0).Rows.Count - 1
            If Code = dsAlkProd.Tables(0).Rows(i).Item(0) Then Return dsAlkProd.Tables(0).Rows(i).Item(1)
        Next
        Return ""
    End Function

    Private Sub ButtOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtOK.Click
        ' Lets pending window messages run before the export starts; the XML export runs only
        ' after ExportDekl and only when its box is checked.
        Application.DoEvents()

        ExportDekl()
        If CheckXMlExport.Checked Then ExportXML()

    End Sub

    Private Sub CheckPrinters_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckPrint.CheckedChanged
        If CheckPrint.Checked = True Then
            ComboPrinters.Enabled = True
        Else
            ComboPrinters.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Adds an empty row and enters edit mode; the other grid buttons are disabled so that only
    ''' Save or Cancel can end the session.
    ''' </summary>
    Private Sub ButtAddLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddLicense.Click
        DataGridLicenses.Enabled = True
        DataGridLicenses.Rows.Add()
        ButtAddLicense.Enabled = False
        ButtDelLicense.Enabled = False
        ButtEditLicense.Enabled = False
        ButtSave.Visible = True
        ButtCancel.Visible = True
        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicenses.ReadOnly = False
    End Sub

    Private Sub ButtEditLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEditLicense.Click
        DataGridLicenses.Enabled = True
        ButtAddLicense.Enabled = False
        ButtDelLicense.Enabled = False
        ButtEditLicense.Enabled = False
        ButtSave.Visible = True
        ButtCancel.Visible = True
        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicenses.ReadOnly = False
    End Sub

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        ' Add stays enabled only while fewer than two rows exist, since the grid's rows are saved
        ' into just the two fields note1 and note2.
        If DataGridLicenses.Rows.Count < 2 Then ButtAddLicense.Enabled = True Else ButtAddLicense.Enabled = False
        If DataGridLicenses.Rows.Count > 0 Then
            ButtDelLicense.Enabled = True
            ButtEditLicense.Enabled = True
        End If
        ButtSave.Visible = False
        ButtCancel.Visible = False
        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicenses.ReadOnly = True
        ' Reloading from the database throws away any unsaved cell edits or added row.
        ReadMyLicense()
    End Sub
    Private Sub ButtSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSave.Click
        SaveLicences()
    End Sub

    Private Sub SaveLicences()
        Dim note1, note2 As String
        note1 = ""
        note2 = ""
        If DataGridLicenses.Rows.Count > 0 Then
            Dim i As Int32
            Dim Check As Int32
            Dim Ch As Int32
            Dim LicNumber As String

            Dim LicDate As DateTime
            Dim ss1, ss2 As String
            ' This pass only checks columns 2 and 3 as dd.mm.yyyy dates under de-DE rules; the
            ' parsed values are discarded. Any failure leaves the sub before the database is
            ' touched, so nothing is saved.
            For i = 0 To DataGridLicenses.Rows.Count - 1
                ss1 = DataGridLicenses.Rows(i).Cells(2).Value.ToString
                ss2 = DataGridLicenses.Rows(i).Cells(3).Value.ToString
                Try
                    LicDate = DateTime.Parse(ss1, New CultureInfo("de-DE", False))
                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & ss1 & vbCrLf & "Формат: дд.мм.гггг")
                    Exit Sub
                End Try
                Try
                    LicDate = DateTime.Parse(ss2, New CultureInfo("de-DE", False))
                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & ss2 & vbCrLf & "Формат: дд.мм.гггг")
                    Exit Sub
                End Try
            Next
            ' Check counts cells within the current row, so the first cell is taken without a
            ' leading '@'. LicNumber counts rows, so row 0 goes to note1 and each later row goes
            ' to note2.
            Check = 0
            LicNumber = 0
            ' Example: row 0 with cells A, 7, d1, d2 gives note1 = "A@7@d1@d2". A later row starts
            ' again at Check = 0 and overwrites note2, so note2 holds only the last row.
            For i = 0 To DataGridLicenses.Rows.Count - 1
                For Ch = 0 To DataGridLicenses.Columns.Count - 1
                    If LicNumber = 0 Then
                        If Check = 0 Then
                            note1 = DataGridLicenses.Rows(i).Cells(Ch).Value.ToString
                        Else
                            note1 = note1 + "@" + DataGridLicenses.Rows(i).Cells(Ch).Value.ToString
                        End If
                        Check = Check + 1
                    Else
                        If Check = 0 Then
                            note2 = DataGridLicenses.Rows(i).Cells(Ch).Value.ToString
                        Else
                            note2 = note2 + "@" + DataGridLicenses.Rows(i).Cells(Ch).Value.ToString
                        End If
                        Check = Check + 1
                    End If
                Next
                LicNumber = LicNumber + 1
                Check = 0
            Next
        End If
        ' Single quotes are doubled so the text stays inside the SQL string literal. With no rows left both notes are cleared.
        JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("update registration set note1='" & note1.ToString.Replace("'", "''") & "',note2='" & note2.ToString.Replace("'", "''") & "' where code like '999'")
        ' Save ends the session the same way Cancel does, but it keeps the grid as it now stands
        ' instead of reloading it.
        If DataGridLicenses.Rows.Count < 2 Then ButtAddLicense.Enabled = True Else ButtAddLicense.Enabled = False
        If DataGridLicenses.Rows.Count > 0 Then
            ButtDelLicense.Enabled = True
            ButtEditLicense.Enabled = True
        End If
        ButtSave.Visible = False
        ButtCancel.Visible = False
        ButtOK.Focus()
        DataGridLicenses.Select()

        DataGridLicenses.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicenses.ReadOnly = True

    End Sub



    ''' <summary>
    ''' Needs a selected row, which full-row selection gives. After removal the licences are saved
    ''' at once, so both notes are rewritten from the remaining rows.
    ''' </summary>
    Private Sub ButtDelLicense_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDelLicense.Click
        Dim MesResult As DialogResult
        MesResult = MessageBox.Show("​Желаете удалить следующую лицензию: серия:" + DataGridLicenses.SelectedRows(0).Cells(0).Value.ToString + " номер:" + DataGridLicenses.SelectedRows(0).Cells(1).Value.ToString + " ?", "Внимание!", MessageBoxButtons.YesNo)
        If (MesResult = DialogResult.Yes) Then
            DataGridLicenses.Rows.Remove(DataGridLicenses.SelectedRows(0))
            SaveLicences()
        End If

    End Sub

    Private Sub ButtAddLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddLicenseSupplier.Click
        ComboPartners.Visible = True
        ' Fills ComboPartners with partners whose id is above 1. The combo value is the partner
        ' id, which ButtAddSupplierToTable copies into column 7.
        ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select company,id from partners where id>1 order by company ")
        ComboPartners.DataSource = ds.Tables(0)
        ComboPartners.DisplayMember = "company"
        ComboPartners.ValueMember = "id"

        ButtAddSupplierToTable.Visible = True
        ButtAddLicenseSupplier.Enabled = False
        ButtEditLicenseSupplier.Enabled = False
        ButtDelLicenseSupplier.Enabled = False
        ButtSaveSupplier.Visible = True
        ButtCancelSupplier.Visible = True
        ButtAddLicenseSupplier.Visible = True

    End Sub

    Private Sub ButtEditLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtEditLicenseSupplier.Click
        ' Marks an edit session so that Cancel reloads the grid from the database rather than
        ' removing a row.
        WorkWithPartner = "edit"
        ButtSaveSupplier.Visible = True
        ButtCancelSupplier.Visible = True
        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicensesSuppliers.ReadOnly = False
    End Sub

    Private Sub ButtDelLicenseSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtDelLicenseSupplier.Click

    End Sub

    Private Sub ButtSaveSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtSaveSupplier.Click
        Dim i As Int32
        Dim SeriesNumberDate As String
        SeriesNumberDate = ""
        Dim LicDate As DateTime
        Dim ss1, ss2 As String

        ' Each row is written straight to the database as it is checked. A bad date stops the
        ' loop, and rows before it stay saved.
        For i = 0 To DataGridLicensesSuppliers.Rows.Count - 1


            ss1 = DataGridLicensesSuppliers.Rows(i).Cells(2).Value.ToString
            ss2 = DataGridLicensesSuppliers.Rows(i).Cells(3).Value.ToString
            ' Rows with 1 in column 10 skip the date check; all other rows must have valid dates
            ' in columns 2 and 3.
            If DataGridLicensesSuppliers.Rows(i).Cells(10).Value = 1 Then

            Else
                Try
                    LicDate = DateTime.Parse(ss1, New CultureInfo("de-DE", False))
                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & ss1 & vbCrLf & "Формат: дд.MM.гггг")
                    Exit Sub
                End Try
                Try
                    LicDate = DateTime.Parse(ss2, New CultureInfo("de-DE", False))


                Catch ex As Exception
                    MsgBox("В поле 'Дата' введены недействительные данные: " & ss2 & vbCrLf & "Формат: дд.MM.гггг")
                    Exit Sub
                End Try
            End If
            ' Columns 0 to 5 and column 10 are joined with '@'. Columns 6 and 7 are left out
            ' because they hold the partner name and id.
            SeriesNumberDate = DataGridLicensesSuppliers.Rows(i).Cells(0).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(1).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(2).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(3).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(4).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(5).Value.ToString + "@" + DataGridLicensesSuppliers.Rows(i).Cells(10).Value.ToString

            ' The id in column 7 is parsed as an integer under the invariant culture, so only
            ' digits reach the SQL text; text that is not a number throws here.
            Dim PartnerId As Long = Long.Parse(DataGridLicensesSuppliers.Rows(i).Cells(7).Value.ToString.Trim, NumberStyles.Integer, CultureInfo.InvariantCulture)
            JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("update partners set bankvatname='" & SeriesNumberDate.ToString.Replace("'", "''") & "' where id=" + PartnerId.ToString(CultureInfo.InvariantCulture) + "")
        Next
        WorkWithPartner = ""
        ' Reloading shows what was saved, and the grid returns to its read-only state.
        ReadPartnersLicenses()
        ComboPartners.Visible = False
        ButtAddSupplierToTable.Visible = False
        ButtSaveSupplier.Visible = False
        ButtCancelSupplier.Visible = False
        ButtAddLicenseSupplier.Enabled = True
        If DataGridLicensesSuppliers.Rows.Count > 0 Then
            ButtDelLicenseSupplier.Enabled = True
            ButtEditLicenseSupplier.Enabled = True
        End If

    End Sub

    Private Sub ButtCancelSupplier_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancelSupplier.Click
        ' In an add session the appended row is always the last one, so only that row is removed.
        If WorkWithPartner = "add" Then
            If DataGridLicensesSuppliers.Rows.Count > 0 Then
                DataGridLicensesSuppliers.Rows.Remove(DataGridLicensesSuppliers.Rows(DataGridLicensesSuppliers.Rows.Count - 1))

            End If
        End If
        ' An edit session reloads from the database to undo changed cells.
        If WorkWithPartner = "edit" Then
            ReadPartnersLicenses()
        End If
        WorkWithPartner = ""

        ComboPartners.Visible = False
        ButtAddSupplierToTable.Visible = False
        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridLicensesSuppliers.ReadOnly = True
        ButtAddLicenseSupplier.Enabled = True
        If DataGridLicensesSuppliers.Rows.Count > 0 Then
            ButtDelLicenseSupplier.Enabled = True
            ButtEditLicenseSupplier.Enabled = True
        End If
        ButtSaveSupplier.Visible = False
        ButtCancelSupplier.Visible = False
    End Sub

    Private Sub ButtAddSupplierToTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtAddSupplierToTable.Click
        Dim i As Int32
        ' Rejects a partner already in the grid by comparing the combo value with the id in column
        ' 7 of each row.
        For i = 0 To DataGridLicensesSuppliers.Rows.Count - 1
            If ComboPartners.SelectedValue = DataGridLicensesSuppliers.Rows(i).Cells(7).Value Then
                MsgBox("У выбранного партнера уже введена лицензия!", MsgBoxStyle.Information, "Внимание")
                Exit Sub
            End If
        Next
        ' The licence cells start empty. Column 6 gets the partner name and column 7 its id, which
        ' the save step reads back; the producer flag (column 10) starts at 0, which the save step writes.
        DataGridLicensesSuppliers.Rows.Add("", "", "", "", "", "", ComboPartners.Text.ToString, ComboPartners.SelectedValue.ToString, "", "", 0)
        DataGridLicensesSuppliers.SelectionMode = DataGridViewSelectionMode.CellSelect
        DataGridLicensesSuppliers.ReadOnly = False
        WorkWithPartner = "add"
    End Sub

    Private Sub ButtRefreshLicenses_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtRefreshLicenses.Click
        ReadMyLicense()
    End Sub

    Private Sub ButtRefreshLicensesSuppliers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtRefreshLicensesSuppliers.Click
        ReadPartnersLicenses()
    End Sub

    ''' <summary>
    ''' The two boxes stay opposite. Setting the other box fires its handler, which sets this box to
    ''' the value it already has, so no further event is raised and the loop ends.
    ''' </summary>
    Private Sub CheckFirstDecl_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckFirstDecl.CheckedChanged
        If CheckFirstDecl.Checked Then
            CheckChange.Checked = False
            BoxCorrectionNumber.Enabled = False
            ' The correction number is cleared only when switching to a first declaration; it is
            ' kept when the box is just disabled.
            BoxCorrectionNumber.Text = ""
        Else
            CheckChange.Checked = True
            BoxCorrectionNumber.Enabled = True
        End If
    End Sub

    Private Sub CheckChange_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckChange.CheckedChanged
        ' This mirrors CheckFirstDecl_CheckedChanged: choosing a correction clears the
        ' first-declaration box and enables the number field.
        If CheckChange.Checked Then
            CheckFirstDecl.Checked = False
            BoxCorrectionNumber.Enabled = True
        Else
            CheckFirstDecl.Checked = True
            BoxCorrectionNumber.Enabled = False
        End If
    End Sub

End Class
