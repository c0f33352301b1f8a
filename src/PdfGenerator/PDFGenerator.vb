Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.html.simpleparser
Imports iTextSharp.text.pdf

Namespace Cylaza.Sysatro.PdfGenerator

    ''' <summary>Turns an HTML string into a PDF document; a failure leaves its message in ErrorString.</summary>
    Public Class PDFGenerator
        Public Property SourceHtmlString As String = ""
        Public Property ErrorString As String = ""

        ''' <summary>
        ''' Converts SourceHtmlString into PDF bytes with 30-point margins on every side; a portrait
        ''' value of False rotates the A4 or Letter page to landscape. On any exception it returns
        ''' Nothing and puts the message in ErrorString, which is emptied first so an earlier
        ''' failure does not linger.
        ''' </summary>
        Public Function GeneratePdfDocument(ByVal portrait As Boolean, ByVal a4 As Boolean) As Byte()
            ErrorString = ""
            Try
                Dim size As Rectangle = If(a4, PageSize.A4, PageSize.Letter)
                Dim doc As New Document(If(portrait, size, size.Rotate()), 30, 30, 30, 30)
                Using output As New MemoryStream()
                    PdfWriter.GetInstance(doc, output)
                    doc.Open()
                    For Each element As IElement In HtmlWorker.ParseToList(New StringReader(SourceHtmlString), New StyleSheet())
                        doc.Add(element)
                    Next
                    ' Close finishes the document into the stream before ToArray reads the bytes.
                    ' A MemoryStream still yields its contents after it has been closed.
                    doc.Close()
                    Return output.ToArray()
                End Using
            Catch ex As Exception
                ErrorString = ex.Message
                Return Nothing
            End Try
        End Function
    End Class

End Namespace
