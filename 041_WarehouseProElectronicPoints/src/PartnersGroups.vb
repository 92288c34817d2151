Imports System.Data.SqlClient
''' <summary>
''' Choice of the partners group for Form1 (which hides itself while this form is open): the groups of
''' PartnersGroups as a tree by their codes, read over the same connection as Form1 and Scripts. OK hands the
''' chosen group's code to Form1.PartnersGroupsCode and its name to BoxPartnersName; closing shows Form1 again.
''' </summary>
Public Class PartnersGroups
    Public Server As String = "", Login As String = "", Database As String = "", Password As String = ""
    Public Language As String
    Private strNoConnection As String = ""

    Private Sub PartnersGroups_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Translate()
        LoadPartnersGroups()
    End Sub

    Private Sub Translate()
        If Language = "bg" Then
            Me.Text = "Избор Група Партньори"
            ButtCancel.Text = "Отказ"
            strNoConnection = "Няма връзка със сървъра. Описание на грешката: "
        End If
        If Language = "ru" Then
            Me.Text = "Выбор группы Партнеров"
            ButtCancel.Text = "Отмена"
            strNoConnection = "Нет связи с сервером. Описание ошибки: "
        End If
        If Language = "en" Then
            Me.Text = "Choose Partners Groups"
            ButtCancel.Text = "Cancel"
            strNoConnection = "No connection to the server. Description of the error: "
        End If
        If Language = "ro" Then
            Me.Text = "Alegeti grupele de parteneri"
            ButtCancel.Text = "Refuz"
            strNoConnection = "Nu exista conexiune cu serverul. Descrierea erorii: "
        End If
    End Sub

    Private Sub LoadPartnersGroups()
        TreeView1.Nodes.Clear()
        Dim myConn As New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & Database & ";Persist Security Info=True;User ID=" & Login & ";Password=" & Password & ";Packet Size=4096;Workstation ID=Telbebex")
        Dim myCmd As SqlCommand = myConn.CreateCommand
        myCmd.CommandText = "SELECT Name,Code FROM PartnersGroups where code not like '-1' order by code"
        Try
            myConn.Open()
        Catch ex As Exception
            MsgBox(strNoConnection & ex.Message, MsgBoxStyle.Critical)
            Exit Sub
        End Try
        Dim myReader As SqlDataReader = myCmd.ExecuteReader
        ' Codes are hierarchical, three characters per level, and come sorted, so each group hangs under
        ' the group whose code is its own without the last three characters.
        While myReader.Read()
            Dim code As String = myReader.GetString(1)
            Dim parent() As TreeNode = TreeView1.Nodes.Find(code.Substring(0, Math.Max(code.Length - 3, 0)), True)
            If code.Length > 3 AndAlso parent.Length > 0 Then
                parent(0).Nodes.Add(code, myReader.GetString(0))
            Else
                TreeView1.Nodes.Add(code, myReader.GetString(0))
            End If
        End While
        myConn.Close()
    End Sub

    Private Sub ButtOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtOK.Click, TreeView1.DoubleClick
        If TreeView1.SelectedNode Is Nothing Then Exit Sub
        For Each f As Form In Application.OpenForms
            If TypeOf f Is Form1 Then
                CType(f, Form1).PartnersGroupsCode = TreeView1.SelectedNode.Name
                CType(f, Form1).BoxPartnersName.Text = TreeView1.SelectedNode.Text
            End If
        Next
        Me.Close()
    End Sub

    Private Sub ButtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtCancel.Click
        Me.Close()
    End Sub

    Private Sub PartnersGroups_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        For Each f As Form In Application.OpenForms
            If TypeOf f Is Form1 Then
                CType(f, Form1).LabelChoosePartner.Checked = False
                f.Show()
            End If
        Next
    End Sub
End Class
