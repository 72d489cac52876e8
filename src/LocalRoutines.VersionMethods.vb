' Reads product version strings from registry keys and file versions. Every Get_Version_ function
' except Get_Version_Display_Name starts from the sentinel "NotFound". Each one reads one or more
' registry values under the given key and passes its result through Clean_Version before
' returning. Get_Version_Individual chooses a rule from the product name and reuses
' Get_Version_Display_Version and Get_Version_Display_Icon. The helper readers wrap their work in
' Log_Indent "+" and "-", so their log lines nest under the caller's.
Partial Module LocalRoutines

    Public Function Get_Version_Individual(Aux_Product_Name, Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_Individual")
        Get_Version_Individual = "NotFound"
        ' Both sides are upper-cased, so the name match ignores case. A name with no matching case
        ' keeps "NotFound" for the final Clean_Version call.
        Select Case UCase(Aux_Product_Name)
            Case UCase("Apple Application Support")
                If Not Is_Empty(Aux_Registered_Key) Then
                    Get_Version_Individual = Get_Version_Display_Version(Aux_Registered_Key)
                    If Get_Version_Individual = "4.3.0.0" Then
                        If File_Exists(Media_Cache_Folder & "\AppleApplicationSupportSetup_Ver_4_3_1_0.MSI") Then Get_Version_Individual = "4.3.1.0"
                    End If
                End If
            Case UCase("Ask & Record Toolbar 4.01"), UCase("Ask & Record Toolbar")
                Get_Version_Individual = Registry_Read(Aux_Registered_Key & "\DisplayVersion")
                If InStr(Get_Version_Individual, "PublicBeta") <> 0 Then Get_Version_Individual = "0.0.0.0"
            Case UCase("Windows Media Player"), UCase("Media Player")
                If Not Is_Empty(Aux_Registered_Key) Then
                    Get_Version_Individual = Get_Version_Display_Icon(Aux_Registered_Key)
                    ' When the DisplayIcon route yields an empty value, the version is taken from
                    ' wmplayer.exe in the recorded installation directory.
                    If Is_Empty(Get_Version_Individual) Then Get_Version_Individual = File_Version(Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Microsoft\MediaPlayer\Installation Directory") & "\wmplayer.exe")
                End If
            Case UCase("AVG Antivirus"), UCase("AVG Business Security")
                Dim Aux_Year, Aux_Index
                Aux_Year = Year(Now())
                ' With Aux_Year as Y, this probes seven keys in order: Avg(Y+1), then AvgY, and so
                ' on down to Avg(Y-5). It stops at the first non-empty CODEVER.
                For Aux_Index = -1 To 5
                    Get_Version_Individual = Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_Current & "\Avg\Avg" & Convert.ToString(Aux_Year - Aux_Index) & "\LinkScanner\Prevalence\CODEVER")
                    If Not Is_Empty(Get_Version_Individual) Then Exit For
                Next
                If Is_Empty(Get_Version_Individual) Then Get_Version_Individual = Get_Version_Display_Version(Aux_Registered_Key)
                ' This prefixes "20" whenever Is_Lower_Version ranks the value below 2000.0.0.0.
                ' For example, "16.0.1" would become "2016.0.1".
                If Not Is_Empty(Get_Version_Individual) Then If Is_Lower_Version(Get_Version_Individual, "2000.0.0.0") Then Get_Version_Individual = "20" & Get_Version_Individual
            Case UCase("Norton Safety Minder")
                ' The version is the last backslash-separated segment of the registry value.
                Get_Version_Individual = Clean_Version(Last_Part(Registry_Read("HKEY_LOCAL_MACHINE\" & Registry_Software_32 & "\Symantec\InstalledApps\Norton Safety Minder"), "\"))
        End Select
        Get_Version_Individual = Clean_Version(Get_Version_Individual)

    End Function

    Public Function Get_Version_Display_Name(Aux_Product_Name, Aux_Probable_Names, Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_Display_Name")
        Log_Indent("+")

        Dim Aux_Name
        Get_Version_Display_Name = Registry_Read(Aux_Registered_Key & "\DisplayName")
        If Not Is_Empty(Get_Version_Display_Name) Then
            Get_Version_Display_Name = UCase(Get_Version_Display_Name)
            ' Each name in the ";"-joined product and probable names is removed from the
            ' upper-cased DisplayName, leaving only the version text. For example, "FOO 2.1" with
            ' product "Foo" leaves " 2.1" for Clean_Version.
            For Each Aux_Name In Split_List(Aux_Product_Name & ";" & Aux_Probable_Names, ";")
                Get_Version_Display_Name = Replace(Get_Version_Display_Name, UCase(Aux_Name), "")
            Next
        End If
        Get_Version_Display_Name = Clean_Version(Get_Version_Display_Name)

        Log_Indent("-")

    End Function

    Public Function Get_Version_Display_Version(Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_Display_Version")
        Log_Indent("+")

        Get_Version_Display_Version = "NotFound"
        If Not Is_Empty(Aux_Registered_Key) Then
            Get_Version_Display_Version = Registry_Read(Aux_Registered_Key & "\DisplayVersion")
            ' DisplayVersion is preferred, and the Version value is read only when it is empty.
            If Is_Empty(Get_Version_Display_Version) Then _
                Get_Version_Display_Version = Registry_Read(Aux_Registered_Key & "\Version")
        End If
        Get_Version_Display_Version = Clean_Version(Get_Version_Display_Version)

        Log_Indent("-")

    End Function

    Public Function Get_Version_Display_Icon(Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_Display_Icon")
        Log_Indent("+")

        Get_Version_Display_Icon = "NotFound"
        If Not Is_Empty(Aux_Registered_Key) Then
            Dim Aux_Icon_Path = Registry_Read(Aux_Registered_Key & "\DisplayIcon")
            ' InStr returns 0 when there is no comma, which the If treats as False. Otherwise the
            ' text from the first comma onward, such as an icon index, is dropped and the rest is
            ' trimmed.
            If InStr(Aux_Icon_Path, ",") Then
                Aux_Icon_Path = Left(Aux_Icon_Path, InStr(Aux_Icon_Path, ",") - 1)
                Aux_Icon_Path = Trim(Aux_Icon_Path)
            End If
            Get_Version_Display_Icon = File_Version(Aux_Icon_Path)
        End If
        Get_Version_Display_Icon = Clean_Version(Get_Version_Display_Icon)

        Log_Indent("-")

    End Function

    Public Function Get_Version_Inno_Version(Aux_Registered_Key)

        Log_Message("Debug", "Get_Version_Inno_Version")
        Log_Indent("+")

        Get_Version_Inno_Version = "NotFound"
        ' The version is read from the "Inno Setup: Setup Version" value under the key.
        If Not Is_Empty(Aux_Registered_Key) Then Get_Version_Inno_Version = Registry_Read(Aux_Registered_Key & "\Inno Setup: Setup Version")
        Get_Version_Inno_Version = Clean_Version(Get_Version_Inno_Version)

        Log_Indent("-")

    End Function

End Module
