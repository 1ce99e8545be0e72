Module Globals
    ''' <summary>
    ''' The Inventor application, kept by the add-in server from Activate to Deactivate.
    ''' </summary>
    Public g_inventorApplication As Inventor.Application
End Module
