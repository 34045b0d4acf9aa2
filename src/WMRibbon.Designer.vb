Namespace My.Resources
    ''' <summary>Strongly typed access to the ribbon label strings (WMRibbon.resx).</summary>
    Friend Class WMRibbon
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        ''' <summary>The cached ResourceManager of ExcelAddIn1.WMRibbon.</summary>
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("ExcelAddIn1.WMRibbon", GetType(WMRibbon).Assembly)
                Return resourceMan
            End Get
        End Property

        ''' <summary>Culture for lookups through this class; Nothing uses the current UI culture.</summary>
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
    End Class
End Namespace
