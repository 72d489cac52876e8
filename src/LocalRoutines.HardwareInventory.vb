' Collects a hardware inventory of the local machine and writes it to the log as a sequence of
' indented sections: OS drive space, memory, computer details, processor, BIOS, volumes,
' partitions, physical drives, chassis and performance ratings. Each section reads its data from
' the FileSystemObject or from WMI inside its own Try block, so a failed query logs a fallback
' line and the later sections still run. Most sections pair Log_Indent("+") with Log_Indent("-"),
' and one outer pair wraps the whole routine. The shared Computer_Model value is set from the
' computer-system query, and the progress bar is advanced once at the end.
Partial Module LocalRoutines
    Public Sub Hardware_Inventory()


        'Separate logs
        Log_Separator()

        Detail_Feedback(Get_Text("Hardware Inventory"))
        ' Opens the outer indent level for the whole inventory; it is closed by the last
        ' Log_Indent("-") before End Sub, so sections added between them stay nested under this
        ' heading.
        Log_Indent("+")

        Log_Message("Normal", "Available Space on the OS Drive")
        Log_Indent("+")
        Try
            Dim objOSDrive As Object
            Dim intOSFreeSpace As Object = 0
            Dim intOSSize As Object = 0
            Dim strSpace As Object
            Dim intCalcSpaceFree As Object
            ' GetDriveName reduces OS_Folder to its drive (for example "C:"), and TotalSize and
            ' FreeSpace are byte counts read from that drive object.
            objOSDrive = Aux_FSO.GetDrive(Aux_FSO.GetDriveName(OS_Folder))
            intOSSize = objOSDrive.TotalSize
            objOSDrive = Aux_FSO.GetDrive(Aux_FSO.GetDriveName(OS_Folder))
            intOSFreeSpace = objOSDrive.FreeSpace
            ' Calculate Free Space
            intCalcSpaceFree = Math.Round(100 * (intOSFreeSpace / intOSSize))

            ' If free space is under 3 GB empty cache folder and try again
            If intOSFreeSpace <= 3 * Aux_Gb Then
                ' Cleanup only runs at or below three Aux_Gb of free space. Free space is read
                ' again afterwards so the percentage and the low-disk check below use the value
                ' after the cache is emptied. For example, 2 GB free of 100 GB gives
                ' Math.Round(100 * 2 / 100) = 2 percent.
                Empty_Folder(Media_Cache_Folder)
                objOSDrive = Aux_FSO.GetDrive(Aux_FSO.GetDriveName(OS_Folder))
                intOSFreeSpace = objOSDrive.FreeSpace
                ' Calculate Free Space
                intCalcSpaceFree = Math.Round(100 * (intOSFreeSpace / intOSSize))
            End If

            ' The error threshold is one Aux_Gb, lower than the cleanup threshold. A drive is only
            ' reported as low when emptying the cache did not lift free space above this limit.
            If intOSFreeSpace <= Aux_Gb Then
                strSpace = Get_Text("Low on disk") & ". " & Get_Text("Amount of free space on") & " " & Aux_FSO.GetDriveName(OS_Folder) & " " & Get_Text("is low") & ": " & intCalcSpaceFree & "% (" & Format_Size(intOSFreeSpace) & " of " & Format_Size(intOSSize) & ")"
                Log_Error_Message(strSpace, 2, 15)
            Else
                strSpace = "Available space on " & Aux_FSO.GetDriveName(OS_Folder) & " " & intCalcSpaceFree & "% (" & Format_Size(intOSFreeSpace) & " of " & Format_Size(intOSSize) & ")"
                Log_Message("Normal", strSpace)
            End If
        Catch
            ' The space message is built and logged only at the end, so a failure anywhere in this
            ' block logs just this generic line.
            Log_Message("Normal", "Could not retrieve hardware details")
        End Try
        Log_Indent("-")

        Log_Message("Normal", "Amount of memory")
        Log_Indent("+")
        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim colItems As Object
            Dim intTotalMem As Object = 0
            Dim intFreeMem As Object = 0
            Dim intMemBank As Object

            ' TOTAL INSTALLED MEMORY
            objWMIService = GetObject("WinMgmts:root/cimv2")
            ' The loop keeps the TotalPhysicalMemory of the last instance returned. If the query
            ' returns nothing, intTotalMem stays 0.
            colItems = objWMIService.ExecQuery("Select * from Win32_ComputerSystem")
            For Each objItem In colItems
                intTotalMem = objItem.TotalPhysicalMemory
            Next

            ' Free memory is only queried when Is_Lower_Version reports that OS_Version_Number is
            ' not below "5.1". Otherwise intFreeMem stays 0 and is then replaced by the total.
            If Not Is_Lower_Version(OS_Version_Number, "5.1") Then
                ' FREE MEMORY
                objWMIService = GetObject("WinMgmts:root/cimv2")
                colItems = objWMIService.ExecQuery("Select * FROM Win32_PerfFormattedData_PerfOS_Memory")
                For Each objItem In colItems
                    intFreeMem = objItem.AvailableBytes
                Next
            End If

            ' Solve possible error
            If intFreeMem = 0 Then intFreeMem = intTotalMem

            ' Because a zero free value was replaced by the total, the low-memory error here fires
            ' only when the reading (or the total itself) is at or below 50 Aux_Mb.
            If intFreeMem <= 50 * Aux_Mb Then
                Log_Error_Message(Get_Text("Low on memory") & ". " & Get_Text("Total/Free Memory") & ": " & Format_Size(intTotalMem) & " / " & Format_Size(intFreeMem), 3, 15)
            Else
                Log_Message("Normal", "Total/Free Memory: " & Format_Size(intTotalMem) & " / " & Format_Size(intFreeMem))
            End If

            ' INSTALLED MEMORY SLOTS
            intMemBank = 1
            objWMIService = GetObject("WinMgmts:root/cimv2")
            ' Each physical memory module is logged as Bank1, Bank2 and so on. The counter starts
            ' at 1, so it ends one past the number of modules.
            colItems = objWMIService.ExecQuery("Select * from Win32_PhysicalMemory")
            For Each objItem In colItems
                Log_Message("Normal", "Bank" & intMemBank & ": " & Format_Size(objItem.Capacity))
                intMemBank += 1
            Next
            ' NUMBER OF INSTALLED SLOTS
            intMemBank -= 1
            ' After the decrement, intMemBank holds the module count. For example, two modules
            ' leave it at 3 after the loop, and it becomes 2 here.
            objWMIService = GetObject("WinMgmts:root/cimv2")
            colItems = objWMIService.ExecQuery("Select * from Win32_PhysicalMemoryArray")
            For Each objItem In colItems
                ' Free slots are MemoryDevices minus the module count. If several memory arrays
                ' are returned, each one is compared against the same total of used modules.
                Log_Message("Normal", "Slots: " & objItem.MemoryDevices & " - Used: " & intMemBank & " - Free: " & objItem.MemoryDevices - intMemBank)
            Next
        Catch
            Log_Message("Normal", "Could not retrieve hardware details")
        End Try
        Log_Indent("-")

        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim objItems As Object

            ' COMPUTER DETAILS
            objWMIService = GetObject("WINMGMTS:\\.\Root\cimv2")
            objItems = objWMIService.ExecQuery("Select * from Win32_ComputerSystem")
            For Each objItem In objItems
                Log_Message("Normal", "Manufacturer: " & objItem.Manufacturer)
                Log_Message("Normal", "Model: " & objItem.Model)
                Log_Message("Normal", "Type: " & objItem.Systemtype)
                ' Computer_Model becomes "Manufacturer Model" from the last instance. If the query
                ' returns no rows, it keeps whatever value it held before.
                Computer_Model = objItem.Manufacturer & " " & objItem.Model
            Next
        Catch
            Log_Message("Normal", "Could not retrieve hardware details")
            ' A failed query marks Computer_Model with this fixed value, so code that reads it can
            ' tell the lookup failed.
            Computer_Model = "NotFound"
        End Try

        ' Detect processor
        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim objItems As Object

            objWMIService = GetObject("WINMGMTS:\\.\Root\cimv2")
            objItems = objWMIService.ExecQuery("SELECT * FROM Win32_Processor")
            For Each objItem In objItems
                Log_Message("Normal", "Processor: " & objItem.DeviceID)
                Log_Message("Normal", "CPU Type: " & Trim(objItem.Name))
                ' MaxClockSpeed is in MHz and is shown in GHz rounded to two decimals; for
                ' example, 2400 becomes 2.4.
                Log_Message("Normal", "Speed: " & Math.Round(objItem.MaxClockSpeed / 1000, 2) & " GHz")
            Next
        Catch
            Log_Message("Normal", "Could not retrieve hardware details")
        End Try

        ' Detect BIOS
        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim objItems As Object

            ' Get only the BIOS marked as primary
            objWMIService = GetObject("WINMGMTS:\\.\Root\cimv2")
            ' The filter leaves only BIOS entries flagged PrimaryBIOS, so the loop normally logs a
            ' single set of lines.
            objItems = objWMIService.ExecQuery("Select * from Win32_BIOS where PrimaryBIOS = true")
            For Each objItem In objItems
                ' The SMBIOS version text is cut out of the name. For example, the name "ABC 1.07"
                ' with SMBIOSBIOSVersion "1.07" is logged as "ABC ".
                Log_Message("Normal", "BIOS Name: " & Replace(objItem.Name, objItem.SMBIOSBIOSVersion, ""))
                Log_Message("Normal", "BIOS Version: " & objItem.Version)
                Log_Message("Normal", "BIOS Manufacturer: " & objItem.Manufacturer)
                Log_Message("Normal", "BIOS Version: " & objItem.SMBIOSBIOSVersion)
                Log_Message("Normal", "BIOS Serial Number: " & objItem.SerialNumber)
            Next
        Catch
            Log_Message("Normal", "Could not retrieve hardware details")
        End Try


        ' OPERATING SYSTEM DRIVES
        Log_Message("Normal", "Volumes")
        Log_Indent("+")
        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim colItems As Object

            ' Variables
            Dim strLogicalDisk As Object
            Dim intLogDisk As Object = 0
            Dim strSize As Object
            Dim strFreeSpace As Object
            Dim strVolSN As Object
            Dim strDescription As Object
            Dim strVolName As Object
            Dim strProviderName As Object

            objWMIService = GetObject("WINMGMTS:\\.\Root\cimv2")
            colItems = objWMIService.ExecQuery("Select * from Win32_LogicalDisk")
            For Each objItem In colItems
                ' The fields are reset for every disk, so values from the previous disk are never
                ' logged when a read below fails part way.
                strLogicalDisk = ""
                strSize = ""
                strFreeSpace = ""
                strVolSN = ""
                strDescription = ""
                strVolName = ""
                strProviderName = ""
                ' The inner Try swallows read errors and keeps whatever fields were filled before
                ' the failure, so one odd volume does not end the whole listing.
                Try
                    ' Only the drive letter is kept; a DeviceID of "C:" becomes "C", and the colon
                    ' is added back in the log text.
                    strLogicalDisk = Left(objItem.DeviceID, 1)
                    strSize = Format_Size(objItem.Size)
                    strFreeSpace = Format_Size(objItem.FreeSpace)
                    strVolSN = objItem.VolumeSerialNumber
                    strDescription = objItem.Description
                    strVolName = objItem.VolumeName
                    strProviderName = objItem.ProviderName
                Catch
                End Try
                ' The counter is incremented for every disk, including those that get only the
                ' short line, so LD numbers follow the order of the query results.
                intLogDisk += 1
                ' An empty strSize means reading stopped before the size was formatted. Such disks
                ' get only their letter and description.
                If strSize <> "" Then
                    Log_Message("Normal", "LD" & intLogDisk & ": " & strLogicalDisk & ": - " & "Size:" & Format_Size(objItem.Size) & " - Free:" & strFreeSpace & " - SN:" & strVolSN & " - Type: " & strDescription & " - Name: " & strVolName & " - Path: " & strProviderName)
                Else
                    Log_Message("Normal", "LD" & intLogDisk & ": " & strLogicalDisk & ": - Type: " & strDescription)
                End If
            Next
        Catch
            Log_Message("Normal", "Could not retrieve volume details")
        End Try
        Log_Indent("-")

        ' PARTITIONS
        Dim colDisks
        Dim item
        item = Nothing
        Log_Message("Normal", "Partitions")
        Log_Indent("+")
        Try
            ' The partitions are enumerated with InstancesOf through an impersonating moniker
            ' rather than an ExecQuery call, and they are logged one line per partition.
            colDisks = GetObject("winmgmts:{impersonationLevel=impersonate}").InstancesOf("Win32_DiskPartition")
            For Each item In colDisks
                Log_Message("Normal", "DeviceID: " & item.DeviceID & " - " & "Size: " & Format_Size(item.Size) & " - " & "Type: " & item.Type & " - " & "BootPartition: " & item.BootPartition & " - " & "PrimaryPartition: " & item.PrimaryPartition)
            Next
        Catch
            Log_Message("Normal", "Could not retrieve partition details")
        End Try
        Log_Indent("-")

        ' DRIVES
        item = Nothing
        Log_Message("Normal", "Drives")
        Log_Indent("+")
        Try
            colDisks = GetObject("winmgmts:{impersonationLevel=impersonate}").InstancesOf("Win32_DiskDrive ")
            For Each item In colDisks
                ' Serial numbers are trimmed because the surrounding whitespace would otherwise
                ' appear inside the log line.
                Log_Message("Normal", "DeviceID: " & item.DeviceID & " - " & "Description: " & item.Description & " - " & "Caption: " & item.Caption & " - " & "Manufacturer: " & item.Manufacturer & " - " & "Model: " & item.Model & " - " & "SerialNumber: " & Trim(item.SerialNumber) & " - " & "Size: " & Format_Size(item.Size))
            Next
        Catch
            Log_Message("Normal", "Could not retrieve drive details")
        End Try
        Log_Indent("-")
        item = Nothing

        ' These two calls sit outside any Try block in this routine, so an exception from them
        ' reaches the caller.
        Log_Message("Normal", "Chassis Type: " & Computer_Chassis())
        Log_Message("Normal", "Is Laptop: " & Is_Laptop())

        Log_Message("Normal", "Hardware Performance Ratings")
        Log_Indent("+")
        Try
            Dim objWMIService As Object
            Dim objItem As Object
            Dim colItems As Object

            objWMIService = GetObject("WINMGMTS:\\.\Root\cimv2")
            ' Each WinSAT result instance logs its five scores. If the class or its data cannot be
            ' read, the catch below logs the generic message instead.
            colItems = objWMIService.ExecQuery("Select * From Win32_WinSAT")
            For Each objItem In colItems
                Log_Message("Normal", "Processor Rating: " & objItem.CPUScore)
                Log_Message("Normal", "Memory Rating: " & objItem.MemoryScore)
                Log_Message("Normal", "Graphics Rating: " & objItem.GraphicsScore)
                Log_Message("Normal", "Gaming Graphics Rating: " & objItem.D3DScore)
                Log_Message("Normal", "Primary HD Rating: " & objItem.DiskScore)
            Next
        Catch
            Log_Message("Normal", "Could not retrieve hardware details")
        End Try
        Log_Indent("-")

        ' The progress bar moves by 5 once the inventory is done, and the following
        ' Log_Indent("-") closes the outer level opened at the start.
        Advance_ProgressBar(5)
        Log_Indent("-")

    End Sub

End Module
