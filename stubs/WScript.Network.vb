' Stand-in for the Windows COM object WScript.Network (CreateObject in GlobalRoutines.vb): the
' user's domain, and the printer connections of GlobalRoutines.Registry.vb.

<System.Runtime.InteropServices.ProgId("WScript.Network")>
Public Class Aux_WScript_Network

    ' %UserDomain% when it is set, else the machine's domain, else WORKGROUP.
    Public ReadOnly Property UserDomain As String
        Get
            Dim Aux_Domain = System.Environment.GetEnvironmentVariable("UserDomain")
            If String.IsNullOrEmpty(Aux_Domain) Then Aux_Domain = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName
            If String.IsNullOrEmpty(Aux_Domain) Or Aux_Domain = "(none)" Then Aux_Domain = "WORKGROUP"
            Return Aux_Domain
        End Get
    End Property

    ' Printers are devices of the Windows host; there are none to connect, set or remove here.
    Public Sub AddWindowsPrinterConnection(PrinterPath As String)
    End Sub

    Public Sub SetDefaultPrinter(PrinterName As String)
    End Sub

    Public Sub RemovePrinterConnection(Name As String, Optional Force As Boolean = False, Optional UpdateProfile As Boolean = False)
    End Sub

End Class
