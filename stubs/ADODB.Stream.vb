' Stand-in for the Windows COM object ADODB.Stream (CreateObject in PackageReviewRoutines.vb), as
' a text stream: Open, WriteText, then SaveToFile writes the text in Charset with its byte-order
' mark ("utf-8", or the default "Unicode": UTF-16LE), as ADO does.

<System.Runtime.InteropServices.ProgId("ADODB.Stream")>
Public Class Aux_ADODB_Stream

    Private Aux_Text As String = ""

    ' 1 is binary (ADO's default), 2 text; the program sets 2 and only writes text.
    Public Property [Type] As Integer = 1
    Public Property Charset As String = "Unicode"

    Public Sub Open()
        Aux_Text = ""
    End Sub

    Public Sub WriteText(Data As String)
        Aux_Text = Aux_Text & Data
    End Sub

    ' Options 1 (the default) refuses an existing file, 2 overwrites it.
    Public Sub SaveToFile(FileName As String, Optional Options As Integer = 1)
        If Options <> 2 And System.IO.File.Exists(FileName) Then Throw New System.IO.IOException("File already exists: " & FileName)
        Using Aux_Writer As New System.IO.StreamWriter(FileName, False, System.Text.Encoding.GetEncoding(Charset))
            Aux_Writer.Write(Aux_Text)
        End Using
    End Sub

    Public Sub Close()
        Aux_Text = ""
    End Sub

End Class
