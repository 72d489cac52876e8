' Logs startup-task registry values and installed printers, each section indented under a heading
' and followed by a progress-bar advance of 5. Report_StartUp_Tasks_Aux reads the values under one
' registry key, logs each as "name: value" and passes that same text to Is_Newly_Detected under
' "Startup Tasks". Enumerate_Printers queries WMI on Computer_Name for Win32_Printer, logging each
' printer's name and device ID, with its properties at Debug level one indent deeper.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Management
Imports System.IO
Imports System.Web.HttpUtility
Imports System.Environment

Partial Module LocalRoutines

    Public Sub Report_StartUp_Tasks_Aux(ByVal Aux_Title, ByVal Aux_Tree, ByVal Aux_Key)

        Log_Message("Normal", Aux_Title)
        Log_Indent("+")

        ' The key path is Aux_Tree & "\" & Aux_Key, and each value is read by appending its name:
        ' tree T, key K and value V give T\K\V.
        For Each Aux_ValueName In Enumerate_Registry("Values", Aux_Tree & "\" & Aux_Key)
            Dim Aux_KeyPath As String = Aux_Tree & "\" & Aux_Key & "\" & Aux_ValueName
            Dim Aux_Value = Registry_Read_Silent(Aux_KeyPath)
            Log_Message("Normal", Aux_ValueName & ": " & Aux_Value)
            ' The same value name with different data gives a different first argument, since name
            ' and data are joined into one string.
            Is_Newly_Detected(Aux_ValueName & ": " & Aux_Value, Get_Text("New startup task detected") & ": " & Aux_ValueName & ": " & Aux_Value, "Startup Tasks", Aux_Value)
        Next

        ' Each call adds 5, so reporting three keys advances the bar by 15.
        Advance_ProgressBar(5)

        Log_Indent("-")

    End Sub

    Public Sub Enumerate_Printers()

        Log_Separator()
        Detail_Feedback(Get_Text("Enumerating Printers"))

        Log_Indent("+")

        ' Any failure in the WMI connection, the query or a property read leaves this block and
        ' stops listing the remaining printers. The progress bar and the final indent below still
        ' run, and the indent goes back to its level before the list.
        Dim Aux_Indent = Current_Log_Indent
        Try
            ' The moniker names the root\CIMV2 namespace on Computer_Name.
            Dim strComputer = "winmgmts:\\" & Computer_Name & "\root\CIMV2"
            Dim objWMIService = GetObject(strComputer)
            Dim colPrinters = objWMIService.ExecQuery("SELECT * FROM Win32_Printer")

            For Each objPrinter In colPrinters
                Log_Message("Normal", objPrinter.Name & " - " & objPrinter.DeviceID)
                Log_Indent("+")
                Log_Message("Debug", "Availability: " & objPrinter.Availability)
                Log_Message("Debug", "Description: " & objPrinter.Description)
                Log_Message("Debug", "Driver Name: " & objPrinter.DriverName)
                Log_Message("Debug", "Port Name: " & objPrinter.PortName)
                Log_Message("Debug", "Printer State: " & objPrinter.PrinterState)
                Log_Message("Debug", "Printer Status: " & objPrinter.PrinterStatus)
                Log_Message("Debug", "PrintJobDataType: " & objPrinter.PrintJobDataType)
                Log_Message("Debug", "Print Processor: " & objPrinter.PrintProcessor)
                Log_Message("Debug", "Spool Enabled: " & objPrinter.SpoolEnabled)
                Log_Message("Debug", "Separator File: " & objPrinter.SeparatorFile)
                Log_Message("Debug", "Queued: " & objPrinter.Queued)
                Log_Message("Debug", "Status: " & objPrinter.Status)
                Log_Message("Debug", "StatusInfo: " & objPrinter.StatusInfo)
                Log_Message("Debug", "Published: " & objPrinter.Published)
                Log_Message("Debug", "Shared: " & objPrinter.Shared)
                Log_Message("Debug", "ShareName: " & objPrinter.ShareName)
                Log_Message("Debug", "Direct: " & objPrinter.Direct)
                Log_Message("Debug", "Location: " & objPrinter.Location)
                Log_Message("Debug", "Priority: " & objPrinter.Priority)
                Log_Message("Debug", "Work Offline: " & objPrinter.WorkOffline)
                ' If a property read above throws, this outdent is skipped and the Catch restores
                ' Aux_Indent instead.
                Log_Indent("-")
            Next
        Catch
            Current_Log_Indent = Aux_Indent
        End Try

        Advance_ProgressBar(5)

        ' Pairs with the indent taken before the printer list.
        Log_Indent("-")


    End Sub

End Module
