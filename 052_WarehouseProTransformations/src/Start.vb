Imports JalreTia

''' <summary>
''' Start of WarehouseProTransformations.exe: connects to the warehouse database the way the host does
''' (GlobalData.WHProInit, through COMInstance), sets the language of Main from the UI culture and runs it.
''' </summary>
Module Start
    <STAThread()> _
    Sub Main()
        Application.EnableVisualStyles()
        GlobalData.COMInstance()
        If GlobalData.WHPro Is Nothing Then Exit Sub
        Dim frm As New Main
        Dim lang As String = Threading.Thread.CurrentThread.CurrentUICulture.Parent.ToString
        If lang = "bg" Or lang = "en" Or lang = "ru" Or lang = "ro" Then frm.Language = lang
        ' Operation ends the program with Application.Exit from its modal dialog. Under Mono that quit
        ' message only ends the dialog's loop, and the quit for the main loop is posted to the disposed
        ' Main, where it is lost; once Main is gone, the main loop is ended here.
        Dim context As New ApplicationContext(frm)
        AddHandler Application.Idle, Sub(sender As Object, e As EventArgs)
                                         If frm.IsDisposed AndAlso context.MainForm IsNot Nothing Then
                                             context.MainForm = Nothing
                                             Application.ExitThread()
                                         End If
                                     End Sub
        Application.Run(context)
    End Sub
End Module
