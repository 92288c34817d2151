' Holds the main window's state: the grid columns, label, timer and text box declared for the
' designer, plus the datasets, company details, period strings and address parts that the form's
' other code reads and fills. The constructor runs InitializeComponent first. Dispose releases the
' designer's component container before the base form tears down. Most fields are public, so code
' outside the form can set or read them; WorkWithPartner and WorkWithObject are private to the
' class.
Imports Database
Imports DeviceServer
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports System.Environment

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The WithEvents fields below stay Nothing until something assigns them, so any setup that
    ''' touches them belongs after this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base form dispose even if releasing the component container throws.
        Try
            ' The container is released only on an explicit Dispose, not during finalization, and
            ' only when one exists.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Address As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents KPPPP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents LabelInfo As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Supplyer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SupplierID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents INNN As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents KPPP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Producer As System.Windows.Forms.DataGridViewCheckBoxColumn

#Region "Declarations"
    Private Version As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
    ''' <summary>
    ''' Three separate datasets, each starting empty; filling one leaves the others untouched.
    ''' </summary>
    Private ds1 As New DataSet
    Private ds As New DataSet
    Private dsAlkProd As New DataSet
    Public ExportFolder As String
    Dim WorkWithPartner As String = ""
    Dim WorkWithObject As String = ""

    ''' <summary>
    ''' Company values start as empty strings rather than Nothing, so calls such as Trim or Length
    ''' on them don't fail before they are loaded.
    ''' </summary>
    Public Company As String = ""
    Public MOL As String = ""
    Public Accountant As String = ""
    Public Email As String = ""
    Public KPP As String = ""
    Public INN As String = ""
    Public Phone As String = ""

    Public DatabaseType As Integer

    ''' <summary>
    ''' godina starts at 0 and the date and period strings start empty until other code sets them.
    ''' </summary>
    Public godina As Integer = 0
    Public datata As String = ""
    Public PreviousDate As String = ""
    Public PreviuosPurchPeriod As String = ""
    Public PreviuosPurchPeriod1 As String = ""

    Public GlobalCounter As Integer = 15

    'Change Address
    Public CodeCountry As String = "643"
    ''' <summary>
    ''' These address parts start empty; only CodeCountry has a preset value.
    ''' </summary>
    Public PostCode As String = ""
    Public CodeRegion As String = ""
    Public Raion As String = ""
    Public City As String = ""
    Public NaselPunkt As String = ""
    Public Street As String = ""
    Public Indeks As String = ""
    Public Nomer As String = ""
    Public Korpus As String = ""
    Public Litera As String = ""
    Public Kvart As String = ""

#End Region
End Class
