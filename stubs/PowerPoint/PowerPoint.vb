' Stand-in for PowerPoint's automation server, a host program that these machines lack. The
' controller reaches it through CreateObject("PowerPoint.Application") and late binding. It reads
' the real .pptx (slide order, hidden slides, notes, media and group shapes) with the framework's
' zip and XML classes and keeps the slide show's position in memory. It renders nothing: Export
' writes a blank image of the asked size.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml.Linq

<ComVisible(True), ProgId("PowerPoint.Application")>
Public Class Application
    Public Property Visible As Integer
    Public Property WindowState As Integer
    Public ReadOnly Property Presentations As New Presentations()
End Class

Public Class Presentations
    Public Function Open(fileName As String) As Presentation
        Return New Presentation(fileName)
    End Function
End Class

Public Class Presentation
    Public ReadOnly Property Name As String
    Public ReadOnly Property Slides As New Slides()
    Public ReadOnly Property SlideShowSettings As SlideShowSettings
    ''' <summary>Nothing until SlideShowSettings.Run starts the show.</summary>
    Public Property SlideShowWindow As SlideShowWindow

    Friend Sub New(fileName As String)
        Name = Path.GetFileName(fileName)
        SlideShowSettings = New SlideShowSettings(Me)
        Using zip As ZipArchive = ZipFile.OpenRead(fileName)
            Const presentationPart As String = "ppt/presentation.xml"
            For Each sldId In ReadPart(zip, presentationPart).Descendants(P + "sldId")
                Dim id As String = sldId.Attribute(R + "id").Value
                Dim slidePart As String = RelatedPart(zip, presentationPart, Function(rel) rel.Attribute("Id").Value = id)
                Slides.Add(New Slide(Slides.Count + 1, zip, slidePart))
            Next
        End Using
    End Sub

    Public Sub Close()
        SlideShowWindow = Nothing
    End Sub
End Class

''' <summary>Indexed from 1, as PowerPoint's collections are.</summary>
Public Class Slides
    Implements IEnumerable

    Private ReadOnly _items As New List(Of Slide)

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As Slide
        Get
            Return _items(index - 1)
        End Get
    End Property

    Friend Sub Add(slide As Slide)
        _items.Add(slide)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _items.GetEnumerator()
    End Function
End Class

Public Class Slide
    Public ReadOnly Property SlideIndex As Integer
    Public ReadOnly Property SlideShowTransition As New SlideShowTransition()
    Public ReadOnly Property Shapes As List(Of Shape)
    Public ReadOnly Property NotesPage As New NotesPage()

    Friend Sub New(index As Integer, zip As ZipArchive, part As String)
        SlideIndex = index
        Dim root As XElement = ReadPart(zip, part).Root
        ' show="0" marks a hidden slide; PowerPoint reports it as msoTrue (-1).
        If CStr(root.Attribute("show")) = "0" Then SlideShowTransition.Hidden = -1
        Shapes = ReadShapes(root.Element(P + "cSld").Element(P + "spTree"))
        Dim notesPart As String = RelatedPart(zip, part, Function(rel) rel.Attribute("Type").Value.EndsWith("/notesSlide"))
        If notesPart IsNot Nothing Then
            NotesPage.Shapes.AddRange(ReadShapes(ReadPart(zip, notesPart).Root.Element(P + "cSld").Element(P + "spTree")))
        End If
    End Sub

    Public Sub Export(fileName As String, filterName As String, scaleWidth As Integer, scaleHeight As Integer)
        Using bmp As New Bitmap(scaleWidth, scaleHeight)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            ' Written through a managed stream, so the runtime, not libgdiplus, resolves the path.
            Using fs As FileStream = File.Create(fileName)
                bmp.Save(fs, ImageFormat.Jpeg)
            End Using
        End Using
    End Sub
End Class

Public Class SlideShowTransition
    Public Property Hidden As Integer
    Public Property AdvanceOnTime As Integer
End Class

Public Class NotesPage
    Public ReadOnly Property Shapes As New List(Of Shape)
End Class

Public Class Shape
    Public ReadOnly Property Type As Integer
    Public ReadOnly Property GroupItems As New List(Of Shape)
    Public ReadOnly Property HasTextFrame As Boolean
    Public ReadOnly Property TextFrame As TextFrame

    Friend Sub New(e As XElement)
        Select Case e.Name.LocalName
            Case "grpSp"
                Type = 6 ' msoGroup
                GroupItems.AddRange(ReadShapes(e))
            Case "pic"
                ' A picture that carries a video or audio file is a media shape.
                Dim media As Boolean = e.Element(P + "nvPicPr").Element(P + "nvPr").Descendants().Any(
                    Function(d) d.Name.LocalName.EndsWith("File") OrElse d.Name.LocalName = "media")
                Type = If(media, 16, 13) ' msoMedia, msoPicture
            Case Else
                Type = 1 ' msoAutoShape
        End Select
        Dim body As XElement = e.Element(P + "txBody")
        HasTextFrame = body IsNot Nothing
        If HasTextFrame Then
            ' Paragraphs are joined by a carriage return, as PowerPoint's TextRange.Text does.
            TextFrame = New TextFrame(String.Join(vbCr, body.Elements(A + "p").Select(
                Function(para) String.Concat(para.Descendants(A + "t").Select(Function(t) t.Value)))))
        End If
    End Sub
