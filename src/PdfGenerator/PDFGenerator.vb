Namespace Cylaza.Mediware.PdfGenerator
    ''' <summary>
    ''' Turns SourceHtmlString into a PDF with wkhtmltopdf and sends it as the whole response.
    ''' </summary>
    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""

        ''' <summary>
        ''' Why the last PDF could not be made; empty after a successful download.
        ''' </summary>
        Public Property ErrorString As String = ""

        ''' <summary>
        ''' Sends the PDF as an attachment under that file name (shown in the browser where DisplayInline
        ''' is True), with none of the page's HTML after it. When it cannot be made, nothing is sent and
        ''' ErrorString says why.
        ''' </summary>
        Public Sub GenerateAndDownloadPdf(ByVal FileName As String, ByVal DisplayInline As Boolean, ByVal Landscape As Boolean)
            ErrorString = ""
            Dim Pdf As Byte()
            Try
                Pdf = ConvertToPdf(Landscape)
            Catch ex As Exception
                ErrorString = "PDF generation failed: " & ex.Message
                Return
            End Try
            Dim Response As HttpResponse = HttpContext.Current.Response
            Response.Clear()
            Response.ContentType = "application/pdf"
            Response.AddHeader("Content-Disposition", If(DisplayInline, "inline", "attachment") & "; filename=""" & FileName & """")
            Response.BinaryWrite(Pdf)
            Response.Flush()
            Response.SuppressContent = True
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Sub

        Private Function ConvertToPdf(ByVal Landscape As Boolean) As Byte()
            Dim Info As New ProcessStartInfo("wkhtmltopdf", "-q" & If(Landscape, " -O Landscape", "") & " --encoding utf-8 - -")
            Info.UseShellExecute = False
            Info.RedirectStandardInput = True
            Info.RedirectStandardOutput = True
            Info.RedirectStandardError = True
            Info.EnvironmentVariables("QT_QPA_PLATFORM") = "offscreen"
            Using Converter As Process = Process.Start(Info)
                Dim ErrorText = Converter.StandardError.ReadToEndAsync()
                Dim Output As New MemoryStream
                Dim Reading = Converter.StandardOutput.BaseStream.CopyToAsync(Output)
                Dim Source As Byte() = System.Text.Encoding.UTF8.GetBytes(SourceHtmlString)
                Converter.StandardInput.BaseStream.Write(Source, 0, Source.Length)
                Converter.StandardInput.Close()
                Reading.Wait()
                Converter.WaitForExit()
                If Converter.ExitCode <> 0 OrElse Output.Length = 0 Then
                    Throw New Exception("wkhtmltopdf exited with code " & Converter.ExitCode & ": " & ErrorText.Result.Trim)
                End If
                Return Output.ToArray()
            End Using
        End Function
    End Class
End Namespace
