' The licence check and the definition files (licence, package definitions, admin groups) it
' reads: a fresh download in Temp, or the copy stored encrypted in Home.
Public Class LicenceTests

    Private Const Definitions As String = "LicenceTests.INI"

    <Theory>
    <InlineData(True, True, True)>
    <InlineData(False, True, True)>
    <InlineData(True, False, True)>
    <InlineData(True, True, False)>
    Public Sub Process_License_Licenses_Only_This_Computers_Licence_Stored_In_Home(Same_Name As Boolean, Same_Serial As Boolean, Stored As Boolean)
        TestMachine.Prepare()
        Dim Licensed = Same_Name And Same_Serial And Stored
        Using New Licence(If(Same_Name, Computer_Name, "OTHER-PC"), If(Same_Serial, Computer_Serial_Number, "XX99"), Stored)
            Process_License()
            Assert.Equal(Licensed, Is_Licensed)
            ' Without a licence the run asks for a temporary one.
            Assert.Equal(Not Licensed, License_Temporary_Request)
        End Using
    End Sub

    <Fact>
    Public Sub Process_Definition_File_Uses_A_Fresh_Download_And_Stores_It_Encrypted()
        TestMachine.Prepare()
        Dim Text = "[Notepad Plus]" & vbCrLf & "Install_File = NotepadPlus.EXE"
        IO.File.WriteAllText(Temp_Folder & "\" & Definitions, Text)
        Dim Read = Read_Definitions()
        Assert.Equal(Text, Read.Contents)
        Assert.StartsWith("###", Read.Stored)
        Assert.Equal(Text, Decrypt_String(Read.Stored))
        Assert.False(Read.Left_In_Temp)
    End Sub

    <Fact>
    Public Sub Process_Definition_File_Decrypts_The_Home_Copy_When_Nothing_Was_Downloaded()
        TestMachine.Prepare()
        ' A tab is stored as every other character, and read as a space.
        Dim Text = "[Notepad Plus]" & vbCrLf & "Install_File = NotepadPlus.EXE" & vbTab & "/S" & vbCrLf & "[7-Zip]"
        IO.File.WriteAllText(Home_Folder & "\" & Definitions, Encrypt_String(Text), System.Text.Encoding.Unicode)
        Dim Read = Read_Definitions()
        Assert.Equal(Replace(Text, vbTab, " "), Read.Contents)
        Assert.StartsWith("###", Read.Stored)
        Assert.False(Read.Left_In_Temp)
    End Sub

    <Fact>
    Public Sub Process_Definition_File_Refuses_Text_Not_Starting_With_A_Section()
        TestMachine.Prepare()
        Dim Text = "[Notepad Plus]" & vbCrLf & "Install_File = NotepadPlus.EXE"
        IO.File.WriteAllText(Home_Folder & "\" & Definitions, Encrypt_String(Text), System.Text.Encoding.Unicode)
        IO.File.WriteAllText(Temp_Folder & "\" & Definitions, "<html>Not found</html>")
        Dim Read = Read_Definitions()
        Assert.Equal("", Read.Contents)
        ' The definitions stored in Home are kept.
        Assert.Equal(Text, Decrypt_String(Read.Stored))
    End Sub

    ' Runs Process_Definition_File on the test's definition file, notes what it leaves in Home
    ' and Temp, then deletes both copies.
    Private Function Read_Definitions() As (Contents As Object, Stored As String, Left_In_Temp As Boolean)
        Dim Contents As Object = Nothing
        Try
            Process_Definition_File(Definitions, Contents)
            Dim Stored = If(IO.File.Exists(Home_Folder & "\" & Definitions), Read_File(Home_Folder & "\" & Definitions, False), Nothing)
            Return (Contents, Stored, IO.File.Exists(Temp_Folder & "\" & Definitions))
        Finally
            IO.File.Delete(Temp_Folder & "\" & Definitions)
            IO.File.Delete(Home_Folder & "\" & Definitions)
        End Try
    End Function

    ' A licence as the program leaves it once read: its text in License_Contents, its computer
    ' name and serial upper-cased in License_ComputerName and License_ComputerSerialNumber, and
    ' the file, encrypted, in Home (unless Stored is False). Disposing restores the unlicensed
    ' state the other tests assume.
    Private Class Licence
        Implements IDisposable
        Private ReadOnly Admin_Group As String = "HKEY_LOCAL_MACHINE\" & Registry_Uninstall_32 & "\" & System_Name & "\AdminGroup"
        Private ReadOnly Saved_Group As Object = License_AdminGroup
        Private ReadOnly Saved_Silent As Boolean = Silent_Mode
        Private ReadOnly Saved_File As Byte() = If(IO.File.Exists(License_File), IO.File.ReadAllBytes(License_File), Nothing)

        Public Sub New(Name As String, Serial As String, Stored As Boolean)
            License_Contents = "[License]" & vbCrLf & "ComputerName = " & Name & vbCrLf & "ComputerSerialNumber = " & Serial & vbCrLf
            License_ComputerName = UCase(Name)
            License_ComputerSerialNumber = UCase(Serial)
            ' Process_License ends by storing the licence's admin group in the registry: given
            ' the stored one, it leaves the registry as it is.
            License_AdminGroup = Registry_Read(Admin_Group)
            Is_Licensed = False
            License_Temporary_Request = False
            IO.File.Delete(License_File)
            If Stored Then IO.File.WriteAllText(License_File, Encrypt_String(License_Contents), System.Text.Encoding.Unicode)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Saved_File Is Nothing Then IO.File.Delete(License_File) Else IO.File.WriteAllBytes(License_File, Saved_File)
            License_Contents = ""
            License_ComputerName = ""
            License_ComputerSerialNumber = ""
            License_AdminGroup = Saved_Group
            Is_Licensed = False
            License_Temporary_Request = False
            Silent_Mode = Saved_Silent
        End Sub
    End Class

End Class
