' Stands in for the Windows host's GetObject monikers: "winmgmts:..." gives WMI (SWbemServices),
' or its registry provider when the moniker ends in ":StdRegProv"; "WinNT://<domain>/<group>,Group"
' gives the ADSI group. Any other moniker goes on to Interaction.GetObject.
' A GetObject of the root namespace takes precedence over Interaction.GetObject at every
' unqualified call, so the code's calls reach this one off Windows.
Public Module Host_Monikers

    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        Dim Aux_Moniker = LCase(Trim(PathName))

        ' Any namespace, computer name and impersonation level, e.g. "WINMGMTS:\\.\Root\cimv2",
        ' "winmgmts:{impersonationLevel=impersonate}!//PC" or "WinMgmts:root/cimv2", is this
        ' machine.
        If Aux_Moniker.StartsWith("winmgmts:") Then
            If Aux_Moniker.EndsWith(":stdregprov") Then Return New StdRegProv
            Return New SWbemServices
        End If
        If Aux_Moniker.StartsWith("winnt://") And Aux_Moniker.EndsWith(",group") Then
            Return WinNT_Group.Open(Mid(Trim(PathName), 9, Len(Trim(PathName)) - 14))
        End If

        Return Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function

End Module
