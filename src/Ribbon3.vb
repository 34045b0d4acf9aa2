''' <summary>
''' Wires the Office ribbon's load event, DropDown1 selection changes and Button1 clicks to handlers
''' whose bodies are empty, so none of these events has any effect here.
''' </summary>
Public Class Ribbon3

    Private Sub Ribbon3_Load(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonUIEventArgs) Handles MyBase.Load

    End Sub

    Private Sub DropDown1_SelectionChanged(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles DropDown1.SelectionChanged

    End Sub

    Private Sub Button1_Click(sender As Object, e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles Button1.Click

    End Sub
End Class