End Class

Public Class TextFrame
    Public ReadOnly Property TextRange As TextRange
    Public ReadOnly Property HasText As Boolean

    Friend Sub New(text As String)
        TextRange = New TextRange With {.Text = text}
        HasText = text.Length > 0
    End Sub
End Class

Public Class TextRange
    Public Property Text As String
End Class

Public Class SlideShowSettings
    Private ReadOnly _presentation As Presentation
    Public Property LoopUntilStopped As Integer
    Public Property ShowType As Integer

    Friend Sub New(presentation As Presentation)
        _presentation = presentation
    End Sub

    Public Function Run() As SlideShowWindow
        _presentation.SlideShowWindow = New SlideShowWindow(New SlideShowView(_presentation))
        Return _presentation.SlideShowWindow
    End Function
End Class

Public Class SlideShowWindow
    Public ReadOnly Property View As SlideShowView

    Friend Sub New(view As SlideShowView)
        Me.View = view
    End Sub

    Public Sub Activate()
    End Sub
End Class

''' <summary>
''' The running show. Next and Previous skip hidden slides; Next past the last visible slide
''' returns to the first only while LoopUntilStopped is set; GotoSlide shows any slide.
''' </summary>
Public Class SlideShowView
    Private ReadOnly _presentation As Presentation
    Private _index As Integer

    Friend Sub New(presentation As Presentation)
        _presentation = presentation
        _index = If(NextVisible(0, 1), 1)
    End Sub

    Public ReadOnly Property Slide As Slide
        Get
            Return _presentation.Slides(_index)
        End Get
    End Property

    Public Sub [Next]()
        Dim target As Integer? = NextVisible(_index, 1)
        If target Is Nothing AndAlso _presentation.SlideShowSettings.LoopUntilStopped <> 0 Then target = NextVisible(0, 1)
        _index = If(target, _index)
    End Sub

    Public Sub Previous()
        _index = If(NextVisible(_index, -1), _index)
    End Sub

    Public Sub GotoSlide(index As Integer)
        If index >= 1 AndAlso index <= _presentation.Slides.Count Then _index = index
    End Sub

    Private Function NextVisible(from As Integer, direction As Integer) As Integer?
        Dim i As Integer = from + direction
        While i >= 1 AndAlso i <= _presentation.Slides.Count
            If _presentation.Slides(i).SlideShowTransition.Hidden = 0 Then Return i
            i += direction
        End While
        Return Nothing
    End Function
End Class

Friend Module Package
    Friend ReadOnly P As XNamespace = "http://schemas.openxmlformats.org/presentationml/2006/main"
    Friend ReadOnly A As XNamespace = "http://schemas.openxmlformats.org/drawingml/2006/main"
    Friend ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
    Private ReadOnly Rels As XNamespace = "http://schemas.openxmlformats.org/package/2006/relationships"
    Private ReadOnly ShapeNames As String() = {"sp", "grpSp", "graphicFrame", "cxnSp", "pic"}

    Friend Function ReadPart(zip As ZipArchive, part As String) As XDocument
        Using s As Stream = zip.GetEntry(part).Open()
            Return XDocument.Load(s)
        End Using
    End Function

    ''' <summary>
    ''' The part that the first matching relationship of the given part points at, resolved to a
    ''' name inside the package, e.g. "../notesSlides/notesSlide1.xml" from "ppt/slides/slide1.xml"
    ''' gives "ppt/notesSlides/notesSlide1.xml"; Nothing when none matches.
    ''' </summary>
    Friend Function RelatedPart(zip As ZipArchive, part As String, match As Func(Of XElement, Boolean)) As String
        Dim slash As Integer = part.LastIndexOf("/"c)
        Dim entry As ZipArchiveEntry = zip.GetEntry(part.Substring(0, slash + 1) & "_rels/" & part.Substring(slash + 1) & ".rels")
        If entry Is Nothing Then Return Nothing
        Dim rel As XElement
        Using s As Stream = entry.Open()
            rel = XDocument.Load(s).Root.Elements(Rels + "Relationship").FirstOrDefault(match)
        End Using
        If rel Is Nothing Then Return Nothing
        Dim resolved As New Uri(New Uri("http://package/" & part), rel.Attribute("Target").Value)
        Return Uri.UnescapeDataString(resolved.AbsolutePath.Substring(1))
    End Function

    Friend Function ReadShapes(tree As XElement) As List(Of Shape)
        Return tree.Elements().Where(Function(e) e.Name.Namespace = P AndAlso ShapeNames.Contains(e.Name.LocalName)).
            Select(Function(e) New Shape(e)).ToList()
    End Function
End Module
