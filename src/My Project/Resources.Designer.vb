'------------------------------------------------------------------------------
' Strongly typed access to My Project\Resources.resx (written by hand: the command-line
' build does not generate it).
'------------------------------------------------------------------------------
Namespace My.Resources
    Friend Module Resources
        Private Resource_Manager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Resource_Manager Is Nothing Then
                    Resource_Manager = New Global.System.Resources.ResourceManager("PCAutoUpdate.Resources", GetType(Resources).Assembly)
                End If
                Return Resource_Manager
            End Get
        End Property

        Friend ReadOnly Property MainLogo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("MainLogo"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Purchase() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Purchase"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
