' Runs the program's startup sequence: creates the COM helpers for files, network and registry,
' logs the start, runs the requested work only when no other copy is running, then logs the end
' and closes the form and application.
Imports System.IO
Imports System.Management
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Cryptography
Imports PCAutoUpdate.GlobalVariables
Partial Module GlobalRoutines
    Public Sub System_Launch()
        '---------------------------------------------------------------------------------------------------------------------------
        'PURPOSE: Launches processing
        'ACCEPTS: N/A
        'RETURNS: N/A
        '---------------------------------------------------------------------------------------------------------------------------
        Aux_FSO = CreateObject("Scripting.FileSystemObject")
        Aux_Network = CreateObject("WScript.Network")
        ' Registry access goes through WMI's StdRegProv on the local machine, with impersonation
        ' so calls run under the caller's identity.
        Aux_Registry = GetObject("winmgmts:{impersonationLevel=impersonate}!\\.\root\default:StdRegProv")
        '
        '>>>>>   Logging to file if activated and starting time
        '
        Log_Message("Normal", "Process start")
        ' The matching "-" below runs whether or not the work ran, so log indentation stays
        ' balanced.
        Log_Indent("+")
        ' Work runs only if Running_Tasks reports at most one task with this executable's base
        ' name; a result of 2 skips the block but still logs and exits.
        If Running_Tasks(Path.GetFileNameWithoutExtension(Application.ExecutablePath)) <= 1 Then
            '
            '>>>>>   Variables initialization
            '
            Initialize_Environment()
            '
            '>>>>>   Launching the corresponding function
            '
            LocalRoutines.Process_Requested_Function()
            '
            '>>>>>   Process termination
            '
            Finalize_Process()
        End If
        '
        '>>>>>   Final tasks before program termination
        '
        Log_Indent("-")
        ' Set before FormMain.Close, so the flag is already true while the form closes.
        Closing_Application = True
        FormMain.Close()
        Application.Exit()
    End Sub

End Module
