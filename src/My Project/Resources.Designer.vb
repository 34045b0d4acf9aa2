Namespace My.Resources
    ''' <summary>Strongly typed access to the project resources (My Project/Resources.resx).</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>The cached ResourceManager of ExcelAddIn1.Resources.</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ExcelAddIn1.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        ''' <summary>32x32 image of the code button when the code has no own image.</summary>
        Friend ReadOnly Property olympics32() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("olympics32"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
