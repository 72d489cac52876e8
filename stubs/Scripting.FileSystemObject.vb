' Stand-in for the Windows COM object Scripting.FileSystemObject (CreateObject in
' GlobalRoutines.vb), with its File, Folder, Drive and TextStream objects, on System.IO.
' Only the members the program calls. Paths keep the backslashes the program gives them
' (MONO_IOMAP=all maps them); the paths handed back are joined with "\" as on Windows.
' Text files: Unicode is UTF-16LE with its byte-order mark; ANSI maps each byte to one character
' (Latin-1), so Is_Unicode reads the first BOM byte of a Unicode file as character 255.

<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class Aux_Scripting_FileSystemObject

    ' A target ending in a separator is a folder: the file keeps its name there.
    Public Sub CopyFile(Source As String, Destination As String, Optional OverWriteFiles As Boolean = True)
        If Destination.EndsWith("\") Or Destination.EndsWith("/") Then Destination = Destination & GetFileName(Source)
        System.IO.File.Copy(Source, Destination, OverWriteFiles)
    End Sub

    Public Function CreateTextFile(FileName As String, Optional Overwrite As Boolean = True, Optional Unicode As Boolean = False) As Aux_Scripting_TextStream
        If Not Overwrite And System.IO.File.Exists(FileName) Then Throw New System.IO.IOException("File already exists: " & FileName)
        Return New Aux_Scripting_TextStream(FileName, 2, Unicode)
    End Function

    Public Function FileExists(FileSpec As String) As Boolean
        Return System.IO.File.Exists(FileSpec)
    End Function

    ' IOMode 1 reads, 2 writes, 8 appends. Format True (TristateTrue, -1) is Unicode.
    Public Function OpenTextFile(FileName As String, Optional IOMode As Integer = 1, Optional Create As Boolean = False, Optional Format As Object = 0) As Aux_Scripting_TextStream
        If Not System.IO.File.Exists(FileName) Then
            If Not Create Then Throw New System.IO.FileNotFoundException("File not found", FileName)
            System.IO.File.Create(FileName).Close()
        End If
        Return New Aux_Scripting_TextStream(FileName, IOMode, CInt(Format) = -1)
    End Function

    Public Function GetFile(FilePath As String) As Aux_Scripting_File
        If Not System.IO.File.Exists(FilePath) Then Throw New System.IO.FileNotFoundException("File not found", FilePath)
        Return New Aux_Scripting_File(FilePath)
    End Function

    Public Function GetFolder(FolderPath As String) As Aux_Scripting_Folder
        If Not System.IO.Directory.Exists(FolderPath) Then Throw New System.IO.DirectoryNotFoundException("Path not found: " & FolderPath)
        Return New Aux_Scripting_Folder(FolderPath)
    End Function

    Public Function GetFileName(Path As String) As String
        Dim Aux_Path = Path.TrimEnd("\"c, "/"c)
        Return Aux_Path.Substring(Aux_Path.LastIndexOfAny("\/".ToCharArray()) + 1)
    End Function

    ' "C:" for a drive letter; for a rooted Linux path, the mount point that holds it (the
    ' longest one that is a prefix of the path); "" otherwise.
    Public Function GetDriveName(Path As String) As String
        Dim Aux_Path = Path.Replace("\", "/")
        GetDriveName = ""
        If Mid(Aux_Path, 2, 1) = ":" Then Return Left(Aux_Path, 2)
        If Not Aux_Path.StartsWith("/") Then Return ""
        For Each Aux_Drive In System.IO.DriveInfo.GetDrives()
            Dim Aux_Root = Aux_Drive.Name.TrimEnd("/"c) & "/"
            If (Aux_Path & "/").StartsWith(Aux_Root) And Len(Aux_Drive.Name) > Len(GetDriveName) Then GetDriveName = Aux_Drive.Name
        Next
    End Function

    Public Function GetDrive(DriveSpec As String) As Aux_Scripting_Drive
        For Each Aux_Drive In System.IO.DriveInfo.GetDrives()
            If Aux_Drive.Name = DriveSpec Then Return New Aux_Scripting_Drive(Aux_Drive)
        Next
        Throw New System.IO.DriveNotFoundException("Drive not found: " & DriveSpec)
    End Function

    ' The folder part of a path: everything before its last "\" or "/".
    Friend Shared Function Aux_Parent_Path(Path As String) As String
        Return Path.Substring(0, Math.Max(0, Path.LastIndexOfAny("\/".ToCharArray())))
    End Function

End Class

Public Class Aux_Scripting_File

    Private Aux_Path As String

    Public Sub New(FilePath As String)
        Aux_Path = FilePath
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return Aux_Path
        End Get
    End Property

    ' Setting the name renames the file in its folder.
    Public Property Name As String
        Get
            Return New Aux_Scripting_FileSystemObject().GetFileName(Path)
        End Get
        Set(Value As String)
            Dim Aux_New_Path = Aux_Scripting_FileSystemObject.Aux_Parent_Path(Path) & "\" & Value
            System.IO.File.Move(Path, Aux_New_Path)
            Aux_Path = Aux_New_Path
        End Set
    End Property

    Public ReadOnly Property Size As Long
        Get
            Return New System.IO.FileInfo(Path).Length
        End Get
    End Property

    Public ReadOnly Property DateCreated As Date
        Get
            Return System.IO.File.GetCreationTime(Path)
        End Get
    End Property

    Public ReadOnly Property DateLastModified As Date
        Get
            Return System.IO.File.GetLastWriteTime(Path)
        End Get
    End Property

    ' There are no 8.3 names here: the short path is the path.
    Public ReadOnly Property ShortPath As String
        Get
            Return Path
        End Get
    End Property

    Public ReadOnly Property ParentFolder As Aux_Scripting_Folder
        Get
            Return New Aux_Scripting_Folder(Aux_Scripting_FileSystemObject.Aux_Parent_Path(Path))
        End Get
    End Property

    ' The FileSystemObject values (ReadOnly 1, Hidden 2, System 4, Archive 32) are those of
    ' System.IO.FileAttributes; 0 (Normal) is FileAttributes.Normal there.
    Public Property Attributes As Integer
        Get
            Dim Aux_Attributes = System.IO.File.GetAttributes(Path)
            If Aux_Attributes = System.IO.FileAttributes.Normal Then Return 0
            Return CInt(Aux_Attributes)
        End Get
        Set(Value As Integer)
            If Value = 0 Then Value = System.IO.FileAttributes.Normal
            System.IO.File.SetAttributes(Path, CType(Value, System.IO.FileAttributes))
        End Set
    End Property

End Class

Public Class Aux_Scripting_Folder

    Public ReadOnly Property Path As String

    Public Sub New(FolderPath As String)
        Path = FolderPath.TrimEnd("\"c, "/"c)
        If Path = "" Then Path = FolderPath
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return New Aux_Scripting_FileSystemObject().GetFileName(Path)
        End Get
    End Property

    Public ReadOnly Property DateLastModified As Date
        Get
            Return System.IO.Directory.GetLastWriteTime(Path)
        End Get
    End Property

    Public ReadOnly Property Files As System.Collections.Generic.List(Of Aux_Scripting_File)
        Get
            Dim Aux_List As New System.Collections.Generic.List(Of Aux_Scripting_File)
            For Each Aux_Entry In System.IO.Directory.GetFiles(Path)
                Aux_List.Add(New Aux_Scripting_File(Path & "\" & System.IO.Path.GetFileName(Aux_Entry)))
            Next
            Return Aux_List
        End Get
    End Property

    Public ReadOnly Property SubFolders As System.Collections.Generic.List(Of Aux_Scripting_Folder)
        Get
            Dim Aux_List As New System.Collections.Generic.List(Of Aux_Scripting_Folder)
            For Each Aux_Entry In System.IO.Directory.GetDirectories(Path)
                Aux_List.Add(New Aux_Scripting_Folder(Path & "\" & System.IO.Path.GetFileName(Aux_Entry)))
            Next
            Return Aux_List
        End Get
    End Property

End Class

Public Class Aux_Scripting_Drive

    Private ReadOnly Aux_Drive As System.IO.DriveInfo

    Public Sub New(Drive As System.IO.DriveInfo)
        Aux_Drive = Drive
    End Sub

    Public ReadOnly Property TotalSize As Long
        Get
            Return Aux_Drive.TotalSize
        End Get
    End Property

    ' The space available to the current user, as on Windows.
    Public ReadOnly Property FreeSpace As Long
        Get
            Return Aux_Drive.AvailableFreeSpace
        End Get
    End Property

End Class

Public Class Aux_Scripting_TextStream

    Private Aux_Reader As System.IO.StreamReader
    Private Aux_Writer As System.IO.StreamWriter

    ' IOMode 1 reads, 2 writes (from empty), 8 appends. The byte-order mark of a Unicode file is
    ' written only when the file is empty, so appending keeps a single one.
    Public Sub New(FileName As String, IOMode As Integer, Unicode As Boolean)
        Dim Aux_Encoding As System.Text.Encoding
        If Unicode Then
            Aux_Encoding = New System.Text.UnicodeEncoding(False, True)
        Else
            Aux_Encoding = System.Text.Encoding.GetEncoding(28591)
        End If
        If IOMode = 1 Then
            Aux_Reader = New System.IO.StreamReader(New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite), Aux_Encoding, False)
        Else
            Dim Aux_Mode = If(IOMode = 8, System.IO.FileMode.Append, System.IO.FileMode.Create)
            Aux_Writer = New System.IO.StreamWriter(New System.IO.FileStream(FileName, Aux_Mode, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite), Aux_Encoding)
            Aux_Writer.AutoFlush = True
        End If
    End Sub

    Public ReadOnly Property AtEndOfStream As Boolean
        Get
            Return Aux_Reader.Peek() = -1
        End Get
    End Property

    Public Function Read(Characters As Integer) As String
        Dim Aux_Buffer(Characters - 1) As Char
        Return New String(Aux_Buffer, 0, Aux_Reader.ReadBlock(Aux_Buffer, 0, Characters))
    End Function

    Public Function ReadLine() As String
        Return Aux_Reader.ReadLine()
    End Function

    Public Sub Write(Text As String)
        Aux_Writer.Write(Text)
    End Sub

    Public Sub WriteLine(Text As String)
        Aux_Writer.Write(Text & vbCrLf)
    End Sub

    Public Sub Close()
        If Aux_Reader IsNot Nothing Then Aux_Reader.Close()
        If Aux_Writer IsNot Nothing Then Aux_Writer.Close()
    End Sub

End Class
