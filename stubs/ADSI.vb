' Stands in for ADSI's WinNT provider as the code uses it: GetObject("WinNT://<domain>/<group>,Group")
' and the group's Members, each with Name, Class ("User" or "Group") and Parent ("WinNT://<domain>").
' The groups are the stand-in machine's Win32_Group instances (WMI_Machine.ini); their members are
' the "Members[] = <domain>/<name>; ..." lists there.
Public Class WinNT_Group

    Private Group As Management.ManagementObject

    ' "PC/Administrators" is the group Administrators of the domain (or computer) PC.
    Friend Shared Function Open(ByVal Aux_Path As String) As WinNT_Group
        Dim Aux_Group = Stand_In_Machine.Find_Group(Left(Aux_Path, Math.Max(InStrRev(Aux_Path, "/") - 1, 0)), Mid(Aux_Path, InStrRev(Aux_Path, "/") + 1))
        If Aux_Group Is Nothing Then Throw New Runtime.InteropServices.COMException("The group name could not be found.", &H800708AC)
        Return New WinNT_Group With {.Group = Aux_Group}
    End Function

    Public ReadOnly Property Members As Object
        Get
            Dim Aux_Members As New List(Of WinNT_Member)
            For Each Aux_Entry In If(Group("Members"), New Object() {})
                Dim Aux_Domain = Left(Aux_Entry, Math.Max(InStrRev(Aux_Entry, "/") - 1, 0))
                Dim Aux_Name = Mid(Aux_Entry, InStrRev(Aux_Entry, "/") + 1)
                Aux_Members.Add(New WinNT_Member With {.Name = Aux_Name, .Parent = "WinNT://" & Aux_Domain,
                                                       .Class = If(Stand_In_Machine.Find_Group(Aux_Domain, Aux_Name) Is Nothing, "User", "Group")})
            Next
            Return Aux_Members
        End Get
    End Property

End Class

Public Class WinNT_Member
    Public Property Name As String
    Public Property [Class] As String
    Public Property Parent As String
End Class
