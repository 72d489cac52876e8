' Stand-in for My.Computer.FileSystem: the members the program calls (GlobalRoutines.FileDeletion.vb
' and GlobalRoutines.FileOperations.vb). This machine's VB runtime fails CopyFile and DeleteFile
' with UI options (DirectoryNotFoundException), so those two work on System.IO; the others are
' handed on to the runtime's Microsoft.VisualBasic.FileIO.FileSystem.

Namespace My

    Partial Class MyComputer

        Public Shadows ReadOnly Property FileSystem As Aux_My_FileSystem
            Get
                Return New Aux_My_FileSystem
            End Get
        End Property

    End Class

    Public Class Aux_My_FileSystem

        ' Only errors would be shown on Windows, and no confirmation, so an existing target is
        ' overwritten.
        Public Sub CopyFile(SourceFileName As String, DestinationFileName As String, ShowUI As Microsoft.VisualBasic.FileIO.UIOption, OnUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption)
            System.IO.File.Copy(SourceFileName, DestinationFileName, True)
        End Sub

        ' There is no Recycle Bin here: the file is deleted either way.
        Public Sub DeleteFile(File As String, ShowUI As Microsoft.VisualBasic.FileIO.UIOption, Recycle As Microsoft.VisualBasic.FileIO.RecycleOption)
            If Not System.IO.File.Exists(File) Then Throw New System.IO.FileNotFoundException("File not found", File)
            System.IO.File.Delete(File)
        End Sub

        Public Sub CopyFile(SourceFileName As String, DestinationFileName As String, Overwrite As Boolean)
            Microsoft.VisualBasic.FileIO.FileSystem.CopyFile(SourceFileName, DestinationFileName, Overwrite)
        End Sub

        Public Sub CopyDirectory(SourceDirectoryName As String, DestinationDirectoryName As String, Overwrite As Boolean)
            Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(SourceDirectoryName, DestinationDirectoryName, Overwrite)
        End Sub

        Public Sub CreateDirectory(Directory As String)
            Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(Directory)
        End Sub

        Public Sub DeleteDirectory(Directory As String, ShowUI As Microsoft.VisualBasic.FileIO.UIOption, Recycle As Microsoft.VisualBasic.FileIO.RecycleOption, OnUserCancel As Microsoft.VisualBasic.FileIO.UICancelOption)
            Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(Directory, ShowUI, Recycle, OnUserCancel)
        End Sub

        ' The runtime hands back paths joined with "/", while the program takes the file name
        ' after the last "\" (Copy_File): the names are joined to the folder with "\", as on
        ' Windows. The program only searches the top level of a folder.
        Public Function GetFiles(Directory As String, SearchType As Microsoft.VisualBasic.FileIO.SearchOption, ParamArray Wildcards() As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim Aux_List As New System.Collections.Generic.List(Of String)
            For Each Aux_File In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(Directory, SearchType, Wildcards)
                Aux_List.Add(Directory.TrimEnd("\"c, "/"c) & "\" & System.IO.Path.GetFileName(Aux_File))
            Next
            Return Aux_List.AsReadOnly()
        End Function

    End Class

End Namespace
