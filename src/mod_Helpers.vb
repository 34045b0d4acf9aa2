''' <summary>
''' Helpers that ThisAddIn, AddInUtilities and Ribbon2 share.
''' </summary>
Module mod_Helpers

    ''' <summary>
    ''' True while Shift is held. The argument is not used.
    ''' </summary>
    Public Function IsShiftKeyDown(ByVal reserved As Long) As Boolean
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    ''' <summary>
    ''' A workbook of this program carries the document member appId (late-bound, non-empty).
    ''' Any other object, and any error, gives False.
    ''' </summary>
    Public Function isAlveNoWorkbook(ByVal wb As Object) As Boolean
        Try
            Return CStr(wb.appId) <> ""
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True, with the object handed back in app, when the PDFforge PDF component can be created.
    ''' </summary>
    Public Function PDFforge_Exists(ByRef app As Object) As Boolean
        Try
            app = CreateObject("PDFCreator.JobQueue")
            Return app IsNot Nothing
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
