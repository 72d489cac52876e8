' Stands in for System.Management's ManagementObjectSearcher, ManagementObjectCollection and
' ManagementObject (whose Get throws NotImplementedException under Mono), and for what WMI scripting
' hands out: the result set (SWbemObjectSet: For Each, Count) and the instance (SWbemObject: its
' properties read late-bound, obj.Name, or as obj("Name"); the Win32_Service and
' Win32_NetworkAdapterConfiguration methods the code calls). Types of the root namespace take
' precedence over the imported System.Management ones. Answers come from the stand-in machine
' (WMI.vb).
Public Class ManagementObjectSearcher

    Private Query As String

    Public Sub New(ByVal Aux_Query As String)
        Query = Aux_Query
    End Sub

    Public Function [Get]() As ManagementObjectCollection
        Return Stand_In_Machine.Query(Query)
    End Function

End Class

Public Class ManagementObjectCollection
    Implements IEnumerable

    Private Items As List(Of Management.ManagementObject)

    Friend Sub New(ByVal Aux_Items As List(Of Management.ManagementObject))
        Items = Aux_Items
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Items.GetEnumerator()
    End Function

End Class

Namespace Management

    Public Class ManagementObject
        Inherits System.Dynamic.DynamicObject

        Friend ClassName As String
        ' The data file's text for each property, or an array of texts.
        Friend Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal Aux_Class As String)
            ClassName = Aux_Class
        End Sub

        ' A property the instance lacks reads as Nothing, as WMI gives Null.
        Default Public ReadOnly Property Item(ByVal Aux_Name As String) As Object
            Get
                Dim Aux_Raw As Object = Nothing
                If Not Values.TryGetValue(Aux_Name, Aux_Raw) Then Return Nothing
                If Not TypeOf Aux_Raw Is String() Then Return Stand_In_Machine.Answer(Aux_Raw)
                Dim Aux_Texts As String() = Aux_Raw
                Dim Aux_Items(UBound(Aux_Texts)) As Object
                For i = 0 To UBound(Aux_Texts)
                    Aux_Items(i) = Stand_In_Machine.Answer(Aux_Texts(i))
                Next
                Return Aux_Items
            End Get
        End Property

        Public Overrides Function TryGetMember(ByVal binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
            result = Item(binder.Name)
            Return True
        End Function

        ' The late binder asks for obj.Name here too, as a call without arguments. Methods return
        ' 0 on success, as WMI's do, and change the instance for the rest of the run.
        Public Overrides Function TryInvokeMember(ByVal binder As System.Dynamic.InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            result = 0
            Select Case LCase(binder.Name)
                Case "startservice"
                    ' 14: the service is disabled.
                    If Item("StartMode") = "Disabled" Then result = 14 Else Values("State") = "Running"
                Case "stopservice"
                    Values("State") = "Stopped"
                Case "changestartmode"
                    Values("StartMode") = If(LCase(CStr(args(0))) = "automatic", "Auto", CStr(args(0)))
                Case "delete"
                    Stand_In_Machine.Instances().Remove(Me)
                Case "setdnsserversearchorder"
                    ' Without a list the adapter takes its DNS server from DHCP.
                    Dim Aux_Servers As New List(Of String)
                    For Each Aux_Server In If(args.Length = 0, {Item("DHCPServer")}, args(0))
                        If Aux_Server & "" <> "" Then Aux_Servers.Add(Aux_Server)
                    Next
                    Values("DNSServerSearchOrder") = Aux_Servers.ToArray()
                Case Else
                    If args.Length <> 0 Then Return False
                    result = Item(binder.Name)
            End Select
            Return True
        End Function

    End Class

End Namespace
