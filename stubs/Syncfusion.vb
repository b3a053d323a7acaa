' Stand-in for Syncfusion.Pdf, Syncfusion.Pdf.Graphics and Syncfusion.Licensing, which are not served here.
' Only the members that the program calls; the PDF itself is written by PdfPig. No licence key is valid
' for it: RegisterLicense accepts none, and every page it saves carries a line saying so.

Namespace Syncfusion.Licensing
    Public Class SyncfusionLicenseProvider
        Public Shared Sub RegisterLicense(licenseKey As String)
            ' No key is accepted: the documents stay marked as made without a valid licence.
        End Sub
    End Class
End Namespace

Namespace Syncfusion.Pdf
    Public Class PdfDocument
        Public ReadOnly Property Pages As New PdfPageCollection

        Public Sub Save(fileName As String)
            Dim builder As New PdfDocumentBuilder
            Dim helvetica = builder.AddStandard14Font(Standard14Font.Helvetica)
            For Each page As PdfPage In Pages.Items
                Dim pageBuilder = builder.AddPage(PageSize.A4)
                Dim height = pageBuilder.PageSize.Height
                For Each drawn In page.Graphics.Texts
                    ' Syncfusion measures from the top left corner, PDF from the bottom left.
                    pageBuilder.AddText(drawn.Item1, drawn.Item2.Size, New PdfPoint(drawn.Item3.X, height - drawn.Item3.Y - drawn.Item2.Size), helvetica)
                Next
                pageBuilder.AddText("Created without a valid Syncfusion licence", 8, New PdfPoint(10, 10), helvetica)
            Next
            IO.File.WriteAllBytes(fileName, builder.Build())
        End Sub

        Public Sub Close(completely As Boolean)
            Pages.Items.Clear()
        End Sub
    End Class

    Public Class PdfPageCollection
        Friend ReadOnly Items As New List(Of PdfPage)

        Public Function Add() As PdfPage
            Dim page As New PdfPage
            Items.Add(page)
            Return page
        End Function
    End Class

    Public Class PdfPage
        Public ReadOnly Property Graphics As New Graphics.PdfGraphics
    End Class
End Namespace

Namespace Syncfusion.Pdf.Graphics
    Public Class PdfGraphics
        Friend ReadOnly Texts As New List(Of Tuple(Of String, PdfFont, PointF))

        Public Sub DrawString(s As String, font As PdfFont, brush As PdfBrush, point As PointF)
            Texts.Add(Tuple.Create(s, font, point))
        End Sub
    End Class

    Public MustInherit Class PdfFont
        Public Property Size As Single
    End Class

    Public Enum PdfFontFamily
        Helvetica
    End Enum

    Public Class PdfStandardFont
        Inherits PdfFont

        Public Sub New(fontFamily As PdfFontFamily, size As Single)
            Me.Size = size
        End Sub
    End Class

    Public Class PdfBrush
    End Class

    Public Class PdfBrushes
        Public Shared ReadOnly Property Black As New PdfBrush
    End Class
End Namespace
