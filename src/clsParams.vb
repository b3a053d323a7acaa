''' <summary>
''' The settings of the program's .config (appSettings), read by get_params.
''' </summary>
Public Class clsParams
    Public Connectionstring_EDOKA As String
    Public EntryPoint_IL As String
    Public TempDir As String
    Public TempDirOffice As String
    Public Demo As String
    ''' <summary>Document type numbers whose Office files are archived as they are, not as PDF.</summary>
    Public AsOffice As New List(Of String)

    Public Sub get_params()
        Dim settings = System.Configuration.ConfigurationManager.AppSettings
        Connectionstring_EDOKA = settings("Connectionstring_EDOKA")
        EntryPoint_IL = settings("EntryPoint_IL")
        TempDir = settings("TempDir")
        TempDirOffice = settings("TempDirOffice")
        Demo = settings("Demo")
        AsOffice = settings("AsOffice").Split(","c).Select(Function(typ) typ.Trim()).ToList()
    End Sub
End Class
