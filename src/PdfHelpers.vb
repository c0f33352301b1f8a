Imports iTextSharp.text

''' <summary>Gives the PDF the image of an img tag: a data: URI's bytes or the file that src names.</summary>
Public Class CustomImageTagProcessor
    Implements iTextSharp.tool.xml.ITagProcessor

    Public Function GetImage(ByVal src As String, ByVal h As System.util.INullValueDictionary(Of String, String), ByVal cprops As iTextSharp.text.html.simpleparser.ChainedProperties, ByVal doc As IDocListener) As Image Implements iTextSharp.text.html.simpleparser.IImageProvider.GetImage
        If src.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then
            Return Image.GetInstance(Convert.FromBase64String(src.Substring(src.IndexOf(","c) + 1)))
        End If
        Return Image.GetInstance(src)
    End Function
End Class
