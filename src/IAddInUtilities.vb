''' <summary>
''' Exposes to COM the operations and project-selection properties that callers outside .NET can
''' invoke on the add-in's automation object.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
Public Interface IAddInUtilities
    Sub ImportData()
    Sub changeRibbon()
    Sub openWorkbook(ByVal excelSheetFullName As String)
    Sub arrangeWindows()
    ReadOnly Property projectNames() As String()
    Property projectIndex() As Integer
    Sub CodeButtonSet(ByVal codeShort As String)
    Function loadProjectData() As Boolean

End Interface
