Namespace My.Resources
    ''' <summary>Strongly typed access to the ribbon label strings (WMRibbon.resx).</summary>
    Friend Class WMRibbon
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>The cached ResourceManager of ExcelAddIn1.WMRibbon.</summary>
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ExcelAddIn1.WMRibbon", GetType(WMRibbon).Assembly)
                Return resourceMan
            End Get
        End Property
    End Class
End Namespace
