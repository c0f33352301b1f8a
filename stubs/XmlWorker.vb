' Stand-in for iTextSharp's XMLWorker (iTextSharp.tool.xml), which no package registry here serves.
' It holds only the members that btnprintIndex_ServerClick calls: the pipeline it builds resolves the
' CSS into an HtmlWorker style sheet, hands <img> to the "img" tag processor and lets iTextSharp.LGPLv2.Core's
' HtmlWorker turn the HTML into the elements that it adds to the document.
Imports System.IO
Imports System.Text.RegularExpressions
Imports iTextSharp.text
Imports iTextSharp.text.html.simpleparser
Imports iTextSharp.text.pdf
Imports System.util

Namespace iTextSharp.tool.xml

    Public Interface IPipeline
        Sub Process(ByVal html As String, ByVal style As StyleSheet, ByVal props As INullValueDictionary(Of String, Object))
    End Interface

    ''' <summary>A tag processor; the only tag replaced here is img, which yields the image of its src.</summary>
    Public Interface ITagProcessor
        Inherits IImageProvider
    End Interface

    Public Class XMLWorkerHelper
        Public Shared Function GetCSS(ByVal stream As Stream) As css.ICssFile
            Using reader As New StreamReader(stream)
                Return New css.CssFile(reader.ReadToEnd())
            End Using
        End Function
    End Class

    Public Class XMLWorker
        Friend ReadOnly Pipeline As IPipeline

        Public Sub New(ByVal pipeline As IPipeline, ByVal parseHtml As Boolean)
            Me.Pipeline = pipeline
        End Sub
    End Class

End Namespace

Namespace iTextSharp.tool.xml.css

    Public Interface ICssFile
        ReadOnly Property Text As String
    End Interface

    Friend Class CssFile
        Implements ICssFile
        Private ReadOnly css As String

        Public Sub New(ByVal css As String)
            Me.css = css
        End Sub

        Public ReadOnly Property Text As String Implements ICssFile.Text
            Get
                Return css
            End Get
        End Property
    End Class

    Public Interface ICSSResolver
        Sub ApplyTo(ByVal style As StyleSheet)
    End Interface

    ''' <summary>Turns the rules of the added CSS files (tag and .class selectors) into HtmlWorker styles.</summary>
    Public Class StyleAttrCSSResolver
        Implements ICSSResolver
        Private ReadOnly files As New List(Of ICssFile)

        Public Sub AddCss(ByVal file As ICssFile)
            files.Add(file)
        End Sub

        Public Sub ApplyTo(ByVal style As StyleSheet) Implements ICSSResolver.ApplyTo
            For Each file As ICssFile In files
                Dim text As String = Regex.Replace(file.Text, "/\*.*?\*/", "", RegexOptions.Singleline)
                For Each rule As Match In Regex.Matches(text, "([^{}]+)\{([^}]*)\}")
                    For Each selector As String In rule.Groups(1).Value.Split(","c)
                        Dim name As String = selector.Trim()
                        For Each decl As String In rule.Groups(2).Value.Split(";"c)
                            Dim pair As String() = decl.Split(New Char() {":"c}, 2)
                            If pair.Length < 2 Then Continue For
                            ' Only bare tag names and .class selectors are kept here; compound, id
                            ' and descendant selectors are dropped, which the real resolver does
                            ' not do.
                            If name.StartsWith(".") Then
                                style.LoadStyle(name.Substring(1), pair(0).Trim().ToLowerInvariant(), pair(1).Trim())
                            ElseIf Regex.IsMatch(name, "^[a-zA-Z0-9]+$") Then
                                style.LoadTagStyle(name.ToLowerInvariant(), pair(0).Trim().ToLowerInvariant(), pair(1).Trim())
                            End If
                        Next
                    Next
                Next
            Next
        End Sub
    End Class

End Namespace

Namespace iTextSharp.tool.xml.html

    Public Interface ITagProcessorFactory
        Function GetProcessor(ByVal tag As String) As ITagProcessor
    End Interface

    Public Class DefaultTagProcessorFactory
        Implements ITagProcessorFactory
        Private ReadOnly processors As New Dictionary(Of String, ITagProcessor)(StringComparer.OrdinalIgnoreCase)

        Public Sub RemoveProcessor(ByVal tag As String)
            processors.Remove(tag)
        End Sub

        Public Sub AddProcessor(ByVal tag As String, ByVal processor As ITagProcessor)
            processors(tag) = processor
        End Sub

        ''' <summary>
        ''' An unregistered tag gives Nothing in this stub, where the real factory throws
        ''' NoTagProcessorException.
        ''' </summary>
        Public Function GetProcessor(ByVal tag As String) As ITagProcessor Implements ITagProcessorFactory.GetProcessor
            Dim processor As ITagProcessor = Nothing
            processors.TryGetValue(tag, processor)
            Return processor
        End Function
    End Class

    Public Class Tags
        ''' <summary>
        ''' In the real library this factory comes filled with processors for the supported HTML
        ''' tags; this stub returns an empty one, so only processors the caller adds exist.
        ''' </summary>
        Public Shared Function GetHtmlTagProcessorFactory() As ITagProcessorFactory
            Return New DefaultTagProcessorFactory()
        End Function
    End Class

