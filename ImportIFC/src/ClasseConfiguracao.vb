''' <summary>
''' Options of the "Definitions" tab.
''' </summary>
Public Class ClasseConfiguracao
    Public Enum TipoEstruturaImportacao
        Assembly
        MultiBodyPart
        CompositePart
    End Enum

    ''' <summary>
    ''' With DeflectionAngle, copied into the IFC model's factors before ClasseXBim creates its
    ''' geometry context.
    ''' </summary>
    Public Property Precision As Double
    Public Property DeflectionAngle As Double
    Public Property IncludeProperties As Boolean
    Public Property EstruturaImportacao As TipoEstruturaImportacao
End Class
