Namespace My.Resources
    ''' <summary>
    ''' The program's resources from My Project\Resources.resx, read as My.Resources.
    ''' </summary>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' The icon of the AskBox confirmations.
        ''' </summary>
        Friend ReadOnly Property Ask() As System.Drawing.Icon
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("DPMK.Resources", GetType(Resources).Assembly)
                Return CType(resourceMan.GetObject("Ask"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
