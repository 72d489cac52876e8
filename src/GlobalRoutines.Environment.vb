' Initialize_Environment sets the module's shared global state once at startup: product and mail
' constants, language strings, registry and folder paths for the OS architecture, the home, temp
' and cache folders, domain and BIOS serial identifiers, log and license file names, and the
' function requested on the command line. The order of steps matters because later values are
' built from earlier ones. The architecture branch picks the registry root used for the browser
' version. Capture_OS_Version must run before the home folder is chosen. The serial number must be
' known before the file names are built. At the end it writes into the main form's header and
' notification icon, so it has to run before those are shown.
Imports System.Management

Partial Module GlobalRoutines

#Region "Initialization Routines"

    ''' <summary>
    ''' Every global below is written here, so any code that reads them must run after this call.
    ''' </summary>
    Public Sub Initialize_Environment()
        ' Global Variables
        Legal_Corporation = "RalvaLio Inc"

        System_Name = "PCAutoUpdate"
        System_Version = "5.450.0.0"
        ' This is the name of the running executable without its folder or extension.
        Application_Name = IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        Process_Time_Stamp = Now
        Section_Time_Stamp = Now

        Central_Server = System_Name & ".com"
        Central_Home_Folder = "public_html/" & System_Name
        System_Web_Site = "http://www." & Central_Server

        ' Only Dev_Folder is used in this method, where it is compared with the executable's
        ' folder to turn on Development_Mode.
        Dev_Base_Folder = "C:\Users\Developer"
        Dev_RalvaLio_Folder = Dev_Base_Folder & "\OneDrive - RalvaLio\Documents\RalvaLio"
        Dev_Folder = Dev_RalvaLio_Folder & "\Development"
        Dev_Server_Replica_Folder = Dev_RalvaLio_Folder & "\" & System_Name & "\ServerReplica"

        Support_Phone = "+1 (555) 010-0199"

        Default_Endpoint_Protection_Package = "Microsoft Security Client"
        ' Each setting holds two DNS server addresses separated by a semicolon.
        OpenDNS_General = "208.67.220.220;208.67.222.222"
        OpenDNS_Block_Adult = "208.67.222.123;208.67.220.123"

        Transfer_Block = 4096

        Contact_Email = "Support@Company.example"
        Central_EMail_Server = "smtp.office365.com"
        Central_EMail_Server_Port = 587
        Central_EMail_Account = "Mailer@Company.example"
        Central_EMail_Account_PWD = "<EMAIL_ACCOUNT_PASSWORD>"

        ' Language Strings
        Language_Strings = Prepare_Language_Environment()

        ' System Session Variables Environment

        Computer_Name = UCase(Environment.ExpandEnvironmentVariables("%ComputerName%")) ' Computer Name
        User_Name = Environment.ExpandEnvironmentVariables("%UserName%") ' Current User Name
        OS_Folder = Environment.ExpandEnvironmentVariables("%WinDir%") ' Windows Folder
        ' PROCESSOR_ARCHITECTURE describes the current process, so a 32-bit build running on
        ' 64-bit Windows sees "x86" and takes the 32-bit branch below.
        OS_Architecture = Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%") ' Operating System bits architecture

        ' Requested Operating System Folders by Architecture
        Dim objItem As Object
        Dim colItems As ManagementObjectCollection
        Dim objMngItem As Management.ManagementObject
        Dim objSearch As ManagementObjectSearcher
        Dim Reg_Key As String

        ' InStr returns a position, and any nonzero position counts as True. For example, "AMD64"
        ' has "64" at position 4, so this branch runs, while "x86" gives 0 and falls to Else.
        If InStr(OS_Architecture, "64") Then
            ' x64 System
            Registry_Software_32 = "SOFTWARE\Wow6432Node"
            Registry_Software_64 = "SOFTWARE"

            Registry_Uninstall_32 = Registry_Software_32 & "\Microsoft\Windows\CurrentVersion\Uninstall"
            Registry_Uninstall_64 = Registry_Software_64 & "\Microsoft\Windows\CurrentVersion\Uninstall"

            OS_System_Folder_32 = OS_Folder & "\SysWOW64"
            OS_System_Folder_64 = OS_Folder & "\System32"

            Reg_Key = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\ProgramFilesDir (x86)"
            Program_Files_32 = Registry_Read(Reg_Key)
            ' The 64-bit folder comes from the 32-bit one. For example, "C:\Program Files (x86)"
            ' becomes "C:\Program Files".
            Program_Files_64 = Replace(Program_Files_32, " (x86)", "")

            ' The Current values point at the native 64-bit locations.
            Program_Files_Current = Program_Files_64
            Registry_Uninstall_Current = Registry_Uninstall_64
            Registry_Software_Current = Registry_Software_64
            OS_System_Folder_Current = OS_System_Folder_64

            OS_Architecture_Sufix = "x64"
        Else
            ' x86 System
            OS_Architecture = "x86"
            Registry_Software_32 = "SOFTWARE"
            ' On a 32-bit system the 32 and 64 variants hold the same registry roots, folders and
            ' paths, so code that asks for either one still works.
            Registry_Software_64 = "SOFTWARE"

            Registry_Uninstall_32 = Registry_Software_32 & "\Microsoft\Windows\CurrentVersion\Uninstall"
            Registry_Uninstall_64 = Registry_Software_64 & "\Microsoft\Windows\CurrentVersion\Uninstall"

            OS_System_Folder_32 = OS_Folder & "\System32"
            OS_System_Folder_64 = OS_Folder & "\System32"

            Reg_Key = "HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\ProgramFilesDir"
            Program_Files_32 = Registry_Read(Reg_Key)
            Program_Files_64 = Registry_Read(Reg_Key)

            Program_Files_Current = Program_Files_32
            Registry_Uninstall_Current = Registry_Uninstall_32
            Registry_Software_Current = Registry_Software_32
            OS_System_Folder_Current = OS_System_Folder_32

            ' The suffix is empty here, so adding it to a name leaves the name unchanged.
            OS_Architecture_Sufix = ""
        End If

        OS_RegSvr32_Path = OS_System_Folder_Current & "\Regsvr32.EXE"

        ' Internet Explorer
        Reg_Key = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Internet Explorer\Version"
        ' The registry root chosen above decides which view of the key is read.
        IE_Version = Trim(Registry_Read(Reg_Key))

        ' RoboCopy (Microsoft Copy and Syncronization Utility)
        If File_Exists(OS_System_Folder_Current & "\RoboCopy.EXE") Then
            ' This is set only when the system copy exists. Otherwise the path is filled in later,
            ' once Home_Folder is known.
            RoboCopy_Path = OS_System_Folder_Current & "\RoboCopy.EXE"
        End If

        ' Session and Home Folder
        Background_Session = (UCase(User_Name) = UCase(Computer_Name & "$"))

        ' Operating System Version Features Collection
        Capture_OS_Version()

        ' Every entry is added with a semicolon in front, so the list starts with a separator.
        ' Fixed C: paths sit next to the same folders resolved from environment variables and
        ' special folders, so one folder can appear more than once.
        Protected_Paths_List = ""
        Protected_Paths_List = Protected_Paths_List & ";C:"
        Protected_Paths_List = Protected_Paths_List & ";C:\Windows"
        Protected_Paths_List = Protected_Paths_List & ";C:\Users"
        Protected_Paths_List = Protected_Paths_List & ";C:\Program Files"
        Protected_Paths_List = Protected_Paths_List & ";C:\Program Files (x86)"
        Protected_Paths_List = Protected_Paths_List & ";C:\ProgramData"
        Protected_Paths_List = Protected_Paths_List & ";C:\Users"
        Protected_Paths_List = Protected_Paths_List & ";"
        Protected_Paths_List = Protected_Paths_List & ";" & OS_System_Folder_Current
        Protected_Paths_List = Protected_Paths_List & ";" & OS_Folder
        Protected_Paths_List = Protected_Paths_List & ";" & OS_Folder & "\Installer"
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("UserProfile")
        ' HomeDrive and HomePath go in as separate entries, for example "C:" and "\Users\name".
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%HomeDrive%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%HomePath%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%AllUsersProfile%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%ProgramFiles%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%ProgramFiles(X86)%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%ProgramW6432%")
        Protected_Paths_List = Protected_Paths_List & ";" & Environment.ExpandEnvironmentVariables("%Public%")
        Protected_Paths_List = Protected_Paths_List & ";"
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("Startup")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("CommonStartup")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("Desktop")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("CommonDesktop")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("LocalApplicationData")
        ' Adding "Low" turns the local application data folder into its sibling. For example,
        ' "...\AppData\Local" becomes "...\AppData\LocalLow".
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("LocalApplicationData") & "Low"
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("CommonApplicationData")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("ApplicationData")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("StartMenu")
        Protected_Paths_List = Protected_Paths_List & ";" & System_Folder_Path("CommonStartMenu")

        ' OS_Version_Number is filled by the Capture_OS_Version call above, so that call must stay
        ' before this comparison.
        If Is_Lower_Version(OS_Version_Number, "6.0") Then
            ' On Windows XP or lower system, some folders have different path. Very old system are not supported
            Home_Folder = Program_Files_32 & "\" & System_Name
        Else
            ' On version 6.0 and later, the home folder lives under the all-users application data
            ' folder, not under Program Files.
            Home_Folder = System_Folder_Path("CommonApplicationData") & "\" & System_Name
        End If

        ' The folder is created before RoboCopy_Path falls back to it and before the Folder_Exists
        ' check below.
        Create_Folder(Home_Folder)
        ' Without the system copy, RoboCopy is the one downloaded to the home folder.
        If Not File_Exists(OS_System_Folder_Current & "\RoboCopy.EXE") Then RoboCopy_Path = Home_Folder & "\RoboCopy.EXE"

        ' If the home folder could not be created, temporary files go to a subfolder named after
        ' the system inside the user's temp folder.
        If Folder_Exists(Home_Folder) Then
            Temp_Folder = Home_Folder & "\Temp"
        Else
            Temp_Folder = Environment.ExpandEnvironmentVariables("%Temp%")
            ' ExpandEnvironmentVariables returns an unknown variable as its literal text, so
            ' "%Temp%" here means the variable is not defined.
            If Temp_Folder = "%Temp%" Then
                Temp_Folder = "C:\Temp"
            End If
            Create_Folder(Temp_Folder)
            ' The parent folder is created first, then this subfolder, which is created by the
            ' common call below.
            Temp_Folder = Temp_Folder & "\" & System_Name
        End If

        Create_Folder(Temp_Folder)
        Create_Folder(Home_Folder & "\EmptyFolder")

        Media_Cache_Folder = Home_Folder & "\MediaCache"
        Create_Folder(Media_Cache_Folder)

        ' Domain Variables
        ' Active Directory Domain and Domain User

        ' Get Computer Domain Information
        Log_Message("Debug", "Finding Computer domain")
        ' This uses a late-bound WMI query. If several rows come back, the loop keeps the domain
        ' from the last one.
        For Each objItem In GetObject("WINMGMTS:\\.\Root\cimv2").ExecQuery("Select * from Win32_ComputerSystem")
            Computer_Domain = UCase(objItem.Domain)
        Next

        ' Get User Domain
        Log_Message("Debug", "Finding User domain")
        ' The user domain is tried from several sources in turn: the network's user domain, then
        ' the Winlogon alternate default domain in the registry, then the computer domain.
        User_Domain = Aux_Network.UserDomain
        If Is_Empty(User_Domain) Then
            Reg_Key = "HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\Windows NT\CurrentVersion\Winlogon\AltDefaultDomainName"
            User_Domain = Registry_Read(Reg_Key)
        End If
        ' A dotted domain name is shortened by First_Part, using the dot as separator.
        If InStr(User_Domain, ".") <> 0 Then
            User_Domain = First_Part(User_Domain, ".")
        End If
        If User_Domain = "" Then
            User_Domain = Computer_Domain
        End If

        ' Computer Serial Number
        objSearch = New ManagementObjectSearcher("Select * from Win32_BIOS where PrimaryBIOS = true")
        ' Get runs the query. If several BIOS rows match, the loop keeps the last serial number.
        colItems = objSearch.Get()
        Computer_Serial_Number = ""
        For Each objMngItem In colItems
            Computer_Serial_Number = objMngItem("SerialNumber")
        Next
        objSearch = Nothing
        objMngItem = Nothing
        colItems = Nothing
        ' A missing or empty serial becomes "NA", so the file names below always get a value.
        If Is_Empty(Computer_Serial_Number) Then
            Computer_Serial_Number = "NA"
        End If
        Computer_Serial_Number = UCase(Trim(Computer_Serial_Number))

        ' Local Computer needed files and objects
        History_Log = Home_Folder & "\" & "History_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        ' The log and license file names depend on both the computer name and the serial number,
        ' which are found above.
        Error_Log = Home_Folder & "\" & "Errors_" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LOG"
        License_File = Home_Folder & "\" & Computer_Identifier(Computer_Name, Computer_Serial_Number) & ".LF"

        ' Executing Commands Information
        Requested_Function = ""
        Generic_Arguments = ""

        ' Element 0 is the executable path, so the function name is element 1 and the generic
        ' arguments are element 2. The UBound checks keep short command lines from indexing past
        ' the end. For example, "app.exe install x" gives "INSTALL" and "X".
        Aux_Arguments = Environment.GetCommandLineArgs()
        If Not (UBound(Aux_Arguments) < 1) Then
            Requested_Function = UCase(Aux_Arguments(1))
        End If
        If Not (UBound(Aux_Arguments) < 2) Then
            Generic_Arguments = UCase(Aux_Arguments(2))
        End If

        ' With no function given, the start location decides what runs. From the home folder it
        ' runs MAIN. Under the development folder it runs MAIN with Development_Mode on. Anywhere
        ' else, with a license file present, it forces an update, clears the license and settings
        ' files and runs MAIN. Otherwise it runs INSTALL.
        If Requested_Function = "" Then

            ' Handle the execution from the Home Folder.
            ' Whenever it is executed from home folder, execute "Main" if it is
            ' requested without parameters or parameters does not specify function to be executed.
            If UCase(Home_Folder) <> UCase(Application.StartupPath) Then

                ' InStr returns 0 when the executable's folder, compared in upper case, does not
                ' contain the development folder path.
                If InStr(UCase(IO.Path.GetDirectoryName(Application.ExecutablePath)), UCase(Dev_Folder)) = 0 Then
                    If File_Exists(License_File) Then
                        ' The forced update runs while the license file still exists, before the
                        ' deletions below remove it.
                        Force_Auto_Update("Executing application from temporary location", True, True)
                        Delete_File(License_File)
                        Delete_File(Home_Folder & "\*.INI")
                        Delete_File(Home_Folder & "\*.LF")
                        Requested_Function = UCase("Main")
                    Else
                        Requested_Function = UCase("Install")
                    End If
                Else
                    Requested_Function = UCase("Main")
                    Development_Mode = True
                End If

            Else

                Requested_Function = UCase("Main")

            End If

        End If

        ' The result is stored once here for later checks of local administrator rights.
        Local_Admin_Rights = Is_Local_Administrator()

        ' Delete Error Log at start of every execution
        Delete_File(Error_Log)

        ' FTP Protocol Credentials
        Set_FTP_Credentials()

        ' Initialize Interfaces (Form Elements)
        ' Initialize Main Header
        My.Forms.FormMain.LabelSystemName.Text = System_Name
        ' My.Forms returns the form's default instance and creates it if needed, so the header is
        ' filled before the form is shown.
        My.Forms.FormMain.LabelSystemName.Visible = True
        My.Forms.FormMain.LabelCorporation.Text = Legal_Corporation
        My.Forms.FormMain.LabelCorporation.Visible = True
        My.Forms.FormMain.Header_Version.Text = System_Version
        My.Forms.FormMain.Header_Contact.Text = Contact_Email & " - " & System_Web_Site

        ' Initialize Notification Icon
        ' Set Component Text and Notification Icon
        Set_NotifyIcon_Text("", 0)

        On Error GoTo 0
    End Sub


#End Region

End Module
