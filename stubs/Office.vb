' Stand-in for Microsoft.Office.Interop.Word and Microsoft.Office.Interop.Excel: Word and Excel are host
' programs and there is no COM here. Only the members that the program calls; the PDF export hands the
' opened file to LibreOffice (soffice --headless --convert-to pdf).
Namespace Microsoft.Office.Interop
    ' The files open in one Word or Excel instance; the last one opened is the active one.
    Public Class OfficeFiles(Of T As OfficeFile)
        Friend ReadOnly Items As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return Items(index - 1)
            End Get
        End Property

        Friend Function Add(file As T) As T
            file.Closing = Sub() Items.Remove(file)
            Items.Add(file)
            Return file
        End Function
    End Class

    Public MustInherit Class OfficeFile
        Private ReadOnly SourceFile As String
        Friend Closing As Action

        Protected Sub New(fileName As String)
            SourceFile = fileName.Replace("\", "/")
            ' A missing file gives FileNotFoundException in this stub, while Word and Excel raise
            ' a COMException.
            If Not IO.File.Exists(SourceFile) Then Throw New IO.FileNotFoundException(fileName)
        End Sub

        ' Converts the file with LibreOffice and puts the PDF at outputFile; throws when nothing comes out.
        Protected Sub ExportPdf(outputFile As String)
            Dim outDir = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
            Dim profile = New Uri(outDir & "-profile").AbsoluteUri
            Dim start As New ProcessStartInfo("soffice", String.Format("-env:UserInstallation={0} --headless --convert-to pdf --outdir ""{1}"" ""{2}""", profile, outDir, SourceFile)) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using soffice = Process.Start(start)
                soffice.StandardError.ReadToEndAsync()
                soffice.StandardOutput.ReadToEnd()
                soffice.WaitForExit()
            End Using
            Dim pdf = IO.Path.Combine(outDir, IO.Path.GetFileNameWithoutExtension(SourceFile) & ".pdf")
            If Not IO.File.Exists(pdf) Then Throw New IO.IOException("LibreOffice could not convert " & SourceFile)
            IO.File.Copy(pdf, outputFile.Replace("\", "/"), True)
            IO.Directory.Delete(outDir, True)
            IO.Directory.Delete(outDir & "-profile", True)
        End Sub

        ''' <summary>
        ''' SaveChanges is ignored and nothing is written back to the file here, whereas the Office
        ''' Close can save the changes first.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            Closing()
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Word
    Public Enum WdExportFormat
        wdExportFormatPDF = 17
    End Enum

    Public Class Application
        Public ReadOnly Property Documents As New Documents

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Documents.Items.LastOrDefault()
            End Get
        End Property

        Public Sub Quit(Optional SaveChanges As Object = Nothing)
            Documents.Items.Clear()
        End Sub
    End Class

    Public Class Documents
        Inherits OfficeFiles(Of Document)

        Public Function Open(FileName As String) As Document
            Return Add(New Document(FileName))
        End Function
    End Class

    Public Class Document
        Inherits OfficeFile

        Friend Sub New(fileName As String)
            MyBase.New(fileName)
        End Sub

        ''' <summary>
        ''' ExportFormat is ignored, so every export is PDF here, while Word writes XPS for
        ''' wdExportFormatXPS.
        ''' </summary>
        Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat)
            ExportPdf(OutputFileName)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum

    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
    End Enum

    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Workbooks.Items.LastOrDefault()
            End Get
        End Property

        Public Sub Quit()
            Workbooks.Items.Clear()
        End Sub
    End Class

    Public Class Workbooks
        Inherits OfficeFiles(Of Workbook)

        Public Function Open(Filename As String) As Workbook
            Return Add(New Workbook(Filename))
        End Function
    End Class

    Public Class Workbook
        Inherits OfficeFile

        Friend Sub New(fileName As String)
            MyBase.New(fileName)
        End Sub

        ''' <summary>
        ''' Type and Quality are ignored: the output is always PDF at LibreOffice's own quality.
        ''' </summary>
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Filename As String, Quality As XlFixedFormatQuality)
            ExportPdf(Filename)
        End Sub
    End Class
End Namespace
