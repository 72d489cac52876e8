' Stands in for WMI's registry provider (StdRegProv, from
' GetObject("winmgmts:...\root\default:StdRegProv")): the members the code calls, on
' Microsoft.Win32.Registry, where every registry read of the code looks. Hives are StdRegProv's
' numbers (&H80000001 HKEY_CURRENT_USER, &H80000002 HKEY_LOCAL_MACHINE; negative Integers).
' Results are WMI's: 0 done, 2 not found, 5 access denied.
' The first one created writes the stand-in machine's registry values that are missing (the
' [Registry] section of WMI_Machine.ini), before the program reads them.
Public Class StdRegProv

    Private Shared Machine_Values_Written As Boolean = False

    Public Sub New()
        If Machine_Values_Written Then Return
        Machine_Values_Written = True
        For Each Aux_Item In Stand_In_Machine.Instances()
            If Aux_Item.ClassName = "Registry" Then
                For Each Aux_Path In Aux_Item.Values.Keys
                    Dim Aux_Key = Left(Aux_Path, InStrRev(Aux_Path, "\") - 1)
                    Dim Aux_Name = Mid(Aux_Path, InStrRev(Aux_Path, "\") + 1)
                    If Microsoft.Win32.Registry.GetValue(Aux_Key, Aux_Name, Nothing) Is Nothing Then Microsoft.Win32.Registry.SetValue(Aux_Key, Aux_Name, CStr(Aux_Item(Aux_Path)))
                Next
            End If
        Next
    End Sub

    Public Function CreateKey(ByVal Aux_Hive, ByVal Aux_Key) As Integer
        Try
            Hive(Aux_Hive).CreateSubKey(Key_Path(Aux_Key)).Close()
            Return 0
        Catch
            Return 5
        End Try
    End Function

    Public Function SetStringValue(ByVal Aux_Hive, ByVal Aux_Key, ByVal Aux_Name, ByVal Aux_Value) As Integer
        Return Set_Value(Aux_Hive, Aux_Key, Aux_Name, Aux_Value & "", Microsoft.Win32.RegistryValueKind.String)
    End Function

    Public Function SetDWORDValue(ByVal Aux_Hive, ByVal Aux_Key, ByVal Aux_Name, ByVal Aux_Value) As Integer
        Return Set_Value(Aux_Hive, Aux_Key, Aux_Name, CInt(Aux_Value), Microsoft.Win32.RegistryValueKind.DWord)
    End Function

    Public Function DeleteValue(ByVal Aux_Hive, ByVal Aux_Key, ByVal Aux_Name) As Integer
        Try
            Using Aux_Open = Hive(Aux_Hive).OpenSubKey(Key_Path(Aux_Key), True)
                If Aux_Open Is Nothing OrElse Aux_Open.GetValue(Aux_Name & "") Is Nothing Then Return 2
                If Not Can_Write(Aux_Open) Then Return 5
                Aux_Open.DeleteValue(Aux_Name & "")
            End Using
            Return 0
        Catch
            Return 5
        End Try
    End Function

    ' Like StdRegProv, a key that still has subkeys is not deleted.
    Public Function DeleteKey(ByVal Aux_Hive, ByVal Aux_Key) As Integer
        Try
            Using Aux_Open = Hive(Aux_Hive).OpenSubKey(Key_Path(Aux_Key))
                If Aux_Open Is Nothing Then Return 2
            End Using
            Hive(Aux_Hive).DeleteSubKey(Key_Path(Aux_Key))
            Return 0
        Catch
            Return 5
        End Try
    End Function

    ' Grants the access (the code asks for DELETE) when this user can write under the key. A key
    ' this machine's registry lacks is judged by the nearest key above it.
    Public Function CheckAccess(ByVal Aux_Hive, ByVal Aux_Key, ByVal Aux_Access, ByRef Aux_Granted) As Integer
        Aux_Granted = False
        Try
            Dim Aux_Root = Hive(Aux_Hive)
            Dim Aux_Path = Key_Path(Aux_Key)
            Dim Aux_Open = Aux_Root.OpenSubKey(Aux_Path, True)
            Do While Aux_Open Is Nothing
                Aux_Path = Left(Aux_Path, Math.Max(InStrRev(Aux_Path, "\") - 1, 0))
                Aux_Open = If(Aux_Path = "", Aux_Root, Aux_Root.OpenSubKey(Aux_Path, True))
            Loop
            Aux_Granted = Can_Write(Aux_Open)
            If Aux_Open IsNot Aux_Root Then Aux_Open.Close()
            Return 0
        Catch
            Return 5
        End Try
    End Function

    Private Function Set_Value(ByVal Aux_Hive, ByVal Aux_Key, ByVal Aux_Name, ByVal Aux_Value, ByVal Aux_Kind) As Integer
        Try
            Using Aux_Open = Hive(Aux_Hive).OpenSubKey(Key_Path(Aux_Key), True)
                If Aux_Open Is Nothing Then Return 2
                If Not Can_Write(Aux_Open) Then Return 5
                Aux_Open.SetValue(Aux_Name & "", Aux_Value, Aux_Kind)
            End Using
            Return 0
        Catch
            Return 5
        End Try
    End Function

    Private Function Hive(ByVal Aux_Hive) As Microsoft.Win32.RegistryKey
        Select Case CInt(Aux_Hive)
            Case HKEY_CURRENT_USER
                Return Microsoft.Win32.Registry.CurrentUser
            Case HKEY_LOCAL_MACHINE
                Return Microsoft.Win32.Registry.LocalMachine
        End Select
        Throw New ArgumentException("Unknown hive: " & Aux_Hive)
    End Function

    ' "SOFTWARE\X\" and "SOFTWARE\X" are the same key.
    Private Function Key_Path(ByVal Aux_Key) As String
        Return CStr(Aux_Key).Trim("\"c)
    End Function

    ' Under Mono a key opens for writing whoever asks, and a value that cannot be saved fails only
    ' when the program ends; creating a subkey fails at once when the user cannot write there.
    Private Function Can_Write(ByVal Aux_Key As Microsoft.Win32.RegistryKey) As Boolean
        Try
            Aux_Key.CreateSubKey("StdRegProv Check").Close()
            Aux_Key.DeleteSubKey("StdRegProv Check")
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
