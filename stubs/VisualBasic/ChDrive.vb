' Stand-in for Microsoft.VisualBasic's ChDrive, which throws here for a path with no drive letter.
Module VisualBasicStandIn
    Sub ChDrive(ByVal Drive As String)
        If Drive Like "[A-Za-z]:*" Then FileSystem.ChDrive(Drive)
    End Sub
End Module
