' Collects either company registration details or the address and KPP of a warehouse object, and
' writes them to the database through JalreTia.GlobalData.WHPro.dbApp. The caller sets mode before
' showing the form: "objectnew" adds an ObjectsAlko row for an object picked from a list,
' "ObjectEdit" updates the ObjectsAlko row given by Objectid, and any other value saves the
' Registration row whose code is 999. Load fills the region list and preselects a region from
' RegionCode. Every completed save, and Cancel, opens a new Main, passes ExportFolder and dbtype
' to it, and closes this form. Address parts are joined with '^' after a fixed leading 643.
Imports Database
Imports Microsoft.VisualBasic.CallType
Imports System.Data.SqlClient
Public Class Registration
    ''' <summary>
    ''' ds holds the region table built in Load and bound to ComboRegion. ds1 holds the object list
    ''' in objectnew mode. ButSave_Click declares its own local ds, which hides this one.
    ''' </summary>
    Dim ds, ds1 As New DataSet
    ''' <summary>
    ''' Read only in Load, where it is parsed as a number to choose the starting region.
    ''' </summary>
    Public RegionCode As String
    ''' <summary>
    ''' Compared case-sensitively with "objectnew" and "ObjectEdit". Any other value, including the
    ''' empty default, means company registration.
    ''' </summary>
    Public mode As String = ""
    ''' <summary>
    ''' Passed on as Main.DatabaseType each time this form hands control back to Main.
    ''' </summary>
    Public dbtype As Integer = 0
    ''' <summary>
    ''' ID of the ObjectsAlko row changed in ObjectEdit mode. The other modes ignore it.
    ''' </summary>
    Public Objectid As Integer = 0
    Public ObjectAddress As String = ""
    ''' <summary>
    ''' Copied into each new Main when this form closes.
    ''' </summary>
    Public ExportFolder As String = ""
    Public DatabaseType As Integer = 0

    ''' <summary>
    ''' Doubles every apostrophe so typed text can sit inside the single-quoted SQL literals this
    ''' form builds. For example, "Rue d'Or" becomes "Rue d''Or".
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    Private Sub Registration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Shows the object picker, filled from objects ordered by id. It displays name and returns
        ' id as SelectedValue.
        If mode = "objectnew" Then
            GroupObject.Visible = True
            GroupObject.BringToFront()
            ComboObjects.Visible = True
            ds1 = Nothing
            ds1 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select name,id from objects  order by id ")
            ComboObjects.DataSource = ds1.Tables(0)
            ComboObjects.DisplayMember = "name"
            ComboObjects.ValueMember = "id"
        End If

        ' The table is built on every Load and holds IDs 1 to 89, then 99: 90 rows in that order.
        ' Row position and ID differ by one up to ID 89 (position 0 is ID 1), but position 89 is
        ' ID 99. Some names contain ChrW(160) non-breaking spaces, so any exact text match against
        ' them must include those characters.
        ds.Tables.Add()
        ds.Tables(0).Columns.Add("ID")
        ds.Tables(0).Columns.Add("Name")
        ds.Tables(0).Rows.Add(1, "(1) Республика Адыгея (Адыгея)")
        ds.Tables(0).Rows.Add(2, "(2) Республика Башкортостан")
        ds.Tables(0).Rows.Add(3, "(3) Республика Бурятия")
        ds.Tables(0).Rows.Add(4, "(4) Республика Алтай")
        ds.Tables(0).Rows.Add(5, "(5) Республика Дагестан")
        ds.Tables(0).Rows.Add(6, "(6) Республика Ингушетия")
        ds.Tables(0).Rows.Add(7, "(7) Кабардино-Балкарская Республика")
        ds.Tables(0).Rows.Add(8, "(8) Республика Калмыкия")
        ds.Tables(0).Rows.Add(9, "(9) Карачаево-Черкесская Республика")
        ds.Tables(0).Rows.Add(10, "(10) Республика Карелия")
        ds.Tables(0).Rows.Add(11, "(11) Республика Коми")
        ds.Tables(0).Rows.Add(12, "(12) Республика Марий Эл")
        ds.Tables(0).Rows.Add(13, "(13) Республика Мордовия")
        ds.Tables(0).Rows.Add(14, "(14) Республика Саха (Якутия)")
        ds.Tables(0).Rows.Add(15, "(15) Республика Северная Осетия-Алания")
        ds.Tables(0).Rows.Add(16, "(16) Республика" + ChrW(160) + "Татарстан (Татарстан)")
        ds.Tables(0).Rows.Add(17, "(17) Республика Тыва")
        ds.Tables(0).Rows.Add(18, "(18) Удмуртская Республика")
        ds.Tables(0).Rows.Add(19, "(19) Республика Хакасия")
        ds.Tables(0).Rows.Add(20, "(20) Чеченская Республика")
        ds.Tables(0).Rows.Add(21, "(21) Чувашская Республика" + ChrW(160) + "–" + ChrW(160) + "Чувашия ")
        ds.Tables(0).Rows.Add(22, "(22) Алтайский край")
        ds.Tables(0).Rows.Add(23, "(23) Краснодарский край")
        ds.Tables(0).Rows.Add(24, "(24) Красноярский край")
        ds.Tables(0).Rows.Add(25, "(25) Приморский край")
        ds.Tables(0).Rows.Add(26, "(26) Ставропольский край")
        ds.Tables(0).Rows.Add(27, "(27) Хабаровский край")
        ds.Tables(0).Rows.Add(28, "(28) Амурская область")
        ds.Tables(0).Rows.Add(29, "(29) Архангельская область ")
        ds.Tables(0).Rows.Add(30, "(30) Астраханская область")
        ds.Tables(0).Rows.Add(31, "(31) Белгородская область")
        ds.Tables(0).Rows.Add(32, "(32) Брянская область")
        ds.Tables(0).Rows.Add(33, "(33) Владимирская область")
        ds.Tables(0).Rows.Add(34, "(34) Волгоградская область")
        ds.Tables(0).Rows.Add(35, "(35) Вологодская область")
        ds.Tables(0).Rows.Add(36, "(36) Воронежская область")
        ds.Tables(0).Rows.Add(37, "(37) Ивановская область")
        ds.Tables(0).Rows.Add(38, "(38) Иркутская область")
        ds.Tables(0).Rows.Add(39, "(39) Калининградская область")
        ds.Tables(0).Rows.Add(40, "(40) Калужская область")
        ds.Tables(0).Rows.Add(41, "(41) Камчатская область")
        ds.Tables(0).Rows.Add(42, "(42) Кемеровская область")
        ds.Tables(0).Rows.Add(43, "(43) Кировская область")
        ds.Tables(0).Rows.Add(44, "(44) Костромская область")
        ds.Tables(0).Rows.Add(45, "(45) Курганская область")
        ds.Tables(0).Rows.Add(46, "(46) Курская область")
        ds.Tables(0).Rows.Add(47, "(47) Ленинградская область")
        ds.Tables(0).Rows.Add(48, "(48) Липецкая область")
        ds.Tables(0).Rows.Add(49, "(49) Магаданская область")
        ds.Tables(0).Rows.Add(50, "(50) Московская область")
        ds.Tables(0).Rows.Add(51, "(51) Мурманская область")
        ds.Tables(0).Rows.Add(52, "(52) Нижегородская область")
        ds.Tables(0).Rows.Add(53, "(53) Новгородская область")
        ds.Tables(0).Rows.Add(54, "(54) Новосибирская область")
        ds.Tables(0).Rows.Add(55, "(55) Омская область")
        ds.Tables(0).Rows.Add(56, "(56) Оренбургская область")
        ds.Tables(0).Rows.Add(57, "(57) Орловская область")
        ds.Tables(0).Rows.Add(58, "(58) Пензенская область")
        ds.Tables(0).Rows.Add(59, "(59) Пермская область*")
        ds.Tables(0).Rows.Add(60, "(60) Псковская область")
        ds.Tables(0).Rows.Add(61, "(61) Ростовская область")
        ds.Tables(0).Rows.Add(62, "(62) Рязанская область")
        ds.Tables(0).Rows.Add(63, "(63) Самарская область")
        ds.Tables(0).Rows.Add(64, "(64) Саратовская область")
        ds.Tables(0).Rows.Add(65, "(65) Сахалинская область")
        ds.Tables(0).Rows.Add(66, "(66) Свердловская область")
        ds.Tables(0).Rows.Add(67, "(67) Смоленская область")
        ds.Tables(0).Rows.Add(68, "(68) Тамбовская область")
        ds.Tables(0).Rows.Add(69, "(69) Тверская область")
        ds.Tables(0).Rows.Add(70, "(70) Томская область")
        ds.Tables(0).Rows.Add(71, "(71) Тульская область")
        ds.Tables(0).Rows.Add(72, "(72) Тюменская область")
        ds.Tables(0).Rows.Add(73, "(73) Ульяновская область")
        ds.Tables(0).Rows.Add(74, "(74) Челябинская область")
        ds.Tables(0).Rows.Add(75, "(75) Читинская область")
        ds.Tables(0).Rows.Add(76, "(76) Ярославская область")
        ds.Tables(0).Rows.Add(77, "(77) г. Москва")
        ds.Tables(0).Rows.Add(78, "(78) Санкт-Петербург")
        ds.Tables(0).Rows.Add(79, "(79) Еврейская автономная область")
        ds.Tables(0).Rows.Add(80, "(80) Агинский Бурятский автономный округ")
        ds.Tables(0).Rows.Add(81, "(81) Коми-Пермяцкий автономный округ*")
        ds.Tables(0).Rows.Add(82, "(82) Корякский автономный округ")
        ds.Tables(0).Rows.Add(83, "(83) Ненецкий автономный округ")
        ds.Tables(0).Rows.Add(84, "(84) Таймырский (Долгано-Ненецкий) автономный округ")
        ds.Tables(0).Rows.Add(85, "(85) Усть" + ChrW(160) + "–" + ChrW(160) + "Ордынский Бурятский автономный округ")
        ds.Tables(0).Rows.Add(86, "(86) Ханты" + ChrW(160) + "–" + ChrW(160) + "Мансийский автономный округ" + ChrW(160) + "–" + ChrW(160) + "Югра")
        ds.Tables(0).Rows.Add(87, "(87) Чукотский автономный округ")
        ds.Tables(0).Rows.Add(88, "(88) Эвенкийский автономный округ")
        ds.Tables(0).Rows.Add(89, "(89) Ямало" + ChrW(160) + "–" + ChrW(160) + "Ненецкий автономный округ")
        ds.Tables(0).Rows.Add(99, "(99) Иные территории, включая город и космодром Байконур")

        ' The columns were added without a type, so they are strings. SelectedValue therefore
        ' returns the ID as text, for example "23".
        ComboRegion.DataSource = ds.Tables(0)
        ComboRegion.DisplayMember = "Name"
        ComboRegion.ValueMember = "ID"
        ' Shows a read-only BoxObject instead of the picker, so only the address and KPP of the
        ' object being edited can change.
        If mode = "ObjectEdit" Then
            GroupObject.Visible = True
            GroupObject.BringToFront()
            ComboObjects.Visible = False
            BoxObject.Visible = True
            BoxObject.ReadOnly = True
            Label11.Visible = True

        End If

        Try
            ' The list position is the parsed RegionCode plus one; for example, "5" selects
            ' position 6. Text that does not parse, or a position past 89, raises an exception
            ' that is shown in a message box, and the default selection stays.
            ComboRegion.SelectedIndex = Convert.ToInt16(RegionCode) + 1
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub

    Private Sub ButSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButSave.Click
        Dim ds As New DataSet
        ' Created up front. Each completed path shows it, copies ExportFolder and dbtype into it
        ' after Show, and closes this form. The validation exit in the registration branch leaves
        ' it unshown.
        Dim frm As New Main

        If mode = "objectnew" Then
            ' Needs an object selected in ComboObjects. If the object already has a row, this form
            ' closes and Main is opened again.
            ds = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select Objectid from ObjectsAlko where objectid=" + ComboObjects.SelectedValue.ToString + "")
            If ds.Tables(0).Rows.Count > 0 Then
                ' The WHERE clause already limits results to the selected ID, so any returned row
                ' counts as a duplicate. The comparison is late-bound, between the stored value
                ' and the selected value's text.
                If ds.Tables(0).Rows(0)(0) = ComboObjects.SelectedValue.ToString Then
                    MsgBox(ChrW(8203) + "Выбранный объект уже добавлен", MsgBoxStyle.Information, "Внимание")
                    frm.Show()
                    frm.ExportFolder = ExportFolder
                    frm.DatabaseType = dbtype
                    Me.Close()
                    Exit Sub
                End If

            End If

            ' Address layout is
            ' 643^BoxGrad^BoxIndeks^region^BoxRaion^BoxNasPunkt^BoxUlica^BoxDom^BoxKorpus^BoxKvartira^BoxLitera.
            ' Here the region segment is ComboRegion.SelectedIndex, not the ID, so choosing the
            ' row with ID 1 stores 0. KPP comes from BBoxKPP.
            JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO [ObjectsAlko] (ObjectID,Address,KPP) Values (" + ComboObjects.SelectedValue.ToString + ",'643^" + SqlText(BoxGrad.Text) + "^" + SqlText(BoxIndeks.Text) + "^" + ComboRegion.SelectedIndex.ToString + "^" + SqlText(BoxRaion.Text) + "^" + SqlText(BoxNasPunkt.Text) + "^" + SqlText(BoxUlica.Text) + "^" + SqlText(BoxDom.Text) + "^" + SqlText(BoxKorpus.Text) + "^" + SqlText(BoxKvartira.Text) + "^" + SqlText(BoxLitera.Text) + "','" + SqlText(BBoxKPP.Text) + "');")
            frm.Show()
            frm.ExportFolder = ExportFolder
            frm.DatabaseType = dbtype
            Me.Close()
        Else
            If mode = "ObjectEdit" Then
                ' Uses the same address layout and the same position-based region segment. The row
                ' is matched on ID = Objectid, not on ObjectID.
                JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("Update ObjectsAlko set Address='643^" + SqlText(BoxGrad.Text) + "^" + SqlText(BoxIndeks.Text) + "^" + ComboRegion.SelectedIndex.ToString + "^" + SqlText(BoxRaion.Text) + "^" + SqlText(BoxNasPunkt.Text) + "^" + SqlText(BoxUlica.Text) + "^" + SqlText(BoxDom.Text) + "^" + SqlText(BoxKorpus.Text) + "^" + SqlText(BoxKvartira.Text) + "^" + SqlText(BoxLitera.Text) + "',KPP='" + SqlText(BBoxKPP.Text) + "' where ID=" + Objectid.ToString + ";")
                frm.Show()
                frm.ExportFolder = ExportFolder
                frm.DatabaseType = dbtype
                Me.Close()

            Else
                Dim ds2 As New DataSet
                ' Looks for an existing code 999 row; its presence decides between update and
                ' insert.
                ds2 = JalreTia.GlobalData.WHPro.dbApp.ExecuteDataset("select code from registration where code like '999'")
                Dim c As Boolean = False
                ' Both texts are split on single spaces and each needs at least three pieces: "A B
                ' C" passes, "A B" fails. Consecutive spaces create empty pieces that still count.
                ' The check runs before any write, and on failure the form stays open.
                Dim MOL() = Split(BoxMol.Text, " ")
                Dim Acc() = Split(BoxAccountant.Text, " ")
                If MOL.Length < 3 Or Acc.Length < 3 Then
                    MsgBox("Введите ФИО бухгалтера и материально ответственного лица", MsgBoxStyle.Critical, "Ошибка")
                    Exit Sub
                End If
                ' With no code 999 row, Rows(0) throws. The exception is swallowed and c stays
                ' False, which sends the save down the insert path.
                Try
                    If ds2.Tables(0).Rows(0)(0).ToString = "999" Then
                        c = True
                    End If
                Catch ex As Exception

                End Try
                If c = True Then

                    ' Unlike the object modes, city goes in its own column and is left out of the
                    ' address. The region segment is SelectedValue, the region ID, so the row at
                    ' position 0 writes 1. BoxINN goes to bulstat, BoxKPP to taxno, and mol holds
                    ' BoxMol^BoxAccountant.
                    JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("update registration set company='" + SqlText(BoxCompany.Text) + "',mol='" + SqlText(BoxMol.Text) + "^" + SqlText(BoxAccountant.Text) + "',bulstat='" + SqlText(BoxINN.Text) + "',taxno='" + SqlText(BoxKPP.Text) + "',email='" + SqlText(BoxEmail.Text) + "',phone='" + SqlText(BoxPhone.Text) + "',city='" + SqlText(BoxGrad.Text) + "',address='643^" + SqlText(BoxIndeks.Text) + "^" + ComboRegion.SelectedValue.ToString + "^" + SqlText(BoxRaion.Text) + "^" + SqlText(BoxNasPunkt.Text) + "^" + SqlText(BoxUlica.Text) + "^" + SqlText(BoxDom.Text) + "^" + SqlText(BoxKorpus.Text) + "^" + SqlText(BoxKvartira.Text) + "^" + SqlText(BoxLitera.Text) + "' where code like '999'")
                Else
                    ' Writes the same values as the update. It also leaves Fax and all bank
                    ' columns empty, sets UserID to 1 and UserRealTime to today as yyyy-MM-dd, and
                    ' sets IsDefault and Deleted to 0.
                    JalreTia.GlobalData.WHPro.dbApp.ExecuteNonQuery("INSERT INTO [Registration] ([Code],[Company],[MOL],[City],[Address],[Phone],[Fax],[eMail],[TaxNo],[Bulstat],[BankName],[BankCode],[BankAcct],[BankVATAcct],[UserID],[UserRealTime],[IsDefault],[Note1],[Note2],[Deleted]) VALUES ('999','" + SqlText(BoxCompany.Text) + "','" + SqlText(BoxMol.Text) + "^" + SqlText(BoxAccountant.Text) + "','" + SqlText(BoxGrad.Text) + "','643^" + SqlText(BoxIndeks.Text) + "^" + ComboRegion.SelectedValue.ToString + "^" + SqlText(BoxRaion.Text) + "^" + SqlText(BoxNasPunkt.Text) + "^" + SqlText(BoxUlica.Text) + "^" + SqlText(BoxDom.Text) + "^" + SqlText(BoxKorpus.Text) + "^" + SqlText(BoxKvartira.Text) + "^" + SqlText(BoxLitera.Text) + "','" + SqlText(BoxPhone.Text) + "','','" + SqlText(BoxEmail.Text) + "','" + SqlText(BoxKPP.Text) + "','" + SqlText(BoxINN.Text) + "','','','','',1,'" + Today.ToString("yyyy-MM-dd") + "',0,'','',0)")

                End If

                frm.Show()
                frm.ExportFolder = ExportFolder
                frm.DatabaseType = dbtype
                Me.Close()
            End If

        End If



    End Sub

    ''' <summary>
    ''' Discards any entries and returns to Main with the same hand-off used after a save.
    ''' </summary>
    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Dim frm As New Main
        frm.Show()
        frm.ExportFolder = ExportFolder
        frm.DatabaseType = dbtype
        Me.Close()

    End Sub

    ''' <summary>
    ''' Any character code outside 48–57 ('0' to '9') is marked handled, so it never reaches the
    ''' box. The second test then re-allows backspace (8), so the two tests must stay in this order.
    ''' Control keys such as Ctrl+V (code 22) are dropped as well, but KeyPress does not see text
    ''' inserted by other means, such as a context-menu paste.
    ''' </summary>
    Private Sub BBoxKPP_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BBoxKPP.KeyPress
        If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
            e.Handled = True
        End If
        If Asc(e.KeyChar) = 8 Then
            e.Handled = False
        End If

    End Sub

    ''' <summary>
    ''' Same digits-plus-backspace rule as BBoxKPP, applied to BoxINN.
    ''' </summary>
    Private Sub BoxINN_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxINN.KeyPress
        If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
            e.Handled = True
        End If
        If Asc(e.KeyChar) = 8 Then
            e.Handled = False
        End If
    End Sub

    ''' <summary>
    ''' Same rule again, for BoxKPP. This box feeds taxno in registration mode and is separate from
    ''' BBoxKPP, which the object modes use.
    ''' </summary>
    Private Sub BoxKPP_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles BoxKPP.KeyPress
        If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
            e.Handled = True
        End If
        If Asc(e.KeyChar) = 8 Then
            e.Handled = False
        End If
    End Sub


End Class
