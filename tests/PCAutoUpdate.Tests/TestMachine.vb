' Starts the program's environment once in the test process, as System_Launch does before it
' dispatches a function: the host objects, then Initialize_Environment, as the background
' session (UserName = ComputerName & "$"), so dialogs take their default answers. The tests run
' on the stand-in Windows machine (stubs/machine), as the program does. The main window's Load
' starts a whole run (System_Launch); here the window only shows, so its handler is detached.
Public Module TestMachine
    Private Initialized As Boolean = False

    Public Sub Prepare()
        If Not Initialized Then
            Dim Main_Window = PCAutoUpdate.My.MyProject.Forms.FormMain
            RemoveHandler Main_Window.Load, CType([Delegate].CreateDelegate(GetType(EventHandler), Main_Window, "MainForm_Load"), EventHandler)
            Environment.SetEnvironmentVariable("UserName", Environment.GetEnvironmentVariable("ComputerName") & "$")
            Aux_FSO = CreateObject("Scripting.FileSystemObject")
            Aux_Network = CreateObject("WScript.Network")
            Aux_Registry = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\default:StdRegProv")
            Initialize_Environment()
            Initialized = True
        End If
        ' Each test starts as the default function, Main, with an empty log.
        Process_Name = "Main"
        Current_Process_Log_Contents = ""
    End Sub
End Module
