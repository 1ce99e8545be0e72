''' <summary>
''' State shared by the form and the import: the options and the file and folder names.
''' </summary>
Module ModuloGeral
    Public ClassConfig As New ClasseConfiguracao
    Public DiretorioSaida As String
    Public IFCFileName As String
    Public DirIFCFile As String
    Public IFCSourcePath As String
    Public IFCUserPath As String
End Module
