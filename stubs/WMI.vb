' Stands in for the Windows host's WMI: the scripting service GetObject("winmgmts:...") hands out
' (SWbemServices: ExecQuery, InstancesOf) and the stand-in machine it answers for. The machine's
' instances come from WMI_Machine.ini (beside the program, or in the stubs folder of a folder above
' it) and, where that file says so, from this machine. The namespace is not checked: no class
' name repeats across the namespaces the code asks (root\cimv2, root\default).
Public Class SWbemServices

    Public Function ExecQuery(ByVal Aux_Query As String) As ManagementObjectCollection
        Return Stand_In_Machine.Query(Aux_Query)
    End Function

    Public Function InstancesOf(ByVal Aux_Class As String) As ManagementObjectCollection
        Return Stand_In_Machine.Query("Select * from " & Trim(Aux_Class))
    End Function

End Class

Friend Module Stand_In_Machine

    Private Machine_Instances As List(Of Management.ManagementObject)

    ' The WQL the code sends: "Select * from <Class> [Where <condition>]", the condition made of
    ' Property =, <> or Like (with %) a quoted string (\ escapes), True, False or a number, joined
    ' by And and Or, with parentheses; keywords in any case.
    Private Const Query_Pattern = "^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(.+?))?\s*$"
    Private Const Token_Pattern = "'(?:\\.|[^'\\])*'|<>|[=()]|[^\s=()<>']+"

    Friend Function Instances() As List(Of Management.ManagementObject)
        If Machine_Instances Is Nothing Then
            Machine_Instances = New List(Of Management.ManagementObject)
            Dim Aux_Item As Management.ManagementObject = Nothing
            For Each Aux_Line In IO.File.ReadAllLines(Data_File())
                Aux_Line = Trim(Aux_Line)
                If Aux_Line.StartsWith("[") Then
                    Aux_Item = New Management.ManagementObject(Trim(Aux_Line.Trim("["c, "]"c)))
                    Machine_Instances.Add(Aux_Item)
                ElseIf Aux_Item IsNot Nothing AndAlso InStr(Aux_Line, "=") > 1 AndAlso Not Aux_Line.StartsWith(";") Then
                    Dim Aux_Key = Trim(Left(Aux_Line, InStr(Aux_Line, "=") - 1))
                    Dim Aux_Value = Trim(Mid(Aux_Line, InStr(Aux_Line, "=") + 1))
                    If Aux_Key.EndsWith("[]") Then
                        ' "Key[] = a; b" is an array; "Key[] =" an empty one.
                        Dim Aux_Items As New List(Of String)
                        For Each Aux_Part In Split(Aux_Value, ";")
                            If Trim(Aux_Part) <> "" Then Aux_Items.Add(Trim(Aux_Part))
                        Next
                        Aux_Item.Values(Left(Aux_Key, Len(Aux_Key) - 2)) = Aux_Items.ToArray()
                    Else
                        Aux_Item.Values(Aux_Key) = Aux_Value
                    End If
                End If
            Next
        End If
        Return Machine_Instances
    End Function

    Private Function Data_File() As String
        Dim Aux_Folder = New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do While Aux_Folder IsNot Nothing
            For Each Aux_Path In {IO.Path.Combine(Aux_Folder.FullName, "WMI_Machine.ini"), IO.Path.Combine(Aux_Folder.FullName, "stubs", "WMI_Machine.ini")}
                If IO.File.Exists(Aux_Path) Then Return Aux_Path
            Next
            Aux_Folder = Aux_Folder.Parent
        Loop
        Throw New IO.FileNotFoundException("The stand-in machine's data file is missing", "WMI_Machine.ini")
    End Function

    Friend Function Query(ByVal Aux_WQL As String) As ManagementObjectCollection
        Dim Aux_Match = Text.RegularExpressions.Regex.Match(Aux_WQL & "", Query_Pattern, Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        If Not Aux_Match.Success Then Throw New ArgumentException("Invalid query: " & Aux_WQL)
        Dim Aux_Tokens As New List(Of String)
        For Each Aux_Token As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(Aux_Match.Groups(2).Value, Token_Pattern)
            Aux_Tokens.Add(Aux_Token.Value)
        Next
        ' The condition is checked once on no instance, so a query that does not parse fails
        ' whatever the instances.
        Is_Selected(Aux_Tokens, Nothing, Aux_WQL)

        Dim Aux_Result As New List(Of Management.ManagementObject)
        For Each Aux_Item In Instances()
            If Is_Of_Class(Aux_Item.ClassName, Aux_Match.Groups(1).Value) AndAlso Is_Selected(Aux_Tokens, Aux_Item, Aux_WQL) Then Aux_Result.Add(Aux_Item)
        Next
        Return New ManagementObjectCollection(Aux_Result)
    End Function

    ' Win32_Account is the class above the user accounts and the groups.
    Private Function Is_Of_Class(ByVal Aux_Class As String, ByVal Aux_Asked As String) As Boolean
        If LCase(Aux_Asked) = "win32_account" Then Return LCase(Aux_Class) = "win32_useraccount" Or LCase(Aux_Class) = "win32_group"
        Return LCase(Aux_Class) = LCase(Aux_Asked)
    End Function

    Private Function Is_Selected(ByVal Aux_Tokens As List(Of String), ByVal Aux_Item As Management.ManagementObject, ByVal Aux_WQL As String) As Boolean
        If Aux_Tokens.Count = 0 Then Return True
        Dim Aux_Position = 0
        Is_Selected = Where_Or(Aux_Tokens, Aux_Position, Aux_Item)
        If Aux_Position <> Aux_Tokens.Count Then Throw New ArgumentException("Invalid query: " & Aux_WQL)
    End Function

    Private Function Where_Or(ByVal Aux_Tokens As List(Of String), ByRef Aux_Position As Integer, ByVal Aux_Item As Management.ManagementObject) As Boolean
        Where_Or = Where_And(Aux_Tokens, Aux_Position, Aux_Item)
        Do While Aux_Position < Aux_Tokens.Count AndAlso LCase(Aux_Tokens(Aux_Position)) = "or"
            Aux_Position += 1
            Where_Or = Where_And(Aux_Tokens, Aux_Position, Aux_Item) Or Where_Or
        Loop
    End Function

    Private Function Where_And(ByVal Aux_Tokens As List(Of String), ByRef Aux_Position As Integer, ByVal Aux_Item As Management.ManagementObject) As Boolean
        Where_And = Where_Term(Aux_Tokens, Aux_Position, Aux_Item)
        Do While Aux_Position < Aux_Tokens.Count AndAlso LCase(Aux_Tokens(Aux_Position)) = "and"
            Aux_Position += 1
            Where_And = Where_Term(Aux_Tokens, Aux_Position, Aux_Item) And Where_And
        Loop
    End Function

    ' "(condition)" or "Property operator value". Values compare as text, without regard to case.
    Private Function Where_Term(ByVal Aux_Tokens As List(Of String), ByRef Aux_Position As Integer, ByVal Aux_Item As Management.ManagementObject) As Boolean
        If Token(Aux_Tokens, Aux_Position) = "(" Then
            Aux_Position += 1
            Where_Term = Where_Or(Aux_Tokens, Aux_Position, Aux_Item)
            If Token(Aux_Tokens, Aux_Position) <> ")" Then Throw New ArgumentException("Invalid query: ) expected")
            Aux_Position += 1
            Return Where_Term
        End If

        Dim Aux_Name = Token(Aux_Tokens, Aux_Position)
        Dim Aux_Operator = LCase(Token(Aux_Tokens, Aux_Position + 1))
        Dim Aux_Wanted = Token(Aux_Tokens, Aux_Position + 2)
        Aux_Position += 3
        If Aux_Wanted.StartsWith("'") Then
            Aux_Wanted = Text.RegularExpressions.Regex.Replace(Mid(Aux_Wanted, 2, Len(Aux_Wanted) - 2), "\\(.)", "$1")
        End If
        Dim Aux_Value As Object = Nothing
        If Aux_Item IsNot Nothing Then Aux_Value = Aux_Item(Aux_Name)
        Dim Aux_Text As String = ""
        If Not TypeOf Aux_Value Is Array Then Aux_Text = CStr(Aux_Value) & ""

        Select Case Aux_Operator
            Case "="
                Return String.Equals(Aux_Text, Aux_Wanted, StringComparison.OrdinalIgnoreCase)
            Case "<>"
                Return Not String.Equals(Aux_Text, Aux_Wanted, StringComparison.OrdinalIgnoreCase)
            Case "like"
                Dim Aux_Pattern = "^" & Text.RegularExpressions.Regex.Escape(Aux_Wanted).Replace("%", ".*").Replace("_", ".") & "$"
                Return Text.RegularExpressions.Regex.IsMatch(Aux_Text, Aux_Pattern, Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        End Select
        Throw New ArgumentException("Invalid query: unknown operator " & Aux_Operator)
    End Function

    Private Function Token(ByVal Aux_Tokens As List(Of String), ByVal Aux_Position As Integer) As String
        If Aux_Position >= Aux_Tokens.Count Then Throw New ArgumentException("Invalid query: the condition ends too soon")
        Return Aux_Tokens(Aux_Position)
    End Function

    ' A value of the data file as WMI hands it out: "{Name}" is read from this machine, "%Name%"
    ' is this machine's environment variable; True and False are Booleans and whole numbers
    ' Integers, as WMI gives them (larger numbers stay text, as WMI gives 64-bit ones).
    Friend Function Answer(ByVal Aux_Raw As String) As Object
        If Aux_Raw.StartsWith("{") And Aux_Raw.EndsWith("}") Then Return Live_Value(Mid(Aux_Raw, 2, Len(Aux_Raw) - 2))
        Dim Aux_Text = Text.RegularExpressions.Regex.Replace(Aux_Raw, "%([^%]+)%", Function(Aux_Match) If(Env(Aux_Match.Groups(1).Value), Aux_Match.Value))
        Dim Aux_Number As Integer
        If LCase(Aux_Text) = "true" Or LCase(Aux_Text) = "false" Then Return CBool(Aux_Text)
        If Integer.TryParse(Aux_Text, Aux_Number) AndAlso CStr(Aux_Number) = Aux_Text Then Return Aux_Number
        Return Aux_Text
    End Function

    ' The environment the start wrapper sets; %SystemDrive% (the stand-in machine's root folder)
    ' and %WinDir% (its Windows folder) fall back on each other, then on "/".
    Friend Function Env(ByVal Aux_Name As String) As String
        Dim Aux_Value = Environment.GetEnvironmentVariable(Aux_Name)
        Dim Aux_WinDir = Environment.GetEnvironmentVariable("WinDir") & ""
        If Aux_Value = "" And LCase(Aux_Name) = "systemdrive" Then
            Aux_Value = "/"
            If Aux_WinDir <> "" Then Aux_Value = IO.Path.GetDirectoryName(Aux_WinDir.TrimEnd("/"c))
        ElseIf Aux_Value = "" And LCase(Aux_Name) = "windir" Then
            Aux_Value = IO.Path.Combine(Env("SystemDrive"), "Windows")
        End If
        Return Aux_Value
    End Function

    Private Function Live_Value(ByVal Aux_Name As String) As String
        Select Case Aux_Name
            Case "BootTime"
                ' WMI's date text: local time, then the offset from UTC in minutes.
                Dim Aux_Boot = Now.AddSeconds(-Val(IO.File.ReadAllText("/proc/uptime")))
                Dim Aux_Offset = CInt(TimeZoneInfo.Local.GetUtcOffset(Aux_Boot).TotalMinutes)
                Return Aux_Boot.ToString("yyyyMMddHHmmss.ffffff") & If(Aux_Offset < 0, "-", "+") & Math.Abs(Aux_Offset).ToString("000")
            Case "MemTotal", "MemAvailable"
                For Each Aux_Line In IO.File.ReadAllLines("/proc/meminfo")
                    If Aux_Line.StartsWith(Aux_Name & ":") Then Return CStr(CLng(Val(Mid(Aux_Line, Len(Aux_Name) + 2))) * 1024)
                Next
            Case "DiskSize"
                Return CStr(New IO.DriveInfo(Env("SystemDrive")).TotalSize)
            Case "DiskFree"
                Return CStr(New IO.DriveInfo(Env("SystemDrive")).AvailableFreeSpace)
        End Select
        Return Nothing
    End Function

    Friend Function Find_Group(ByVal Aux_Domain As String, ByVal Aux_Name As String) As Management.ManagementObject
        For Each Aux_Item In Instances()
            If Is_Of_Class(Aux_Item.ClassName, "Win32_Group") AndAlso String.Equals(Aux_Item("Domain") & "", Aux_Domain, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(Aux_Item("Name") & "", Aux_Name, StringComparison.OrdinalIgnoreCase) Then Return Aux_Item
        Next
        Return Nothing
    End Function

End Module
