''' <summary>
''' On load, runs a script through a hidden CScript.exe process, then closes the form when that
''' process exits, so the form stays open as long as the script runs.
''' </summary>
Public Class Form2

    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim p As New System.Diagnostics.Process
        p.StartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Hidden
        p.StartInfo.FileName = "CScript.exe"
        p.StartInfo.Arguments = "WORDZIP.VBS Excel_Xlsx\excel_xlsx.zip Excel_Xlsx\xl Excel_Xlsx\_rels Excel_Xlsx\docProps Excel_Xlsx\[Content_Types].xml"""

        ' Exited is raised off the UI thread, and this marshals p_Exited, which calls Close, onto
        ' the form's thread.
        p.SynchronizingObject = Me
        '   EventHandlerデリゲートの作成
        AddHandler p.Exited, New System.EventHandler(AddressOf p_Exited)
        '   EventArgsを受け取るようにする
        p.EnableRaisingEvents = True
        '   起動
        p.Start()

    End Sub

    Private Sub p_Exited(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim p As System.Diagnostics.Process = DirectCast(sender, System.Diagnostics.Process)
        ' Detaches the handler before Dispose so the form no longer holds the process.
        RemoveHandler p.Exited, AddressOf p_Exited
        p.Dispose()
        Close()
    End Sub

End Class
