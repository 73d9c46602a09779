Imports System.IO.Compression
Imports System.Xml
Imports Microsoft.Office.Core

''' <summary>CoreB's steps on the deck before rendering, as Convert_PPOL14 / _PPOL15 run them.</summary>
Public Class MarkerTests

    ''' <summary>
    ''' Created by the deck writers the tests call.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PPTX2WWM-decks", "markers")

    ''' <summary>Copies the deck, runs the steps up to tempPresentation.Save() and returns the guides.</summary>
    Private Shared Function PrepareMarkers(deckPath As String, pptxPath As String, version As String, Optional transitionDisabled As Boolean = False) As CoreB.GuideCollection
        ' The steps below work on the copy at pptxPath, so deckPath itself is never changed.
        CoreB.SAVE_AS_PPTX(deckPath, pptxPath)
        Dim presentation = CoreA.OpenPresentation(pptxPath)
        Try
            ' The deletions run before marker creation, so the guides come from the pruned deck.
            CoreB.DELETE_HIDDEN_SLIDE(presentation)
            CoreB.DELETE_INTERACTIVE_SEQUENCES_EFFECT(presentation)
            CoreB.DELETE_UNSUPPORTED_EFFECT(presentation)
            CoreB.DELETE_MEDIA_CONTROL_EFFECT(presentation)
            CoreB.FIX_EFFECT_DURATION(presentation, 0, Single.MaxValue)
            CoreB.FIX_SLIDE_SHOW_TRANSITION(presentation)
            If transitionDisabled Then CoreB.DELETE_SLIDE_SHOW_TRANSITION(presentation)
            ' "14.0" selects the PPOL14 markers with 0.5, and any other version selects the PPOL15
            ' markers with 1.
            Dim guides = If(version = "14.0", CoreB.CREATE_MARKER_EFFECT_PPOL14(presentation, 0.5F), CoreB.CREATE_MARKER_EFFECT_PPOL15(presentation, 1))
            ' Saves the markers into pptxPath before Finally closes it; the tests then read its
            ' XML parts.
            presentation.Save()
            Return guides
        Finally
            ' Runs even when a step throws, so the presentation is closed before the next test
            ' reuses the same temp path.
            CoreA.ClosePresentation(presentation)
        End Try
    End Function

    Friend Shared Function Part(pptxPath As String, name As String) As XmlDocument
        Dim document As New XmlDocument
        ' GetEntry returns Nothing for a missing part, and the Open call then throws.
        Using archive As ZipArchive = ZipFile.OpenRead(pptxPath), stream As Stream = archive.GetEntry(name).Open()
            document.Load(stream)
        End Using
        Return document
    End Function

    Friend Shared Function Nodes(node As XmlNode, xpath As String) As XmlNodeList
        ' Parts use these namespaces, so XPath needs the p and r prefixes bound to match their
        ' elements and attributes.
        Dim namespaces As New XmlNamespaceManager(New NameTable)
        namespaces.AddNamespace("p", "http://schemas.openxmlformats.org/presentationml/2006/main")
        namespaces.AddNamespace("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships")
        Return node.SelectNodes(xpath, namespaces)
    End Function

    ''' <summary>The main sequence of a saved slide as "shape name:nodeType" in playing order.</summary>
    Friend Shared Function MainSequence(slide As XmlDocument) As String()
        ' Every effect node, meaning a cTn with presetClass, under the main sequence in document
        ' order; interactive sequences are not searched.
        Return Nodes(slide, "//p:cTn[@nodeType = 'mainSeq']//p:cTn[@presetClass]").Cast(Of XmlElement).Select(Function(cTn)
                   Dim spid As String = Nodes(cTn, ".//p:spTgt/@spid")(0).Value
                   ' Finds the shape's cNvPr by id and takes its name, giving entries such as
                   ' "Shape 2:afterEffect".
                   Return Nodes(slide, "//p:cNvPr[@id = '" & spid & "']/@name")(0).Value & ":" & cTn.GetAttribute("nodeType")
               End Function).ToArray()
    End Function

    ''' <summary>Hidden slide, interactive and media effects go; the markers stand in the order of
    ''' the guides, with the extra leading spacer of the PowerPoint 2013 version.</summary>
    <Theory>
    <InlineData("14.0")>
    <InlineData("15.0")>
    Sub MarkersFollowTheGuides(version As String)
        Dim deckPath As String = Path.Combine(Folder, "deck.pptx"), pptxPath As String = Path.Combine(Folder, "temp.pptx")
        WriteSampleDeck(deckPath)
        Dim guides = PrepareMarkers(deckPath, pptxPath, version)
        ' Eleven guides in playing order, from Slide 1 through Presentation End.
        Assert.Equal({"Slide 1", "Slide 1 Animation 1", "Slide 1 Animation End", "Slide 2 Transition", "Slide 2", "Slide 2 Animation Auto 1", "Slide 2 Animation 2", "Slide 2 Animation End", "Slide 3 Transition", "Slide 3", "Presentation End"},
                     guides.Select(Function(guide) guide.Title))
        ' Three slides remain in the saved copy.
        Assert.Equal(3, Nodes(Part(pptxPath, "ppt/presentation.xml"), "//p:sldId").Count)
        Dim slide2 As XmlDocument = Part(pptxPath, "ppt/slides/slide2.xml")
        Assert.Equal(0, Nodes(slide2, "//p:cTn[@nodeType = 'interactiveSeq' or @presetClass = 'mediacall']").Count)
        ' On slide 2, each marker is a click effect named after its guide and preceded by a
        ' "(SPACE)" after-effect. The deck's own effects on Shape 2 and Shape 3 follow their
        ' markers as after-effects.
        Dim expected As New List(Of String) From {"(SPACE):afterEffect", "Slide 2:clickEffect", "(SPACE):afterEffect", "Slide 2 Animation Auto 1:clickEffect", "Shape 2:afterEffect", "(SPACE):afterEffect",
            "Slide 2 Animation 2:clickEffect", "Shape 3:afterEffect", "(SPACE):afterEffect", "Slide 2 Animation End:clickEffect", "(SPACE):afterEffect", "Slide 3 Transition:clickEffect"}
        ' Under 14.0 one spacer fewer appears: the one at index 2, between the slide's marker and
        ' the first auto step.
        If version = "14.0" Then expected.RemoveAt(2)
        Assert.Equal(expected, MainSequence(slide2))
    End Sub

    ''' <summary>After the marker sounds are put in, the rendered sound holds one beep a marker, at
    ''' the times that the timeline gives (1 s markers, 0.5 s effects, a 0.75 s and a 1 s transition).</summary>
    <Fact>
    Sub MarkerBeepsComeBackOutOfTheVideo()
        Dim deckPath As String = Path.Combine(Folder, "deck.pptx"), pptxPath As String = Path.Combine(Folder, "temp.pptx")
        WriteSampleDeck(deckPath)
        Dim guides = PrepareMarkers(deckPath, pptxPath, "15.0")
        ' A 0.2 s beep, matching the 0.2 passed to ANALYZE_MARKER_SOUNDS below.
        CoreB.GENERATE_MARKER_SOUND(Path.Combine(Folder, "beep.wav"), 44100, 0.2F, 1225, -32768, 32767)
        ' The RIFF size field must equal the file length minus 8.
        Assert.Equal(CUInt(New FileInfo(Path.Combine(Folder, "beep.wav")).Length - 8), BitConverter.ToUInt32(File.ReadAllBytes(Path.Combine(Folder, "beep.wav")), 4))
        ' The package is unpacked, its media images and marker sounds are changed in the folder,
        ' and it is packed again before rendering.
        CoreB.UNPACK_PPTX(pptxPath, Path.Combine(Folder, "unpacked"))
        CoreB.MODIFY_MEDIA_IMAGES(Path.Combine(Folder, "unpacked"))
        CoreB.DOPE_MARKER_SOUNDS(Path.Combine(Folder, "unpacked"), Path.Combine(Folder, "beep.wav"))
        CoreB.PACK_PPTX(Path.Combine(Folder, "unpacked"), Path.Combine(Folder, "doped.pptx"))
        ' Renders at 360 lines, 10 frames per second and quality 50, the same values as the
        ' dialog's size preset.
        CoreB.CONVERT_PPTX_TO_VIDEO(Path.Combine(Folder, "doped.pptx"), Path.Combine(Folder, "video.mp4"), False, 0, 360, 10, 50, 100)
        ' 44100 Hz and 2 channels, as the WAV tests in GuideTests use.
        CoreB.CONVERT_MP4_TO_WAV(Path.Combine(Folder, "video.mp4"), Path.Combine(Folder, "video.wav"), 44100, 2)
        Dim times = CoreB.ANALYZE_MARKER_SOUNDS(Path.Combine(Folder, "video.wav"), 0.2F)
        ' Exactly one detected beep for each guide.
        Assert.Equal(guides.Count, times.Count)
        ' The gaps between beeps are 2, 3, 2, 2.75, 2, 2.5, 2.5, 2, 3 and 2 seconds; each detected
        ' time may be off by 0.05 s.
        Dim expected As Double() = {0, 2, 5, 7, 9.75, 11.75, 14.25, 16.75, 18.75, 21.75, 23.75}
        For i As Integer = 0 To expected.Length - 1
            Assert.InRange(times(i).TotalSeconds, expected(i) - 0.05, expected(i) + 0.05)
        Next
        ' Collects every relationship target of slide4 in the doped package and expects image1.png
        ' among them.
        Assert.Contains("image1.png", String.Join(" ", Nodes(Part(Path.Combine(Folder, "doped.pptx"), "ppt/slides/_rels/slide4.xml.rels"), "//@Target").Cast(Of XmlNode).Select(Function(n) n.Value)))
    End Sub

    ''' <summary>Interactive sequences and media play / pause / stop / play-from-bookmark effects
    ''' go; every effect started by a click, with or after the previous one stays.</summary>
    <Fact>
    Sub DeletesOnlyInteractiveAndMediaControlEffects()
        Dim deckPath As String = Path.Combine(Folder, "effects.pptx")
        ' Seven main-sequence effects, four of them mediacall with presets 1 to 4, plus a separate
        ' sequence under key 3 holding a click and a with-effect.
        WriteDeck(deckPath, {New DeckSlide With {.Shapes = Shape(2) & Shape(3),
            .Timing = Timing({Effect("withEffect", 2), Effect("clickEffect", 3, presetClass:="mediacall", presetId:=1), Effect("afterEffect", 3, presetClass:="mediacall", presetId:=2),
                              Effect("clickEffect", 3), Effect("withEffect", 3, presetClass:="mediacall", presetId:=3), Effect("clickEffect", 3, presetClass:="mediacall", presetId:=4), Effect("afterEffect", 2, presetClass:="emph", presetId:=6)},
                             New Dictionary(Of Integer, String()) From {{3, {Effect("clickEffect", 2), Effect("withEffect", 3)}}})}})
        ' Works on the written deck itself, not on a copy.
        Dim presentation = CoreA.OpenPresentation(deckPath)
        CoreB.DELETE_INTERACTIVE_SEQUENCES_EFFECT(presentation)
        CoreB.DELETE_UNSUPPORTED_EFFECT(presentation)
        CoreB.DELETE_MEDIA_CONTROL_EFFECT(presentation)
        presentation.Save()
        CoreA.ClosePresentation(presentation)
        Dim slide As XmlDocument = Part(deckPath, "ppt/slides/slide1.xml")
        ' The three effects that are not mediacall remain, each keeping its node type.
        Assert.Equal({"Shape 2:withEffect", "Shape 3:clickEffect", "Shape 2:afterEffect"}, MainSequence(slide))
        ' The sequence under key 3 is gone entirely.
        Assert.Equal(0, Nodes(slide, "//p:cTn[@nodeType = 'interactiveSeq']").Count)
    End Sub

    ''' <summary>FIX_SLIDE_SHOW_TRANSITION leaves only advancing on click; DELETE_SLIDE_SHOW_TRANSITION
    ''' takes the transition effect and sound away, so that no transition guide is made.</summary>
    <Fact>
    Sub TransitionsAreFixedAndDeleted()
        Dim deckPath As String = Path.Combine(Folder, "transitions.pptx"), pptxPath As String = Path.Combine(Folder, "temp.pptx")
        ' Slide 2 has a slow fade with advClick="0", a 3000 ms advTm and an embedded transition
        ' sound.
        WriteDeck(deckPath, {New DeckSlide With {.Shapes = Shape(2)},
                             New DeckSlide With {.Shapes = Shape(2), .Relationships = Relationship("rId2", "../media/sound.wav"),
                                                 .Transition = "<p:transition spd=""slow"" advClick=""0"" advTm=""3000""><p:fade/><p:sndAc><p:stSnd><p:snd r:embed=""rId2"" name=""sound.wav""/></p:stSnd></p:sndAc></p:transition>"}},
                  New Dictionary(Of String, Byte()) From {{"sound.wav", Tone(440, 0.3)}})
        Dim guides = PrepareMarkers(deckPath, pptxPath, "15.0")
        Dim transition As XmlElement = CType(Nodes(Part(pptxPath, "ppt/slides/slide2.xml"), "//p:transition")(0), XmlElement)
        ' With both attributes absent, the slide advances on click, since OOXML defaults advClick
        ' to true and sets no automatic timing.
        Assert.False(transition.HasAttribute("advClick") OrElse transition.HasAttribute("advTm"))
        Assert.Contains(guides, Function(guide) guide.Type = CoreB.GuideType.SlideTransition)

        ' Starts again from deckPath, which the first run left unchanged.
        guides = PrepareMarkers(deckPath, pptxPath, "15.0", transitionDisabled:=True)
        ' A transition element may remain, but it has no children: neither the fade nor the sound.
        Assert.Equal(0, Nodes(Part(pptxPath, "ppt/slides/slide2.xml"), "//p:transition/*").Count)
        Assert.DoesNotContain(guides, Function(guide) guide.Type = CoreB.GuideType.SlideTransition)
    End Sub

End Class
