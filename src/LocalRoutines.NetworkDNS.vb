' Logs the WMI network configuration of each adapter that is not a WAN Miniport, then applies a
' DNS policy taken from the licensing variables to every IP-enabled adapter.
' Review_Network_Configuration reads Win32_NetworkAdapterConfiguration, logs addresses, DNS and
' WINS, and reports whether the OpenDNS addresses appear among the DNS servers. Protect_DNS turns
' GlobalVariables.License_DNSProtection into either the word DHCP or a semicolon list and passes
' an array to Set_DNS, which writes it through WMI. Log_Indent "+" and "-" calls are paired in
' each routine so the log nesting stays balanced, and each public step ends by advancing the
' progress bar.
Imports System.Collections.Generic
Imports System.Management
Imports System.Net
Imports Microsoft.Win32

Partial Module LocalRoutines

  'Detect Internal IP
  '--------------------------------------------------------------------------------
  Sub Review_Network_Configuration()

    'Indent
    GlobalRoutines.Log_Separator()
    GlobalRoutines.Detail_Feedback(GlobalRoutines.Get_Text("Reviewing Network Configuration"))
    GlobalRoutines.Log_Indent("+")

    'Prepare query
    Dim WMI_Service = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & GlobalVariables.Computer_Name & "\root\cimv2")
    ' The query has no filter, so adapters without IP are listed too; their fields stay empty and
    ' are not printed.
    Dim Aux_Adapters = WMI_Service.ExecQuery("Select * From Win32_NetworkAdapterConfiguration")

    'Display configuration
    GlobalRoutines.Log_Message("Normal", "Adapters")
    GlobalRoutines.Log_Indent("+")
    For Each Aux_Adapter In Aux_Adapters
      ' The match is a case-insensitive substring test, so any description containing WAN Miniport
      ' is skipped.
      If InStr(UCase(Aux_Adapter.Description), UCase("WAN Miniport")) = 0 Then

        GlobalRoutines.Log_Message("Normal", "Adapter: " & Aux_Adapter.Description)
        GlobalRoutines.Log_Indent("+")

        'Review info
        Dim Aux_Enabled = ""
        ' Every field starts empty, so a value the Try block never reaches is left out of the log
        ' by the checks below.
        Dim Aux_IP = ""
        Dim Aux_Subnet = ""
        Dim Aux_Gateways = ""
        Dim Aux_DHCP = ""
        Dim Aux_DNS = ""
        Dim Aux_WINS = ""
        Dim Aux_OpenDNS_General = ""
        Dim Aux_OpenDNS_BlockAdult = ""

        ' The empty Catch stops a failure on one adapter from ending the loop, and the fields
        ' already read are still logged.
        Try

          'Basic info
          Aux_Enabled = Aux_Adapter.IPEnabled
          Aux_IP = GlobalRoutines.Clean_List(Join(Aux_Adapter.IPAddress, ";"), ";")
          Aux_Subnet = GlobalRoutines.Clean_List(Join(Aux_Adapter.IPSubnet, ";"), ";")
          Aux_Gateways = GlobalRoutines.Clean_List(Join(Aux_Adapter.DefaultIPGateway, ";"), ";")
          Aux_DHCP = Aux_Adapter.DHCPEnabled & " - " & Aux_Adapter.DHCPServer

          'DNS info
          Aux_DNS = GlobalRoutines.Clean_List(Join(Aux_Adapter.DNSServerSearchOrder, ";"), ";")
          Aux_WINS = GlobalRoutines.Clean_List(Aux_Adapter.WINSPrimaryServer & ";" & Aux_Adapter.WINSSecondaryServer, ";")

          'OpenDNS info
          Aux_OpenDNS_General = InStr(UCase(Aux_DNS), UCase(GlobalVariables.OpenDNS_General)) <> 0
          Aux_OpenDNS_BlockAdult = InStr(UCase(Aux_DNS), UCase(GlobalVariables.OpenDNS_Block_Adult)) <> 0

        Catch
        End Try

        'Display info
        GlobalRoutines.Log_Message("Normal", "Enabled: " & Aux_Enabled)
        If Aux_IP <> "" Then GlobalRoutines.Log_Message("Normal", "IP Address: " & Aux_IP)
        If Aux_Subnet <> "" Then GlobalRoutines.Log_Message("Normal", "Subnet: " & Aux_Subnet)
        If Aux_Gateways <> "" Then GlobalRoutines.Log_Message("Normal", "Gateway: " & Aux_Gateways)
        If Aux_DHCP <> "" Then GlobalRoutines.Log_Message("Normal", "DHCP Enabled: " & Aux_DHCP)
        If Aux_DNS <> "" Then GlobalRoutines.Log_Message("Normal", "DNS: " & Aux_DNS)
        If Aux_WINS <> "" Then GlobalRoutines.Log_Message("Normal", "WINS: " & Aux_WINS)
        ' The OpenDNS flags are only logged for adapters that have an IP address.
        If Aux_IP <> "" Then
          GlobalRoutines.Log_Message("Normal", "OpenDNSGeneral: " & Aux_OpenDNS_General)
          GlobalRoutines.Log_Message("Normal", "OpenDNSBlockAdult: " & Aux_OpenDNS_BlockAdult)
        End If

        'Completed
        GlobalRoutines.Log_Indent("-")

      End If
    Next
    GlobalRoutines.Log_Indent("-")

    'Retrieve geo localation data
    GlobalRoutines.Get_Geo_Location_Data()

    'Increase progress bar
    GlobalRoutines.Advance_ProgressBar(5)

    'Close Log entry
    GlobalRoutines.Log_Indent("-")

  End Sub

  'Protect DNS
  '--------------------------------------------------------------------------------
  Sub Protect_DNS()

    'Prepare
    GlobalRoutines.Log_Separator()
    ' This logs the stated setting before the laptop and server overrides below change it.
    GlobalRoutines.Detail_Feedback("Protect_DNS: " & GlobalVariables.License_DNSProtection)
    GlobalRoutines.Log_Indent("+")

    'Process only if appliable
    If GlobalVariables.Is_Licensed = True Then

      'Check parameters
      'Adjust to DHCP on laptops
      If GlobalRoutines.Is_Laptop() Then
        GlobalVariables.License_DNSProtection = "DHCP"
        GlobalRoutines.Log_Message("Normal", "Adjusted to DHCP on laptops")
      End If
      'Adjust to None on servers
      If GlobalRoutines.Is_Server() Then
        GlobalVariables.License_DNSProtection = "None"
        GlobalRoutines.Log_Message("Normal", "Adjusted to None on Servers")
      End If

      'Prepare configuration
      Dim Stated_Config As Object = GlobalVariables.License_DNSProtection
      ' The comments mark None and an empty setting as leaving DNS unchanged, and both map to this
      ' NotFound value.
      Dim Resulting_Config = "NotFound"
      If GlobalRoutines.Is_On_List(Stated_Config, "DHCP", "Match") Then
        Resulting_Config = "DHCP"
      ElseIf GlobalRoutines.Is_On_List(Stated_Config, "None", "Match") Then
        Resulting_Config = "NotFound" 'Intentional. Leaving unchanged
      ElseIf UCase(Stated_Config) = UCase("BlockAdult") Then
        Resulting_Config = GlobalVariables.OpenDNS_Block_Adult
      ElseIf UCase(Stated_Config) = UCase("General") Then
        Resulting_Config = GlobalVariables.OpenDNS_General
      ElseIf Stated_Config <> "" Then
        'Set DNS
        Resulting_Config = Stated_Config
        Resulting_Config = Replace(Resulting_Config, "General", GlobalVariables.OpenDNS_General)
        Resulting_Config = Replace(Resulting_Config, "BlockAdult", GlobalVariables.OpenDNS_Block_Adult)
      ElseIf Stated_Config = "" Then
        'Empty configuration
        Resulting_Config = "NotFound" 'Intentional. Leaving unchanged
      Else
        GlobalRoutines.Log_Error_Message("Incorrect DNS protection sintax: " & Stated_Config, 0, 0)
      End If

      'Process order
      GlobalRoutines.Log_Message("Normal", "Resulting set of DNS servers: " & Resulting_Config)
      If (Not GlobalRoutines.Is_Empty(Resulting_Config)) Then
        If Resulting_Config = "DHCP" Then
          ' This makes a two-element array of Nothing, which Set_DNS joins to ";" and treats as
          ' the DHCP case.
          Dim Aux_DNS_List(1) 'dynamic list
          Set_DNS(Aux_DNS_List)
        Else
          'Split
          Dim Aux_DNS_List(GlobalRoutines.Split_List(Resulting_Config, ";").GetUpperBound(0)) 'dynamic list
          Dim i = 0
          For Each Aux_DNS In Split(Resulting_Config, ";")
            Aux_DNS_List(i) = Aux_DNS
            i = i + 1
          Next
          Set_DNS(Aux_DNS_List)
        End If
      End If

    Else
      GlobalRoutines.Log_Message("Normal", "Not licensed. Skipping process")
    End If

    'Increase progress bar
    GlobalRoutines.Advance_ProgressBar(1)

    'Close log entry
    GlobalRoutines.Log_Indent("-")

  End Sub

  'Set DNS
  '--------------------------------------------------------------------------------
  Sub Set_DNS(ByVal Aux_DNS_Array As Array)

    'Prepare
    GlobalRoutines.Log_Message("Normal", "Adjusting DNS")
    GlobalRoutines.Log_Indent("+")

    'Split list 
    Dim Aux_DNS_List(Aux_DNS_Array.GetUpperBound(0)) As Object 'Dynamic array
    ' From here on, the caller's array is the list that is joined and written.
    Aux_DNS_List = Aux_DNS_Array
    Dim New_DNS_Servers = Join(Aux_DNS_List, ";")

    'Prepare query
    Dim WMI_Service = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & GlobalVariables.Computer_Name & "\root\cimv2")
    ' Only adapters with IP enabled are changed.
    Dim Aux_Adapters = WMI_Service.ExecQuery("Select * From Win32_NetworkAdapterConfiguration Where IPEnabled = True")

    'Adjust DNS
    For Each Aux_Adapter In Aux_Adapters

      'Collect data
      GlobalRoutines.Log_Message("Normal", "Adapter: " & Aux_Adapter.Description)
      GlobalRoutines.Log_Indent("+")
      Dim Aux_DNS = ""

      Try

        'Current configuration
        If IsArray(Aux_Adapter.DNSServerSearchOrder) Then Aux_DNS = Join(Aux_Adapter.DNSServerSearchOrder, ";")

        'Process
        If Not GlobalRoutines.Is_On_List(Aux_DNS, New_DNS_Servers, "Match") Then
          GlobalRoutines.Add_History_Log("Normal", "Adjusting DNS : " & Aux_DNS & " - " & New_DNS_Servers)
          ' Calling with no argument clears the static DNS list, so the adapter goes back to
          ' DHCP-supplied servers before any new list is set.
          Aux_Adapter.SetDNSServerSearchOrder()
          ' A ";" value is the DHCP case, so the adapter stays on the DHCP-supplied servers after
          ' the clear above.
          If New_DNS_Servers <> ";" Then
            Aux_Adapter.SetDNSServerSearchOrder(Aux_DNS_List)
          Else
            GlobalRoutines.Log_Message("Normal", "New DNS empty. Skipping process: " & New_DNS_Servers)
          End If
        Else
          GlobalRoutines.Log_Message("Normal", "Not required. Skipping process: " & Aux_DNS & " - " & New_DNS_Servers)
        End If

      Catch
        ' A failure on one adapter is logged, and the loop moves on to the next one.
        GlobalRoutines.Log_Message("Normal", "Found issue when updating DNS. Skipping process: " & Aux_DNS & " - " & New_DNS_Servers)
      End Try

      'Done
      GlobalRoutines.Log_Indent("-")

    Next

    'Done
    GlobalRoutines.Log_Indent("-")

  End Sub

End Module
