' Runs an analysis on each package listed in the semicolon-separated License_PackagesToReport
' value, inside an indented log section.
Option Strict On
Option Explicit On
Option Infer Off

Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.DateTime
Imports System.Globalization.CultureInfo
Imports System.Environment


Partial Module LocalRoutines

  '--------------------------------------------------------------------------------
  Public Sub Process_Analysis_Requests()
    '--------------------------------------------------------------------------------

    Log_Separator()
    Detail_Feedback(Get_Text("Processing Analysis Requests"))
    ' This indent is undone at the end of the sub, so any early exit added between them would
    ' leave the log indented.
    Log_Indent("+")

    For Each Aux_Package_Name As Object In Split_List(License_PackagesToReport, ";")
      Analyze_Application(Aux_Package_Name)
    Next

    ' The bar moves only once all packages are analyzed.
    Advance_ProgressBar(5)
    Log_Indent("-")
  End Sub

End Module
