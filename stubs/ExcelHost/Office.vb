' Stand-in for office.dll (Microsoft.Office.Core): ribbon interfaces and command bars, only what the add-in calls.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ByVal ControlID As String)
        Sub ActivateTab(ByVal ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
        ReadOnly Property Context As Object
    End Interface

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDUI = 2
    End Enum

    Public Class LanguageSettings
        ''' <summary>German UI, as the add-in's texts.</summary>
        Default Public ReadOnly Property LanguageID(ByVal Id As MsoAppLanguageID) As Integer
            Get
                ' Gives 1031 for whatever Id is asked, while Office returns the language it
                ' actually has for that setting.
                Return 1031
            End Get
        End Property
    End Class

    Public Class CommandBars
        Private ReadOnly bars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase)
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                Dim name As String = CStr(Index)
                ' An unknown name creates an empty bar here, while Office raises an error.
                If Not bars.ContainsKey(name) Then bars(name) = New CommandBar With {.Name = name}
                Return bars(name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public Property Name As String
        Public Property Height As Integer = 150
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Implements IEnumerable
        Friend ReadOnly List As New List(Of CommandBarControl)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>Before is 1-based, as in Office; Temporary controls are all this stand-in has.</summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing,
                            Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            ' Id and Parameter are ignored, so a built-in control cannot be added by its Id as in
            ' Office.
            Dim c As CommandBarControl = If(CInt(If(Type, 1)) = MsoControlType.msoControlPopup, New CommandBarPopup, New CommandBarButton)
            Dim pos As Integer = If(TypeOf Before Is Integer, CInt(Before) - 1, List.Count)
            List.Insert(Math.Max(0, Math.Min(pos, List.Count)), c)
            Return c
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator()
        End Function
    End Class

    Public Class CommandBarControl
        Public Property Caption As String
        Public Property Tag As String
        Public Property BeginGroup As Boolean
        Public Property Enabled As Boolean = True
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Friend Sub DoClick()
            RaiseEvent Click(Me, False)
        End Sub
    End Class
End Namespace
