' Stand-in for PowerPoint (see Application.vb): CreateVideo is a plain renderer through Debian's
' ffmpeg. It draws no slide content: each shown slide is one plain colour for as long as it plays,
' and every sound of the timing tree that is not muted plays when its effect or transition starts.
Imports System.IO
Imports System.Globalization

Namespace Microsoft.Office.Interop.PowerPoint

    Partial Public Class Presentation

        Public ReadOnly Property CreateVideoStatus As PpMediaTaskStatus = PpMediaTaskStatus.ppMediaTaskStatusNone

        ''' <summary>
        ''' Timeline: a slide with a transition starts with it (its Duration and sound); then its
        ''' main sequence plays click group after click group with no wait, a sub-group starting
        ''' when the one before ends and with-effects together, each effect lasting its Duration;
        ''' then the slide stays DefaultSlideDuration seconds. Hidden slides are skipped. Written
        ''' as ASF (wmv2, wmav2) for .wmv, else as MP4 (H.264, AAC); no sound, no audio stream.
        ''' </summary>
        Public Sub CreateVideo(FileName As String, Optional UseTimingsAndNarrations As Boolean = True, Optional DefaultSlideDuration As Integer = 5, Optional VertResolution As Integer = 720, Optional FramesPerSecond As Integer = 30, Optional Quality As Integer = 85)
            ' Unlike PowerPoint, whose CreateVideo returns at once and renders in the background
            ' while CreateVideoStatus reports progress, this stub blocks until ffmpeg exits.
            ' CreateVideoStatus is therefore already Done or Failed when the call returns.
            _CreateVideoStatus = PpMediaTaskStatus.ppMediaTaskStatusInProgress
            Dim workDirectory As String = Path.Combine(Path.GetTempPath(), "PowerPoint", Guid.NewGuid().ToString())
            Directory.CreateDirectory(workDirectory)
            Dim inputs As New List(Of String), filters As New List(Of String), segments As New List(Of String), sounds As New List(Of String), soundDelays As New List(Of Double)
            Dim size As XmlElement = SelectElement(Xml("ppt/presentation.xml"), "/p:presentation/p:sldSz")
            Dim height As Integer = (VertResolution \ 2) * 2
            Dim width As Integer = CInt(height * Val(size.GetAttribute("cx")) / Val(size.GetAttribute("cy")) / 2) * 2
            Dim time As Double = 0

            Dim addSound = Sub(slide As Slide, relationshipId As String, startTime As Double)
                               Dim part As String = slide.RelatedPart(relationshipId)
                               Dim soundPath As String = Path.Combine(workDirectory, sounds.Count & Path.GetExtension(part))
                               File.WriteAllBytes(soundPath, PartData(part))
                               sounds.Add(soundPath)
                               soundDelays.Add(startTime)
                           End Sub

            For Each slide As Slide In Slides
                If slide.SlideShowTransition.Hidden = Core.MsoTriState.msoTrue Then Continue For
                Dim slideStart As Double = time
                Dim transition As XmlElement = slide.SlideShowTransition.Transitions.FirstOrDefault()
                If slide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
                    For Each embed As XmlAttribute In transition.SelectNodes("p:sndAc/p:stSnd/p:snd/@r:embed", NamespacesOf(transition))
                        addSound(slide, embed.Value, time)
                    Next
                    time += slide.SlideShowTransition.Duration
                End If
                Dim subGroupStart As Double = time, lastEnd As Double = time
                For Each item As Effect In slide.TimeLine.MainSequence
                    If item.CTn.GetAttribute("nodeType") <> "withEffect" Then subGroupStart = lastEnd
                    For Each embed As XmlAttribute In item.CTn.SelectNodes("p:subTnLst/p:audio[not(p:cMediaNode/@mute = '1')]/p:cMediaNode/p:tgtEl/p:sndTgt/@r:embed", NamespacesOf(item.CTn))
                        addSound(slide, embed.Value, subGroupStart)
                    Next
                    lastEnd = Math.Max(lastEnd, subGroupStart + item.Timing.Duration)
                Next
                time = lastEnd + DefaultSlideDuration
                If time > slideStart Then
                    Dim i As Integer = slide.SlideIndex
                    inputs.Add(String.Format(CultureInfo.InvariantCulture, "-f lavfi -i color=c=0x{0:X2}{1:X2}{2:X2}:s={3}x{4}:r={5}:d={6:0.000}", (i * 97 + 60) Mod 256, (i * 57 + 120) Mod 256, (i * 151 + 30) Mod 256, width, height, FramesPerSecond, time - slideStart))
                    segments.Add(String.Format("[{0}:v]", segments.Count))
                End If
            Next
            If segments.Count = 0 Then
                inputs.Add(String.Format("-f lavfi -i color=c=black:s={0}x{1}:r={2}:d=1", width, height, FramesPerSecond))
                segments.Add("[0:v]")
                time = 1
            End If
            filters.Add(String.Join("", segments) & String.Format("concat=n={0}:v=1:a=0[v]", segments.Count))
            For i As Integer = 0 To sounds.Count - 1
                inputs.Add(String.Format("-i ""{0}""", sounds(i)))
                filters.Add(String.Format(CultureInfo.InvariantCulture, "[{0}:a]adelay={1:0}:all=1,aresample=44100,aformat=channel_layouts=stereo[a{2}]", segments.Count + i, soundDelays(i) * 1000, i))
            Next
            Dim audio As String = "-an"
            If sounds.Count > 0 Then
                filters.Add(String.Join("", Enumerable.Range(0, sounds.Count).Select(Function(i) "[a" & i & "]")) & String.Format("amix=inputs={0}:normalize=0:duration=longest,apad[a]", sounds.Count))
                audio = "-map ""[a]"" -ar 44100 -ac 2 -c:a " & If(IsWmv(FileName), "wmav2", "aac")
            End If
            Dim video As String = If(IsWmv(FileName), "-c:v wmv2 -q:v " & (2 + (100 - Quality) * 29 \ 100) & " -f asf", "-c:v libx264 -pix_fmt yuv420p -crf " & (51 - Quality \ 2) & " -f mp4")
            Dim arguments As String = String.Format(CultureInfo.InvariantCulture, "-nostdin -y -loglevel error {0} -filter_complex ""{1}"" -map ""[v]"" {2} {3} -t {4:0.000} ""{5}""",
                                                    String.Join(" ", inputs), String.Join(";", filters), video, audio, time, LocalPath(FileName))
            Try
                Using ffmpeg As Process = Process.Start(New ProcessStartInfo("ffmpeg", arguments) With {.UseShellExecute = False, .RedirectStandardError = True})
                    ffmpeg.StandardError.ReadToEnd()
                    ffmpeg.WaitForExit()
                    _CreateVideoStatus = If(ffmpeg.ExitCode = 0, PpMediaTaskStatus.ppMediaTaskStatusDone, PpMediaTaskStatus.ppMediaTaskStatusFailed)
                End Using
            Catch ex As ComponentModel.Win32Exception
                _CreateVideoStatus = PpMediaTaskStatus.ppMediaTaskStatusFailed
            Finally
                Directory.Delete(workDirectory, True)
            End Try
        End Sub

        Private Shared Function IsWmv(fileName As String) As Boolean
            Return Path.GetExtension(LocalPath(fileName)).ToLower() = ".wmv"
        End Function

    End Class

End Namespace
