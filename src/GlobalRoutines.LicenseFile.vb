' Builds an INI-style license request file from a long list of caller-supplied settings, writing
' it in three sections: [License], [Backup] and [Commands]. A few values come from module-level
' state rather than the arguments: the expiration, the DNS protection flag and the geo data
' appended to the auto comments. When the running process is not "Support", the finished file is
' uploaded to the "LicenseRequests" FTP target. After the upload, the local copy is encrypted if
' it sits in the home folder and deleted otherwise. The "Support" process only writes the file and
' logs.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32
Imports System.Management
Imports System.Security.Principal

Partial Module GlobalRoutines


#Region "Create_License_File"

    ''' <summary>
    ''' The parameters are untyped, so each is an Object. Only Aux_License_File (the output path)
    ''' and Aux_Auto_Comments are used outside the cleaning call. The caller's Aux_DNSProtection is
    ''' overwritten before it is written, so whatever the caller passes there never reaches the
    ''' file.
    ''' </summary>
    Public Sub Create_License_File(ByVal Aux_License_File, _
                                   ByVal Aux_Affiliate, _
                                   ByVal Aux_AdminGroup, _
                                   ByVal Aux_ComputerName, _
                                   ByVal Aux_ComputerSerialNumber, _
                                   ByVal Aux_Subscriber, _
                                   ByVal Aux_Email, _
                                   ByVal Aux_Phone, _
                                   ByVal Aux_Comments, _
                                   ByVal Aux_PurchaseDate, _
                                   ByVal Aux_Language, _
                                   ByVal Aux_RequestUpdateConfirmation, _
                                   ByVal Aux_NotFrequentlyUsed, _
                                   ByVal Aux_ReceiveEmailAlerts, _
                                   ByVal Aux_EnableWSUS, _
                                   ByVal Aux_DNSProtection, _
                                   ByVal Aux_SystemVersion, _
                                   ByVal Aux_TerminateEnabled, _
                                   ByVal Aux_SilentMode, _
                                   ByVal Aux_BackupSource, _
                                   ByVal Aux_BackupTarget, _
                                   ByVal Aux_BackupsToKeep, _
                                   ByVal Aux_BackupAfterAction, _
                                   ByVal Aux_BackupSchedule, _
                                   ByVal Aux_BackupWarning, _
                                   ByVal Aux_TasksToDelete, _
                                   ByVal Aux_PackagesToRemove, _
                                   ByVal Aux_PackagesToReport, _
                                   ByVal Aux_PackagesToInstall, _
                                   ByVal Aux_PackagesToReInstall, _
                                   ByVal Aux_AutoStartUpServicesReviewExceptions, _
                                   ByVal Aux_AutoStartUpServicesToSetManual, _
                                   ByVal Aux_PackagesToIgnoreDuringInventory, _
                                   ByVal Aux_ShortcutsToRemoveFromDesktop, _
                                   ByVal Aux_NewInstallDetectionExceptions, _
                                   ByVal Aux_IEAddOnsToDisable, _
                                   ByVal Aux_FoldersToDelete, _
                                   ByVal Aux_FilesToDelete, _
                                   ByVal Aux_Other, _
                                   ByVal Aux_Ping, _
                                   ByVal Aux_PackagesToTrack, _
                                   ByVal Aux_Auto_Comments)

        ' The "+" indent opened here is closed by the "-" at the end of the method, so every log
        ' line in between is nested under this entry.
        Log_Message("Normal", "Creating license file: " & Aux_Auto_Comments & " - " & Aux_License_File)
        Log_Indent("+")

        ' Aux_License_File and Aux_Auto_Comments are not passed to the cleaning routine. The path
        ' and the comment text therefore go into the file and log exactly as received.
        Clean_License_Values(Aux_Affiliate, _
                             Aux_AdminGroup, _
                             Aux_ComputerName, _
                             Aux_ComputerSerialNumber, _
                             Aux_Subscriber, _
                             Aux_Email, _
                             Aux_Phone, _
                             Aux_Comments, _
                             Aux_PurchaseDate, _
                             Aux_Language, _
                             Aux_RequestUpdateConfirmation, _
                             Aux_NotFrequentlyUsed, _
                             Aux_ReceiveEmailAlerts, _
                             Aux_EnableWSUS, _
                             Aux_DNSProtection, _
                             Aux_SystemVersion, _
                             Aux_TerminateEnabled, _
                             Aux_SilentMode, _
                             Aux_BackupSource, _
                             Aux_BackupTarget, _
                             Aux_BackupsToKeep, _
                             Aux_BackupAfterAction, _
                             Aux_BackupSchedule, _
                             Aux_BackupWarning, _
                             Aux_TasksToDelete, _
                             Aux_PackagesToRemove, _
                             Aux_PackagesToReport, _
                             Aux_PackagesToInstall, _
                             Aux_PackagesToReInstall, _
                             Aux_AutoStartUpServicesReviewExceptions, _
                             Aux_AutoStartUpServicesToSetManual, _
                             Aux_PackagesToIgnoreDuringInventory, _
                             Aux_ShortcutsToRemoveFromDesktop, _
                             Aux_NewInstallDetectionExceptions, _
                             Aux_IEAddOnsToDisable, _
                             Aux_FoldersToDelete, _
                             Aux_FilesToDelete, _
                             Aux_Other, _
                             Aux_Ping, _
                             Aux_PackagesToTrack)

        ' This suffix is appended only to the AutoComments line. Outside the "Support" process it
        ' holds the system version, the user name and the geo location result, each preceded by "
        ' - ". Under "Support" it is empty, and the geo lookup is never called.
        Dim Aux_Geo_Data
        If Process_Name <> "Support" Then
            Aux_Geo_Data = " - " & System_Version & " - " & User_Name & " - " & Get_Geo_Location_Data()
        Else
            Aux_Geo_Data = ""
        End If

        '################################################################################################################################################
        '  Get Expiration Date
        '################################################################################################################################################

        Dim Expiration_Date
        ' The expiration is chosen in priority order. If the admin group's entry already has an
        ' Expiration value, the file's Expiration is left blank. Otherwise an existing
        ' License_Expiration is reused. Failing both, the request expires five days from now, so a
        ' request made at 09:30 on day N gets 09:30 on day N+5.
        If Not Is_Empty(Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, "Expiration")) Then
            Expiration_Date = ""
        ElseIf Not Is_Empty(License_Expiration) Then
            Expiration_Date = License_Expiration
        Else
            Expiration_Date = DateAdd(DateInterval.Day, 5, Now)
        End If

        Log_Message("Debug", "Expiration date: " & Expiration_Date)

        '################################################################################################################################################
        '  Get DNS Protection Value
        '################################################################################################################################################

        If License_DNSProtection = Get_License_Value(AdminGroup_Contents, "AdminGroup_" & License_AdminGroup, "DNSProtection") Then
            ' DNSProtection is written only when the global License_DNSProtection differs from the
            ' admin group's DNSProtection value. When the two match, the key is written empty. For
            ' example, if both are "1", the file gets "DNSProtection = ".
            Aux_DNSProtection = ""
        Else
            Aux_DNSProtection = License_DNSProtection
        End If

        Log_Message("Debug", "DNS Protection: " & Aux_DNSProtection)

        '################################################################################################################################################
        '  Create the License File
        '################################################################################################################################################

        Dim License_Text_File = Aux_FSO.CreateTextFile(Aux_License_File, True, True)

        ' Aux_FSO.CreateTextFile is called with overwrite and Unicode both set to True. Any
        ' earlier file at this path is replaced, and the text is written as UTF-16. Each setting
        ' goes out as "Key = value" with the value concatenated unchanged.
        License_Text_File.Write("[License]" & vbNewLine)
        License_Text_File.Write("Affiliate = " & Aux_Affiliate & vbNewLine)
        License_Text_File.Write("AdminGroup = " & Aux_AdminGroup & vbNewLine)
        License_Text_File.Write("ComputerName = " & Aux_ComputerName & vbNewLine)
        License_Text_File.Write("ComputerSerialNumber = " & Aux_ComputerSerialNumber & vbNewLine)
        License_Text_File.Write("Subscriber = " & Aux_Subscriber & vbNewLine)
        License_Text_File.Write("Email = " & Aux_Email & vbNewLine)
        License_Text_File.Write("Phone = " & Aux_Phone & vbNewLine)
        License_Text_File.Write("Comments = " & Aux_Comments & vbNewLine)
        ' SystemVersion comes from the argument, while the geo suffix uses the global
        ' System_Version. The two can differ in the same file.
        License_Text_File.Write("SystemVersion = " & Aux_SystemVersion & vbNewLine)
        License_Text_File.Write("PurchaseDate = " & Aux_PurchaseDate & vbNewLine)
        ' Blank lines only group keys visually inside the [License] section; they do not start a
        ' new section.
        License_Text_File.Write(vbNewLine)
        ' This writes the value computed above (empty or the global), not the argument the caller
        ' supplied.
        License_Text_File.Write("DNSProtection = " & Aux_DNSProtection & vbNewLine)
        License_Text_File.Write("EnableWSUS = " & Aux_EnableWSUS & vbNewLine)
        License_Text_File.Write("Language = " & Aux_Language & vbNewLine)
        License_Text_File.Write("NotFrequentlyUsed = " & Aux_NotFrequentlyUsed & vbNewLine)
        License_Text_File.Write("ReceiveEmailAlerts = " & Aux_ReceiveEmailAlerts & vbNewLine)
        License_Text_File.Write("RequestUpdateConfirmation = " & Aux_RequestUpdateConfirmation & vbNewLine)
        License_Text_File.Write("SilentMode = " & Aux_SilentMode & vbNewLine)
        License_Text_File.Write("TerminateEnabled = " & Aux_TerminateEnabled & vbNewLine)
        License_Text_File.Write(vbNewLine)
        ' AutoComments carries the caller's comment followed by the geo suffix. Under "Support" it
        ' is just the comment.
        License_Text_File.Write("AutoComments = " & Aux_Auto_Comments & Aux_Geo_Data & vbNewLine)
        ' The timestamp passes through Convert_To_Central_Date. The computed five-day Expiration
        ' is built from the plain local Now without that conversion.
        License_Text_File.Write("LicenseTimestamp = " & Convert_To_Central_Date(Now) & vbNewLine)
        License_Text_File.Write("Expiration = " & Expiration_Date & vbNewLine)
        License_Text_File.Write(vbNewLine)
        ' The [Backup] keys are written directly from the arguments in a fixed order, with no
        ' defaults applied here.
        License_Text_File.Write("[Backup]" & vbNewLine)
        License_Text_File.Write("BackupSource = " & Aux_BackupSource & vbNewLine)
        License_Text_File.Write("BackupTarget = " & Aux_BackupTarget & vbNewLine)
        License_Text_File.Write("BackupsToKeep = " & Aux_BackupsToKeep & vbNewLine)
        License_Text_File.Write("BackupAfterAction = " & Aux_BackupAfterAction & vbNewLine)
        License_Text_File.Write("BackupSchedule = " & Aux_BackupSchedule & vbNewLine)
        License_Text_File.Write("BackupWarning = " & Aux_BackupWarning & vbNewLine)
        License_Text_File.Write(vbNewLine)
        ' The [Commands] keys are list-type settings. Each is written as a single line holding
        ' whatever string the caller, after cleaning, supplied.
        License_Text_File.Write("[Commands]" & vbNewLine)
        License_Text_File.Write("TasksToDelete = " & Aux_TasksToDelete & vbNewLine)
        License_Text_File.Write("PackagesToRemove = " & Aux_PackagesToRemove & vbNewLine)
        License_Text_File.Write("PackagesToReport = " & Aux_PackagesToReport & vbNewLine)
        License_Text_File.Write("PackagesToInstall = " & Aux_PackagesToInstall & vbNewLine)
        License_Text_File.Write("PackagesToReInstall = " & Aux_PackagesToReInstall & vbNewLine)
        License_Text_File.Write("AutoStartUpServicesReviewExceptions = " & Aux_AutoStartUpServicesReviewExceptions & vbNewLine)
        License_Text_File.Write("AutoStartUpServicesToSetManual = " & Aux_AutoStartUpServicesToSetManual & vbNewLine)
        License_Text_File.Write("PackagesToIgnoreDuringInventory = " & Aux_PackagesToIgnoreDuringInventory & vbNewLine)
        License_Text_File.Write("ShortcutsToRemoveFromDesktop = " & Aux_ShortcutsToRemoveFromDesktop & vbNewLine)
        License_Text_File.Write("NewInstallDetectionExceptions = " & Aux_NewInstallDetectionExceptions & vbNewLine)
        License_Text_File.Write("IEAddOnsToDisable = " & Aux_IEAddOnsToDisable & vbNewLine)
        License_Text_File.Write("FoldersToDelete = " & Aux_FoldersToDelete & vbNewLine)
        License_Text_File.Write("FilesToDelete = " & Aux_FilesToDelete & vbNewLine)
        License_Text_File.Write("Other = " & Aux_Other & vbNewLine)
        License_Text_File.Write("Ping = " & Aux_Ping & vbNewLine)
        License_Text_File.Write("PackagesToTrack = " & Aux_PackagesToTrack & vbNewLine)
        License_Text_File.Write(vbNewLine)
        ' The file must be closed before it is uploaded, encrypted or deleted below. Otherwise
        ' those steps could see a partly written or locked file.
        License_Text_File.Close()

        '################################################################################################################################################
        '  Save license file outside the script folder
        '################################################################################################################################################

        If Process_Name <> "Support" Then

            'Send the file to the FTP
            WinSCP_FTP("Send", "LicenseRequests", Aux_FSO.GetFile(Aux_License_File).ParentFolder.Path, Aux_FSO.GetFile(Aux_License_File).Name)

            'Encrypt the local file if it is in the home folder, otherwise delete it
            If UCase(Aux_FSO.GetFile(Aux_License_File).ParentFolder.Path) = UCase(Home_Folder) Then
                ' The folder test upper-cases both sides, so it is case-insensitive. It compares
                ' the file's parent folder with Home_Folder exactly, so a subfolder of the home
                ' folder does not match and its file is deleted.
                Encrypt_File(Aux_License_File)
            Else
                ' Outside the home folder the local copy is removed after the upload. The uploaded
                ' file is then the only copy.
                Delete_File(Aux_License_File)
            End If

            ' The history entry and the error message (with zero codes) record the temporary
            ' request. Like the upload, they happen only outside the "Support" process.
            Add_History_Log("System", "Create_License - " & Aux_Auto_Comments)
            Log_Error_Message("Temporary license request", 0, 0)

        End If
        ' This line runs for every process, including "Support", whose file is left in place
        ' unencrypted.
        Log_Message("Normal", "License file created: " & Aux_Auto_Comments & " - " & Aux_License_File)
        Log_Indent("-")

    End Sub
#End Region


End Module
