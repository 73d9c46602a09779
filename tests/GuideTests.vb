Imports System.Text
Imports PPTX2WWM.CoreB

''' <summary>The rules that turn marker sounds into chapters and chapters into the .wwm.</summary>
Public Class GuideTests

    ''' <summary>
    ''' Created on demand by WriteWav and the box tests.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PPTX2WWM-decks", "guides")

    ''' <summary>A 16-bit stereo WAV: each part is (seconds, loud), loud parts a square wave.</summary>
    Private Shared Function WriteWav(name As String, ParamArray parts As (Seconds As Double, Loud As Boolean)()) As String
        ' Interleaved stereo: each value is added twice, once per channel.
        Dim samples As New List(Of Short)
        For Each item In parts
            ' A part of s seconds gives CInt(s * 44100) frames; 0.3 s gives 13230.
            For i As Integer = 0 To CInt(item.Seconds * 44100) - 1
                ' The sign flips every 18 frames, a 36-frame period, so a loud part is a 44100 /
                ' 36 = 1225 Hz square wave; quiet parts are zero.
                Dim value As Short = If(item.Loud, If(i \ 18 Mod 2 = 0, 20000S, -20000S), 0S)
                samples.Add(value)
                samples.Add(value)
            Next
        Next
        Dim filePath As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Folder)
        Using writer As New BinaryWriter(File.Create(filePath))
            writer.Write(Encoding.ASCII.GetBytes("RIFF"))
            ' The RIFF size is the file length minus 8: the 36 header bytes that follow it plus 2
            ' bytes per sample.
            writer.Write(36 + samples.Count * 2)
            writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "))
            ' The fmt chunk as five little-endian Int32 values. The first is chunk size 16. The
            ' second packs PCM format 1 into the low half and 2 channels into the high half. Next
            ' come the sample rate and the byte rate, 44100 × 4. The last packs block align 4 into
            ' the low half and 16 bits into the high half.
            For Each field As Integer In {16, 2 << 16 Or 1, 44100, 44100 * 4, 16 << 16 Or 4}
                writer.Write(field)
            Next
            writer.Write(Encoding.ASCII.GetBytes("data"))
            ' Data chunk size in bytes, 2 for each Short.
            writer.Write(samples.Count * 2)
            samples.ForEach(Sub(sample) writer.Write(sample))
        End Using
        Return filePath
    End Function

    ''' <summary>Runs of sound longer than the marker become times after a leading 0; a file that
    ''' is no WAV gives Nothing, and one whose data chunk runs past its end throws.</summary>
    <Fact>
    Sub AnalyzeMarkerSounds()
        ' Beeps of 0.3 s start at 1.0 and 2.5 s. A 0.1 s beep at 2.9 s is shorter than the 0.2 s
        ' marker length, so it yields no time.
        Dim beeps As String = WriteWav("beeps.wav", (1, False), (0.3, True), (1.2, False), (0.3, True), (0.1, False), (0.1, True), (0.5, False))
        ' The leading 0 and the starts of the two long beeps, rounded to milliseconds.
        Assert.Equal({0, 1.0, 2.5}, ANALYZE_MARKER_SOUNDS(beeps, 0.2F).Select(Function(time) Math.Round(time.TotalSeconds, 3)))
        ' A file that is all silence still gives the leading zero.
        Assert.Equal({0.0}, ANALYZE_MARKER_SOUNDS(WriteWav("silence.wav", (2, False)), 0.2F).Select(Function(time) time.TotalSeconds))
        Dim notWav As String = Path.Combine(Folder, "not.wav")
        File.WriteAllText(notWav, "not a wave file")
        Assert.Null(ANALYZE_MARKER_SOUNDS(notWav, 0.2F))
        ' The file is cut to 1000 bytes. The RIFF size at offset 4 is rewritten to fit the cut
        ' file, so only the data chunk's own size runs past the end.
        Dim data As Byte() = File.ReadAllBytes(beeps).Take(1000).ToArray()
        BitConverter.GetBytes(data.Length - 8).CopyTo(data, 4)
        File.WriteAllBytes(Path.Combine(Folder, "broken.wav"), data)
        Assert.ThrowsAny(Of Exception)(Function() ANALYZE_MARKER_SOUNDS(Path.Combine(Folder, "broken.wav"), 0.2F))
    End Sub

    <Fact>
    Sub GetDurationReadsHundredths()
        ' Precision 2 compares to two decimal places.
        Assert.Equal(6.5F, GET_DURATION(WriteWav("long.wav", (6.5, False))), 2)
    End Sub

    ''' <summary>Times scale from the WAV's length to the MP4's; guides and times pair by position
    ''' and the longer list loses its surplus.</summary>
    <Fact>
    Sub ScaleAndMergeTimes()
        Dim times As New TimeSpanCollection From {TimeSpan.Zero, TimeSpan.FromSeconds(10)}
        ' Each time is multiplied by 121.2 / 120 = 1.01, so 10 s becomes 10.1 and 0 stays 0.
        Assert.Equal({0, 10.1}, SCALE_TIMESPANS(times, 120, 121.2F).Select(Function(time) Math.Round(time.TotalSeconds, 3)))
        Dim guides As New GuideCollection
        guides.Add(GuideType.Slide, 1, 0, TimeSpan.Zero)
        guides.Add(GuideType.SlideAnimation, 1, 1, TimeSpan.Zero)
        guides.Add(GuideType.PresentationEnd, 0, 0, TimeSpan.Zero)
        ' Three guides meet two times. Guide 1 gets 0, guide 2 gets 10, and PresentationEnd has no
        ' time and is dropped. ToString gives type, slide, animation and seconds, tab-separated.
        Assert.Equal({"Slide" & vbTab & "1" & vbTab & "0" & vbTab & "0.000", "SlideAnimation" & vbTab & "1" & vbTab & "1" & vbTab & "10.000"},
                     MERGE_GUIDES(guides, times).Select(Function(guide) guide.ToString()))
    End Sub

    ''' <summary>
    ''' Guide i begins at i seconds, so the expected times below read as positions in the list.
    ''' </summary>
    Private Shared Function Guides(ParamArray items As (Type As GuideType, Slide As Integer, Animation As Integer)()) As GuideCollection
        Dim collection As New GuideCollection
        For i As Integer = 0 To items.Length - 1
            collection.Add(items(i).Type, items(i).Slide, items(i).Animation, TimeSpan.FromSeconds(i))
        Next
        Return collection
    End Function

    ''' <summary>Chapter titles follow what each slide has; the slide's own chapter hides behind a
    ''' transition with animations, auto steps and the end always hide, and a chapter lasts until
    ''' the next guide, hidden or not.</summary>
    <Fact>
    Sub OldGuidesTitleAndHideChapters()
        ' Fourteen guides, beginning at 0 through 13 seconds.
        Dim oldGuides = TO_OLD_GUIDES(Guides(
            (GuideType.Slide, 1, 0), (GuideType.SlideAnimation, 1, 1), (GuideType.SlideAnimationEnd, 1, 0),
            (GuideType.SlideTransition, 2, 0), (GuideType.Slide, 2, 0), (GuideType.SlideAnimationAuto, 2, 1), (GuideType.SlideAnimation, 2, 2), (GuideType.SlideAnimationEnd, 2, 0),
            (GuideType.Slide, 3, 0), (GuideType.SlideAnimationAuto, 3, 1), (GuideType.SlideAnimation, 3, 2),
            (GuideType.SlideTransition, 4, 0), (GuideType.Slide, 4, 0), (GuideType.PresentationEnd, 0, 0)))
        ' Slide 2's transition at 3 shows "Slide 2 T", while its Slide guide at 4 and the auto
        ' step at 5 get no chapter. Slide 4's transition at 11 and its Slide guide at 12 both
        ' show, as "Slide 4 T" and "Slide 4 C". Slide 3's auto step at 9 and PresentationEnd at 13
        ' get no chapter.
        Assert.Equal({"Slide 1@0", "Slide 1-2@1", "Slide 1 C@2", "Slide 2 T@3", "Slide 2-2@6", "Slide 2 C@7", "Slide 3 A@8", "Slide 3-2@10", "Slide 4 T@11", "Slide 4 C@12"},
                     oldGuides.Select(Function(guide) guide.title & "@" & guide.beginTime.TotalSeconds))
        ' Each chapter lasts 1 s, the gap to the very next guide even when that guide has no
        ' chapter of its own; every chapter carries slideCount 4.
        Assert.True(oldGuides.All(Function(guide) guide.duration = TimeSpan.FromSeconds(1) AndAlso guide.slideCount = 4))
        ' oldGuides(4) is the "Slide 2-2" chapter.
        Assert.Equal(2, oldGuides(4).clickCount)
    End Sub

    <Fact>
    Sub ParaparaGuidesTakeOneFrameEach()
        Dim parapara = TO_PARAPARA_GUIDES(Guides((GuideType.Slide, 1, 0), (GuideType.SlideAnimation, 1, 1), (GuideType.SlideAnimationEnd, 1, 0), (GuideType.PresentationEnd, 0, 0)), 2)
        ' The gaps between the expected begin times are 0.25, 0.5 and 0.5 seconds.
        Assert.Equal({"Slide@0", "SlideAnimation@0.25", "SlideAnimationEnd@0.75", "PresentationEnd@1.25"}, parapara.Select(Function(guide) guide.Type.ToString() & "@" & guide.BeginTime.TotalSeconds))
    End Sub

    Private Shared Function BigEndian(value As Integer) As Byte()
        ' BitConverter gives little-endian bytes on little-endian machines; reversing them gives
        ' the big-endian order that the box fields use.
        Return BitConverter.GetBytes(value).Reverse().ToArray()
    End Function

    ''' <summary>Each appends one box: size, type, 00 72 0C 02, the payload and the length of the
    ''' fixed bytes and payload.</summary>
    <Fact>
    Sub DoramichanBoxesAreAppended()
        Dim mp4Path As String = Path.Combine(Folder, "boxes.mp4"), chapterPath As String = Path.Combine(Folder, "chapter.txt")
        Directory.CreateDirectory(Folder)
        File.WriteAllBytes(mp4Path, New Byte() {1, 2, 3})
        File.WriteAllText(chapterPath, "[1]")
        ' Appends to a 3-byte file, so the new box starts at offset 3.
        ADD_DORAMICHAN(mp4Path, chapterPath)
        ' The payload for "[1]": name length 13, the name, content length 3, the content, then two
        ' zero Int32 values, for 4 + 13 + 4 + 3 + 4 + 4 = 32 bytes.
        Dim payload As Byte() = BigEndian(13).Concat(Encoding.ASCII.GetBytes("/chapter.json")).Concat(BigEndian(3)).Concat(Encoding.ASCII.GetBytes("[1]")).Concat(BigEndian(0)).Concat(BigEndian(0)).ToArray()
        ' Size counts 4 size bytes, 4 type bytes, 4 fixed bytes, the payload and the 4-byte
        ' trailer, so 32 gives 48; the trailer holds 32 + 4 = 36.
        Dim expected As Byte() = New Byte() {1, 2, 3}.Concat(BigEndian(payload.Length + 16)).Concat(Encoding.ASCII.GetBytes("wwmi")).Concat(New Byte() {0, 114, 12, 2}).Concat(payload).Concat(BigEndian(payload.Length + 4)).ToArray()
        Assert.Equal(expected, File.ReadAllBytes(mp4Path))

        ' An empty file, so the old-style box is the whole file.
        File.WriteAllBytes(mp4Path, New Byte() {})
        ADD_DORAMICHAN_OLD(mp4Path, chapterPath)
        ' The old layout puts a JSON index, giving the offset and length of the chapter text
        ' within the data that follows, ahead of that text.
        Dim index As Byte() = Encoding.ASCII.GetBytes("[{""offset"":0,""length"":3,""filename"":""chapter.txt"",""type"":""chapter""}]")
        payload = BigEndian(index.Length).Concat(index).Concat(Encoding.ASCII.GetBytes("[1]")).ToArray()
        ' The same framing as above, with the type "wwm " including its trailing space.
        expected = BigEndian(payload.Length + 16).Concat(Encoding.ASCII.GetBytes("wwm ")).Concat({0, 114, 12, 2}).Concat(payload).Concat(BigEndian(payload.Length + 4)).ToArray()
        Assert.Equal(expected, File.ReadAllBytes(mp4Path))
    End Sub

    ''' <summary>The first 8192 bytes (all of a shorter file) are XORed with &amp;HFB; twice restores.</summary>
    <Fact>
    Sub ScrambleBothWays()
        Dim filePath As String = Path.Combine(Folder, "scramble.mp4")
        Directory.CreateDirectory(Folder)
        ' 10000 bytes reaches past the 8192 limit; 100 bytes stays under it.
        For Each length As Integer In {10000, 100}
            Dim data As Byte() = Enumerable.Range(0, length).Select(Function(i) CByte(i Mod 256)).ToArray()
            File.WriteAllBytes(filePath, data)
            SCRAMBLE_MP4(filePath)
            ' Bytes from index 8192 onward must be left unchanged.
            Assert.Equal(data.Select(Function(value, i) If(i < 8192, value Xor CByte(&HFB), value)), File.ReadAllBytes(filePath))
            SCRAMBLE_MP4(filePath)
            Assert.Equal(data, File.ReadAllBytes(filePath))
        Next
    End Sub

End Class
