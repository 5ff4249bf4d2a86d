' Stand-in for the hospital system's PDF library (Cylaza.Mediware.PdfGenerator), which cannot be
' had here: it hands the HTML to wkhtmltopdf and returns the PDF's bytes.
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Namespace Cylaza.Mediware.PdfGenerator

    Public Class PdfGeneratorProperties
        Public SourceHtmlString As String = ""
        ''' <summary>
        ''' Empty after a good render, else what went wrong.
        ''' </summary>
        Public ErrorString As String = ""
        Public DebugMode As Boolean
    End Class

    Public Class PDFGenerator
        Inherits PdfGeneratorProperties

        ''' <summary>
        ''' Renders SourceHtmlString to PDF with wkhtmltopdf (the WKHTMLTOPDF environment value,
        ''' else wkhtmltopdf on the path). On failure ErrorString is set and no bytes are returned.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal quiet As Boolean) As Byte()
            Dim htmlFile As String = Path.GetTempFileName() & ".html"
            Dim pdfFile As String = Path.ChangeExtension(htmlFile, ".pdf")
            Try
                File.WriteAllText(htmlFile, SourceHtmlString, Encoding.UTF8)
                Dim startInfo As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("WKHTMLTOPDF"), "wkhtmltopdf"),
                    If(quiet, "--quiet ", "") & "--encoding utf-8 """ & htmlFile & """ """ & pdfFile & """")
                startInfo.UseShellExecute = False
                startInfo.RedirectStandardError = True
                Using process As Process = Process.Start(startInfo)
                    Dim errors As String = process.StandardError.ReadToEnd()
                    process.WaitForExit()
                    If process.ExitCode <> 0 Or Not File.Exists(pdfFile) Then
                        ErrorString = "wkhtmltopdf exited with " & process.ExitCode & ": " & errors
                        Return New Byte() {}
                    End If
                End Using
                ErrorString = ""
                Return File.ReadAllBytes(pdfFile)
            Catch ex As Exception
                ErrorString = ex.Message
                Return New Byte() {}
            Finally
                File.Delete(htmlFile)
                File.Delete(pdfFile)
            End Try
        End Function
    End Class

End Namespace
