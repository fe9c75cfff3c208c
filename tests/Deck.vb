Imports System.IO.Compression

''' <summary>
''' Writes a small .pptx and opens it in a controller created by the menu, as a user does. The
''' deck has four slides: 3 is hidden, 1 and 2 have notes, 4 holds a video.
''' </summary>
Public Module Deck
    ''' <summary>
    ''' Namespace declarations pasted into every root element, so the p:, a: and r: prefixes resolve
    ''' to the names the reader looks up.
    ''' </summary>
    Private Const Ns As String = "xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"" " &
        "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""
    Private Const Rels As String = "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">"
    ''' <summary>
    ''' Relationship type prefix. Slide or notesSlide is appended to it, and the reader finds notes
    ''' by a type that ends in /notesSlide.
    ''' </summary>
    Private Const RelType As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/"

    ''' <summary>
    ''' Kept between tests, so NewController reuses an open menu and makes a new one only when none
    ''' exists or the old one was disposed.
    ''' </summary>
    Public Menu As FrmMainMenu

    Public Function Write() As String
        Dim p As String = Path.Combine(ModUtilities.AppPath, "deck.pptx")
        ' ZipFile.Open in Create mode fails on an existing file, so any earlier deck is removed
        ' first.
        File.Delete(p)
        Using zip As ZipArchive = ZipFile.Open(p, ZipArchiveMode.Create)
            Dim ids As String = "", presRels As String = ""
            For i As Integer = 1 To 4
                ' The reader follows only r:id: rId1 to rId4 map, through the presentation
                ' relationships, to slides 1 to 4 in this order.
                ids &= $"<p:sldId id=""{255 + i}"" r:id=""rId{i}""/>"
                presRels &= $"<Relationship Id=""rId{i}"" Type=""{RelType}slide"" Target=""slides/slide{i}.xml""/>"
                ' Slide 4 gets a picture inside a group, and the picture's nvPr holds a videoFile
                ' element, so the reader sees a media shape within a group shape.
                Dim media As String = If(i = 4, "<p:grpSp><p:pic><p:nvPicPr><p:cNvPr id=""3"" name=""v""/><p:cNvPicPr/><p:nvPr><a:videoFile r:link=""rId9""/></p:nvPr></p:nvPicPr></p:pic></p:grpSp>", "")
                ' show="0" makes slide 3 hidden. Every slide carries one text shape that reads
                ' Slide followed by its number.
                Part(zip, $"ppt/slides/slide{i}.xml", $"<p:sld {Ns}{If(i = 3, " show=""0""", "")}><p:cSld><p:spTree><p:sp><p:txBody><a:p><a:r><a:t>Slide {i}</a:t></a:r></a:p></p:txBody></p:sp>{media}</p:spTree></p:cSld></p:sld>")
                If i <= 2 Then
                    ' Only slides 1 and 2 get notes. The target is relative to ppt/slides and
                    ' resolves to ppt/notesSlides.
                    Part(zip, $"ppt/slides/_rels/slide{i}.xml.rels", $"{Rels}<Relationship Id=""rId2"" Type=""{RelType}notesSlide"" Target=""../notesSlides/notesSlide{i}.xml""/></Relationships>")
                    ' The first notes shape has no text body, so the notes text turns up only past
                    ' it.
                    Part(zip, $"ppt/notesSlides/notesSlide{i}.xml", $"<p:notes {Ns}><p:cSld><p:spTree><p:sp/><p:sp><p:txBody><a:p><a:r><a:t>Notes of slide {i}</a:t></a:r></a:p></p:txBody></p:sp></p:spTree></p:cSld></p:notes>")
                End If
            Next
            Part(zip, "ppt/presentation.xml", $"<p:presentation {Ns}><p:sldIdLst>{ids}</p:sldIdLst></p:presentation>")
            Part(zip, "ppt/_rels/presentation.xml.rels", Rels & presRels & "</Relationships>")
        End Using
        Return p
    End Function

    Private Sub Part(zip As ZipArchive, name As String, xml As String)
        Using w As New StreamWriter(zip.CreateEntry(name).Open())
            w.Write(xml)
        End Using
    End Sub

    ''' <summary>The menu's first display button creates the controller and shows it.</summary>
    Public Function NewController() As FrmPptCtrl
        If Menu Is Nothing OrElse Menu.IsDisposed Then
            Menu = New FrmMainMenu()
            Menu.Show()
        End If
        ' Clicking the menu's first display button creates or shows the controller, which
        ' ModMonitor then holds.
        Field(Of List(Of DisplayButton))(Menu, "displayButtons")(0).PerformClick()
        Return DirectCast(ModMonitor.ControllerForm, FrmPptCtrl)
    End Function

    ''' <summary>A new controller with the deck opened through its Open PowerPoint button.</summary>
    Public Function Opened() As FrmPptCtrl
        Dim ctrl As FrmPptCtrl = NewController()
        ' While this Dialogs scope is open, the Open button's file dialog is given the freshly
        ' written deck.
        Using New Dialogs With {.FileToOpen = Write()}
            Click(ctrl, "btnOpen")
        End Using
        Return ctrl
    End Function

    Public Sub Click(owner As Object, button As String)
        Field(Of Button)(owner, button).PerformClick()
    End Sub

    Public Function Status(ctrl As FrmPptCtrl) As String
        Return Field(Of Label)(ctrl, "lblStatus").Text
    End Function

    Public Sub Close(ctrl As FrmPptCtrl)
        ' Closed and then disposed, so the controller is gone before the next test asks for one.
        ctrl.Close()
        ctrl.Dispose()
    End Sub
End Module
