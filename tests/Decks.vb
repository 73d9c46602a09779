Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Writes small .pptx decks for the tests: the parts that PowerPoint reads (content types, the
''' presentation, its slides and their relationships, media), with effects in PowerPoint's nesting.
''' </summary>
Friend Module Decks

    ''' <summary>
    ''' Shared counter for p:cTn ids. It starts at 100 so generated ids stay clear of ids 1 and 2,
    ''' which Timing writes by hand for the root and the main sequence. It is never reset, so ids
    ''' keep rising across every deck written in one process, and each id is taken at the moment its
    ''' XML string is built.
    ''' </summary>
    Private LastId As Integer = 100

    ''' <summary>
    ''' One slide as raw XML fragments that WriteDeck splices in unchanged: Shapes into the shape
    ''' tree, Transition and Timing after the colour mapping, and Relationships into the slide's own
    ''' .rels part. Every r:embed used in the fragments must therefore name an Id listed there.
    ''' </summary>
    Friend Class DeckSlide
        Public Shapes As String = ""
        Public Transition As String = ""
        Public Timing As String = ""
        Public Hidden As Boolean
        Public Relationships As String = ""
    End Class

    ''' <summary>A shape with text, or a picture where image names a relationship.</summary>
    Function Shape(id As Integer, Optional image As String = Nothing) As String
        ' The blip refers to image through r:embed, so the slide's Relationships need an entry of
        ' type image with that Id. The id also forms the name and, for a text shape, the text:
        ' Shape(2) reads Text 2.
        If image IsNot Nothing Then
            Return String.Format("<p:pic><p:nvPicPr><p:cNvPr id=""{0}"" name=""Picture {0}""/><p:cNvPicPr/><p:nvPr/></p:nvPicPr><p:blipFill><a:blip r:embed=""{1}""/></p:blipFill><p:spPr/></p:pic>", id, image)
        End If
        Return String.Format("<p:sp><p:nvSpPr><p:cNvPr id=""{0}"" name=""Shape {0}""/><p:cNvSpPr/><p:nvPr/></p:nvSpPr><p:spPr/><p:txBody><a:bodyPr/><a:p><a:r><a:t>Text {0}</a:t></a:r></a:p></p:txBody></p:sp>", id)
    End Function

    ''' <summary>An effect p:par (a fade-in unless presetClass says otherwise), with a sound where
    ''' sound names a relationship.</summary>
    Function Effect(nodeType As String, spid As Integer, Optional sound As String = Nothing, Optional presetClass As String = "entr", Optional presetId As Integer = 10, Optional durationMs As Integer = 500) As String
        ' Reserves three ids at once: LastId for the effect's own cTn, LastId + 1 for the fade
        ' behaviour and LastId + 2 for the audio node. With LastId at 100, the first call uses
        ' 103, 104 and 105.
        LastId += 3
        ' The sound begins with its effect because its begin condition points at the effect's cTn
        ' (tn val = LastId). The video stub finds it through this same
        ' subTnLst/audio/cMediaNode/tgtEl/sndTgt path and skips it only for mute = 1, which is
        ' never written here.
        Dim subTnLst As String = If(sound Is Nothing, "", String.Format("<p:subTnLst><p:audio><p:cMediaNode><p:cTn id=""{0}"" display=""0"" masterRel=""sameClick""><p:stCondLst><p:cond evt=""begin"" delay=""0""><p:tn val=""{1}""/></p:cond></p:stCondLst></p:cTn><p:tgtEl><p:sndTgt r:embed=""{2}"" name=""sound.wav""/></p:tgtEl></p:cMediaNode></p:audio></p:subTnLst>", LastId + 2, LastId, sound))
        ' nodeType sits on the outer cTn, and Timing's grouping relies on that attribute text. The
        ' effect's length is dur on the behaviour's cTn, 500 ms by default.
        Return String.Format("<p:par><p:cTn id=""{0}"" presetID=""{1}"" presetClass=""{2}"" presetSubtype=""0"" fill=""hold"" nodeType=""{3}""><p:stCondLst><p:cond delay=""0""/></p:stCondLst><p:childTnLst>" &
                             "<p:animEffect transition=""in"" filter=""fade""><p:cBhvr><p:cTn id=""{4}"" dur=""{5}""/><p:tgtEl><p:spTgt spid=""{6}""/></p:tgtEl></p:cBhvr></p:animEffect></p:childTnLst>{7}</p:cTn></p:par>",
                             LastId, presetId, presetClass, nodeType, LastId + 1, durationMs, spid, subTnLst)
    End Function

    ''' <summary>
    ''' Wraps body in a p:par whose single cTn takes one new id, with condition as its start
    ''' conditions. Timing uses delay 0 for a sub-group and delay indefinite, which waits for a
    ''' click, for a click group.
    ''' </summary>
    Private Function Group(body As String, condition As String) As String
        LastId += 1
        Return String.Format("<p:par><p:cTn id=""{0}"" fill=""hold""><p:stCondLst>{1}</p:stCondLst><p:childTnLst>{2}</p:childTnLst></p:cTn></p:par>", LastId, condition, body)
    End Function

    ''' <summary>p:timing with the main sequence (click groups of sub-groups) and, for each
    ''' interactive sequence, its trigger shape and effects.</summary>
    Function Timing(mainEffects As String(), Optional interactive As Dictionary(Of Integer, String()) = Nothing) As String
        ' Effects are grouped by looking one ahead: a sub-group closes unless the next effect is a
        ' with-effect, and a click group closes when the next is a click effect or the list ends.
        ' The test is a plain Contains on the next effect's whole XML, so it depends on nodeType
        ' being the only place those words appear.
        Dim clickGroups As New StringBuilder, subGroups As New StringBuilder, effects As New StringBuilder
        For i As Integer = 0 To mainEffects.Length - 1
            effects.Append(mainEffects(i))
            ' Example with slide 1 of the sample deck, {click, with, after}: at i = 0 nothing
            ' closes; at i = 1 the next is an after-effect, so {click, with} becomes a sub-group;
            ' at i = 2 the end counts as a click, so {after} becomes a second sub-group and both
            ' form one click group.
            Dim nextType As String = If(i + 1 < mainEffects.Length, mainEffects(i + 1), "clickEffect")
            If Not nextType.Contains("withEffect") Then
                subGroups.Append(Group(effects.ToString(), "<p:cond delay=""0""/>"))
                effects.Clear()
            End If
            If nextType.Contains("clickEffect") Then
                clickGroups.Append(Group(subGroups.ToString(), "<p:cond delay=""indefinite""/>"))
                subGroups.Clear()
            End If
        Next
        Dim sequences As New StringBuilder
        ' The main sequence always has id 2 and comes before any interactive sequence. An empty
        ' mainEffects leaves it with no children.
        sequences.AppendFormat("<p:seq concurrent=""1"" nextAc=""seek""><p:cTn id=""2"" dur=""indefinite"" nodeType=""mainSeq""><p:childTnLst>{0}</p:childTnLst></p:cTn></p:seq>", clickGroups)
        ' Each entry maps a trigger shape's spid to its effects. They are wrapped in one click
        ' group holding one sub-group and started by an onClick on that shape.
        For Each sequence In If(interactive, New Dictionary(Of Integer, String()))
            LastId += 1
            sequences.AppendFormat("<p:seq concurrent=""1"" nextAc=""seek""><p:cTn id=""{0}"" restart=""whenNotActive"" fill=""hold"" evtFilter=""cancelBubble"" nodeType=""interactiveSeq""><p:stCondLst><p:cond evt=""onClick"" delay=""0""><p:tgtEl><p:spTgt spid=""{1}""/></p:tgtEl></p:cond></p:stCondLst><p:childTnLst>{2}</p:childTnLst></p:cTn></p:seq>",
                                   LastId, sequence.Key, Group(Group(String.Join("", sequence.Value), "<p:cond delay=""0""/>"), "<p:cond delay=""0""/>"))
        Next
        Return String.Format("<p:timing><p:tnLst><p:par><p:cTn id=""1"" dur=""indefinite"" restart=""never"" nodeType=""tmRoot""><p:childTnLst>{0}</p:childTnLst></p:cTn></p:par></p:tnLst></p:timing>", sequences)
    End Function

    ''' <summary>A fade transition of the given speed, with a sound where sound names a relationship.</summary>
    Function Transition(Optional sound As String = Nothing, Optional speed As String = "med") As String
        ' The sound is written as sndAc/stSnd/snd with r:embed, the path the video stub follows
        ' for transition sounds. speed goes into spd unchecked.
        Dim soundAction As String = If(sound Is Nothing, "", String.Format("<p:sndAc><p:stSnd><p:snd r:embed=""{0}"" name=""transition.wav""/></p:stSnd></p:sndAc>", sound))
        Return String.Format("<p:transition spd=""{0}""><p:fade/>{1}</p:transition>", speed, soundAction)
    End Function

    ''' <summary>
    ''' type is the last segment of the officeDocument relationship type, such as audio, image,
    ''' slide or officeDocument. target is relative to the part that owns the .rels.
    ''' </summary>
    Function Relationship(id As String, target As String, Optional type As String = "audio") As String
        Return String.Format("<Relationship Id=""{0}"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/{1}"" Target=""{2}""/>", id, type, target)
    End Function

    Sub WriteDeck(filePath As String, slides As IEnumerable(Of DeckSlide), Optional media As Dictionary(Of String, Byte()) = Nothing)
        Const Declaration As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>"
        Const Namespaces As String = "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"""
        Const Relationships As String = "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">{0}</Relationships>"
        Dim parts As New Dictionary(Of String, Byte())
        ' Every XML part gets the declaration and is stored as UTF-8 bytes. A part written again
        ' under the same name replaces the earlier one.
        Dim text = Sub(name As String, xml As String) parts(name) = Encoding.UTF8.GetBytes(Declaration & xml)
        Dim overrideElements As New StringBuilder, slideIds As New StringBuilder, slideRelationships As New StringBuilder
        Dim number As Integer = 0
        For Each slide As DeckSlide In slides
            number += 1
            overrideElements.AppendFormat("<Override PartName=""/ppt/slides/slide{0}.xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.slide+xml""/>", number)
            ' Slides are numbered from 1. Slide n gets sldId 255 + n, so ids start at 256, the
            ' lowest PresentationML allows, and presentation relationship rId(10 + n). Slide 1 is
            ' sldId 256, rId11, slides/slide1.xml.
            slideIds.AppendFormat("<p:sldId id=""{0}"" r:id=""rId{1}""/>", 255 + number, 10 + number)
            slideRelationships.Append(Relationship("rId" & (10 + number), "slides/slide" & number & ".xml", "slide"))
            ' The children follow the schema order for p:sld (cSld, clrMapOvr, transition,
            ' timing). show="0" on the root is what marks a slide hidden.
            text(String.Format("ppt/slides/slide{0}.xml", number), String.Format(
                "<p:sld {0}{1}><p:cSld><p:spTree><p:nvGrpSpPr><p:cNvPr id=""1"" name=""""/><p:cNvGrpSpPr/><p:nvPr/></p:nvGrpSpPr><p:grpSpPr/>{2}</p:spTree></p:cSld><p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr>{3}{4}</p:sld>",
                Namespaces, If(slide.Hidden, " show=""0""", ""), slide.Shapes, slide.Transition, slide.Timing))
            text(String.Format("ppt/slides/_rels/slide{0}.xml.rels", number), String.Format(Relationships, slide.Relationships))
        Next
        text("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Default Extension=""gif"" ContentType=""image/gif""/>" &
             "<Override PartName=""/ppt/presentation.xml"" ContentType=""application/vnd.openxmlformats-officedocument.presentationml.presentation.main+xml""/>" & overrideElements.ToString() & "</Types>")
        text("_rels/.rels", String.Format(Relationships, Relationship("rId1", "ppt/presentation.xml", "officeDocument")))
        ' The slide size is 16:9 in EMU. The video stub derives its frame width from cx and cy, so
        ' at its default 720 lines the width is 720 × 12192000 / 6858000 = 1280.
        text("ppt/presentation.xml", String.Format("<p:presentation {0}><p:sldIdLst>{1}</p:sldIdLst><p:sldSz cx=""12192000"" cy=""6858000""/><p:notesSz cx=""6858000"" cy=""9144000""/></p:presentation>", Namespaces, slideIds))
        text("ppt/_rels/presentation.xml.rels", String.Format(Relationships, slideRelationships))
        ' Media keys are file names stored under ppt/media, matching slide relationship targets
        ' such as ../media/media1.wav.
        For Each item In If(media, New Dictionary(Of String, Byte()))
            parts("ppt/media/" & item.Key) = item.Value
        Next
        ' ZipArchiveMode.Create opens the file as new and fails if it exists, so a deck already at
        ' the path is deleted first.
        File.Delete(filePath)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        Using archive As ZipArchive = ZipFile.Open(filePath, ZipArchiveMode.Create)
            For Each part In parts
                Using stream As Stream = archive.CreateEntry(part.Key).Open()
                    stream.Write(part.Value, 0, part.Value.Length)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>A 16-bit stereo WAV of a sine tone.</summary>
    Function Tone(frequency As Integer, seconds As Double) As Byte()
        ' Frames are at 44.1 kHz, each 4 bytes (two 16-bit channels). For example, 0.6 s gives
        ' 26460 frames and 105840 data bytes, so the RIFF size below is 105876.
        Dim frames As Integer = CInt(44100 * seconds)
        Using stream As New MemoryStream, writer As New BinaryWriter(stream)
            writer.Write(Encoding.ASCII.GetBytes("RIFF"))
            ' BinaryWriter writes little-endian, as WAV needs. The RIFF size counts what follows
            ' this field: the remaining 36 header bytes plus the samples.
            writer.Write(36 + frames * 4)
            writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            writer.Write(16)
            ' The fmt chunk: PCM, 2 channels, 44100 Hz, byte rate 44100 × 4, block align 4, 16
            ' bits per sample.
            writer.Write(CShort(1))
            writer.Write(CShort(2))
            writer.Write(44100)
            writer.Write(44100 * 4)
            writer.Write(CShort(4))
            writer.Write(CShort(16))
            writer.Write(Encoding.ASCII.GetBytes("data"))
            writer.Write(frames * 4)
            For i As Integer = 0 To frames - 1
                ' An amplitude of 12000 keeps the tone well under the 16-bit limit of 32767. Each
                ' sample is written to both channels.
                Dim sample As Short = CShort(12000 * Math.Sin(2 * Math.PI * frequency * i / 44100))
                writer.Write(sample)
                writer.Write(sample)
            Next
            writer.Flush()
            Return stream.ToArray()
        End Using
    End Function

    Function GifPicture() As Byte()
        ' A 32 × 24 orange image saved as GIF, matching the gif content type that WriteDeck
        ' declares. The Graphics is disposed before the save.
        Using picture As New Drawing.Bitmap(32, 24), stream As New MemoryStream
            Using graphics As Drawing.Graphics = Drawing.Graphics.FromImage(picture)
                graphics.Clear(Drawing.Color.Orange)
            End Using
            picture.Save(stream, Drawing.Imaging.ImageFormat.Gif)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The deck to try: slide 1 with a click effect that has a sound, a with-effect and an
    ''' after-effect; slide 2 with a transition sound, a first effect that starts by itself, a
    ''' click effect, a media play effect and a shape-click (interactive) effect; slide 3 hidden;
    ''' slide 4 with a transition without sound and a GIF picture.
    ''' </summary>
    Sub WriteSampleDeck(filePath As String)
        ' Each slide's .rels is its own part, so every slide can reuse rId2 for a different
        ' target. On slide 2 the interactive entry's key 3 makes Shape(3) the trigger.
        Dim slides As New List(Of DeckSlide) From {
            New DeckSlide With {.Shapes = Shape(2) & Shape(3) & Shape(4), .Relationships = Relationship("rId2", "../media/media1.wav"),
                .Timing = Timing({Effect("clickEffect", 2, "rId2"), Effect("withEffect", 3), Effect("afterEffect", 4)})},
            New DeckSlide With {.Shapes = Shape(2) & Shape(3), .Transition = Transition("rId2"), .Relationships = Relationship("rId2", "../media/media2.wav"),
                .Timing = Timing({Effect("afterEffect", 2), Effect("clickEffect", 3), Effect("clickEffect", 3, presetClass:="mediacall", presetId:=1)},
                                 New Dictionary(Of Integer, String()) From {{3, {Effect("clickEffect", 2)}}})},
            New DeckSlide With {.Shapes = Shape(2), .Hidden = True, .Timing = Timing({Effect("clickEffect", 2)})},
            New DeckSlide With {.Shapes = Shape(2, "rId2"), .Transition = Transition(speed:="slow"), .Relationships = Relationship("rId2", "../media/image1.gif", "image")}}
        ' Both tones last 0.6 s: 440 Hz for slide 1's click effect and 660 Hz for slide 2's
        ' transition.
        WriteDeck(filePath, slides, New Dictionary(Of String, Byte()) From {
            {"media1.wav", Tone(440, 0.6)}, {"media2.wav", Tone(660, 0.6)}, {"image1.gif", GifPicture()}})
    End Sub

End Module
