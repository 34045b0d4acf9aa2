''' <summary>
''' An empty form: AddInUtilities.arrangeWindows creates it to read the screen's DPI.
''' </summary>
Public Class frm_Empty
    Inherits System.Windows.Forms.Form
End Class
