' Stand-in for the Windows COM object WScript.Shell (CreateObject in
' GlobalRoutines.ShortcutsAndForm.vb): CreateShortcut, the only member the program calls. A
' shortcut's Save writes a small text file at the shortcut's path that records its fields; there
' are no .LNK files here.

<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class Aux_WScript_Shell

    Public Function CreateShortcut(PathLink As String) As Aux_WScript_Shortcut
        Return New Aux_WScript_Shortcut(PathLink)
    End Function

End Class

Public Class Aux_WScript_Shortcut

    Public ReadOnly Property FullName As String
    Public Property TargetPath As String = ""
    Public Property Arguments As String = ""
    Public Property IconLocation As String = ""
    Public Property WindowStyle As Integer = 1

    Public Sub New(PathLink As String)
        FullName = PathLink
    End Sub

    Public Sub Save()
        System.IO.File.WriteAllText(FullName, "[Shortcut]" & vbCrLf &
            "TargetPath=" & TargetPath & vbCrLf &
            "Arguments=" & Arguments & vbCrLf &
            "IconLocation=" & IconLocation & vbCrLf &
            "WindowStyle=" & WindowStyle & vbCrLf)
    End Sub

End Class