End Namespace

Namespace iTextSharp.tool.xml.pipeline.html

    Public Class HtmlPipelineContext
        Friend TagFactory As iTextSharp.tool.xml.html.ITagProcessorFactory

        Public Sub New(ByVal cssAppliers As Object)
        End Sub

        Public Function SetTagFactory(ByVal factory As iTextSharp.tool.xml.html.ITagProcessorFactory) As HtmlPipelineContext
            TagFactory = factory
            Return Me
        End Function

        ''' <summary>
        ''' Ignores the flag and returns itself, unlike the real context, which records it;
        ''' AutoBookmark below does the same.
        ''' </summary>
        Public Function SetAcceptUnknown(ByVal accept As Boolean) As HtmlPipelineContext
            Return Me
        End Function

        Public Function AutoBookmark(ByVal auto As Boolean) As HtmlPipelineContext
            Return Me
        End Function
    End Class

    ''' <summary>Hands the context's img processor on as HtmlWorker's image provider.</summary>
    Public Class HtmlPipeline
        Implements IPipeline
        Private ReadOnly context As HtmlPipelineContext
        Private ReadOnly nextPipeline As IPipeline

        Public Sub New(ByVal context As HtmlPipelineContext, ByVal nextPipeline As IPipeline)
            Me.context = context
            Me.nextPipeline = nextPipeline
        End Sub

        Public Sub Process(ByVal html As String, ByVal style As StyleSheet, ByVal props As INullValueDictionary(Of String, Object)) Implements IPipeline.Process
            Dim img As ITagProcessor = context.TagFactory?.GetProcessor("img")
            If img IsNot Nothing Then props("img_provider") = img
            nextPipeline.Process(html, style, props)
        End Sub
    End Class

End Namespace

Namespace iTextSharp.tool.xml.pipeline.css

    Public Class CssResolverPipeline
        Implements IPipeline
        Private ReadOnly resolver As iTextSharp.tool.xml.css.ICSSResolver
        Private ReadOnly nextPipeline As IPipeline

        Public Sub New(ByVal resolver As iTextSharp.tool.xml.css.ICSSResolver, ByVal nextPipeline As IPipeline)
            Me.resolver = resolver
            Me.nextPipeline = nextPipeline
        End Sub

        Public Sub Process(ByVal html As String, ByVal style As StyleSheet, ByVal props As INullValueDictionary(Of String, Object)) Implements IPipeline.Process
            resolver.ApplyTo(style)
            nextPipeline.Process(html, style, props)
        End Sub
    End Class

End Namespace

Namespace iTextSharp.tool.xml.pipeline.[end]

    ''' <summary>Parses the HTML with HtmlWorker and adds the elements to the document.</summary>
    Public Class PdfWriterPipeline
        Implements IPipeline
        Private ReadOnly doc As Document

        Public Sub New(ByVal doc As Document, ByVal writer As PdfWriter)
            Me.doc = doc
        End Sub

        Public Sub Process(ByVal html As String, ByVal style As StyleSheet, ByVal props As INullValueDictionary(Of String, Object)) Implements IPipeline.Process
            For Each element As IElement In HtmlWorker.ParseToList(New StringReader(html), style, props)
                doc.Add(element)
            Next
        End Sub
    End Class

End Namespace

Namespace iTextSharp.tool.xml.parser

    Public Class XMLParser
        Private ReadOnly worker As XMLWorker
        Private ReadOnly html As New System.Text.StringBuilder

        Public Sub New(ByVal isHtml As Boolean, ByVal worker As XMLWorker)
            Me.worker = worker
        End Sub

        ''' <summary>
        ''' The real parser processes the markup as it reads it; this stub only buffers the text,
        ''' and nothing reaches the pipeline until Flush.
        ''' </summary>
        Public Sub Parse(ByVal reader As TextReader)
            html.Append(reader.ReadToEnd())
        End Sub

        Public Sub Flush()
            worker.Pipeline.Process(html.ToString(), New StyleSheet(), New NullValueDictionary(Of String, Object)())
            html.Clear()
        End Sub
    End Class

End Namespace
