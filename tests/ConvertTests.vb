Imports System.Text
Imports System.Threading

''' <summary>変換 through the dialog as the program runs it, on the deck to try.</summary>
Public Class ConvertTests

    Private Shared ReadOnly DeckPath As String = Path.Combine(Path.GetTempPath(), "PPTX2WWM-decks", "deck.pptx")
    Private Shared ReadOnly WwmPath As String = Path.ChangeExtension(DeckPath, ".wwm")

    ''' <summary>The work folder of the last conversion, temp/PPTX2WWM/&lt;timestamp&gt;.</summary>
    Private Shared Function WorkFolder() As String
        Return Directory.GetDirectories(Path.Combine(Path.GetTempPath(), GetType(Main).Assembly.GetName().Name)).Single()
    End Function

    ''' <summary>Runs ffprobe on a file and returns what it prints.</summary>
    Friend Shared Function Probe(filePath As String, arguments As String) As String
        Using ffprobe As Process = Process.Start(New ProcessStartInfo("ffprobe", String.Format("-v error {0} ""{1}""", arguments, filePath)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = ffprobe.StandardOutput.ReadToEnd()
            ffprobe.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>XORs the first 8192 bytes of a .wwm back into an MP4 and returns its path.</summary>
    Friend Shared Function Unscramble(wwmPath As String) As String
        Dim data As Byte() = File.ReadAllBytes(wwmPath)
        For i As Integer = 0 To Math.Min(8192, data.Length) - 1
            data(i) = data(i) Xor CByte(&HFB)
        Next
        Dim mp4Path As String = Path.ChangeExtension(wwmPath, ".mp4")
        File.WriteAllBytes(mp4Path, data)
        Return mp4Path
    End Function

    ''' <summary>The chapters of an MP4 as "seconds title" lines.</summary>
    Friend Shared Function Chapters(mp4Path As String) As String()
        Return Probe(mp4Path, "-show_entries chapter=start_time:chapter_tags=title -of csv=p=0").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(line) String.Format("{0:0.000} {1}", Double.Parse(line.Split(","c)(0), Globalization.CultureInfo.InvariantCulture), line.Substring(line.IndexOf(","c) + 1))).ToArray()
    End Function

    Friend Shared Function Titles(mp4Path As String) As String()
        Return Chapters(mp4Path).Select(Function(line) line.Substring(line.IndexOf(" "c) + 1)).ToArray()
    End Function

    ''' <summary>The old guides of a guide folder (0110 or 0210) as "seconds title" lines.</summary>
    Private Shared Function OldGuides(folder As String) As String()
        Return File.ReadAllLines(Path.Combine(WorkFolder(), folder, "old_guides.txt")).Select(Function(line) line.Split(vbTab(0))).
            Select(Function(fields) fields(4) & " " & fields(6)).ToArray()
    End Function

    ''' <summary>
    ''' Clicks 変換 with the given options, checks that the controls lock, the status moves and
    ''' closing is refused while it runs, and returns the message that ends the run.
    ''' </summary>
    Private Shared Function Convert(dialog As Dialog, Optional transitionDisabled As Boolean = False, Optional audioEnabled As Boolean = False, Optional withParapara As Boolean = False) As String
        Dim form As Main = dialog.Form
        dialog.Invoke(Sub()
                          form.TransitionDisabledCheckBox.Checked = transitionDisabled
                          form.AudioEnabledCheckBox.Checked = audioEnabled
                          form.WithParaparaCheckBox.Checked = withParapara
                          form.ConvertButton.PerformClick()
                          Assert.False(form.ConvertButton.Enabled Or form.CloseButton.Enabled Or form.SettingsGroupBox.Enabled Or form.SaveFilePathGroupBox.Enabled)
                          form.Close()
                      End Sub)
        Dim progress As Integer = 0
        Dim message As String = Nothing
        Do Until dialog.Messages.TryTake(message, TimeSpan.FromSeconds(1))
            dialog.Invoke(Sub() If form.StatusLabel.Visible AndAlso form.StatusLabel.Text.Contains("%") Then progress = Math.Max(progress, form.StatusProgressBar.Value))
        Loop
        Assert.True(progress > 0, "the progress bar did not move: " & message)
        Dim unlocked As Boolean = False
        For i As Integer = 1 To 300
            dialog.Invoke(Sub() unlocked = form.ConvertButton.Enabled AndAlso form.CloseButton.Enabled AndAlso form.SettingsGroupBox.Enabled AndAlso Not form.StatusLabel.Visible)
            If unlocked Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(unlocked, "the controls stayed locked")
        Return message
    End Function

    ''' <summary>Converts the deck to try from a new dialog; the run must complete.</summary>
    Private Shared Sub ConvertSampleDeck(Optional version As String = "15.0", Optional transitionDisabled As Boolean = False, Optional audioEnabled As Boolean = False, Optional withParapara As Boolean = False)
        WriteSampleDeck(DeckPath)
        Using dialog As New Dialog(DeckPath, version)
            Assert.Equal("変換が完了しました.", Convert(dialog, transitionDisabled, audioEnabled, withParapara))
        End Using
    End Sub

    ''' <summary>The .wwm reads as an MP4 with the old guides as its chapters and ends in the
    ''' 'wwmi' and 'wwm ' boxes.</summary>
    Private Shared Function CheckWwm(wwmPath As String, guideFolder As String) As String
        Dim mp4Path As String = Unscramble(wwmPath)
        Assert.Equal(OldGuides(guideFolder), Chapters(mp4Path))
        Dim data As Byte() = File.ReadAllBytes(mp4Path)
        Dim offset As Long = data.Length
        Dim types As New List(Of String)
        For Each box As Integer In {0, 1}
            offset -= 12 + BitConverter.ToInt32(data.Skip(CInt(offset) - 4).Take(4).Reverse().ToArray(), 0)
            types.Add(Encoding.ASCII.GetString(data, CInt(offset) + 4, 4))
        Next
        Assert.Equal({"wwm ", "wwmi"}, types)
        Return mp4Path
    End Function

    <Fact>
    Sub ConvertWithPowerPoint2013()
        ConvertSampleDeck()
        Dim mp4Path As String = CheckWwm(WwmPath, "0110")
        Assert.Equal({"Slide 1", "Slide 1-2", "Slide 1 C", "Slide 2 T", "Slide 2-2", "Slide 2 C", "Slide 3 T", "Slide 3 C"}, Titles(mp4Path))
        Dim times As Double() = Chapters(mp4Path).Select(Function(line) Double.Parse(line.Split(" "c)(0), Globalization.CultureInfo.InvariantCulture)).ToArray()
        For Each expected In {0, 2, 5, 7, 14.25, 16.75, 18.75, 21.75}.Select(Function(time, i) (time, i))
            Assert.InRange(times(expected.i), expected.time - 0.05, expected.time + 0.05)
        Next
        Assert.Equal("h264" & vbLf, Probe(mp4Path, "-select_streams v:0 -show_entries stream=codec_name -of csv=p=0"))
    End Sub

    <Fact>
    Sub ConvertWithPowerPoint2010()
        ConvertSampleDeck("14.0")
        Assert.True(File.Exists(Path.Combine(WorkFolder(), "0110", "temp.wmv")))
        Assert.Equal(8, Titles(CheckWwm(WwmPath, "0110")).Length)
    End Sub

    <Fact>
    Sub ConvertWithoutTransitions()
        ConvertSampleDeck(transitionDisabled:=True)
        Assert.Equal({"Slide 1", "Slide 1-2", "Slide 1 C", "Slide 2 A", "Slide 2-2", "Slide 2 C", "Slide 3 C"}, Titles(CheckWwm(WwmPath, "0110")))
    End Sub

    ''' <summary>The deck's effect and transition sounds come out, found as runs of sound the way
    ''' the markers are found, and the marker beeps do not; a deck without sound gives video only.</summary>
    <Fact>
    Sub ConvertWithAudio()
        ConvertSampleDeck(audioEnabled:=True)
        Dim mp4Path As String = CheckWwm(WwmPath, "0110")
        Assert.Equal("aac" & vbLf, Probe(mp4Path, "-select_streams a -show_entries stream=codec_name -of csv=p=0"))
        Dim wavPath As String = Path.ChangeExtension(mp4Path, ".wav")
        CoreB.CONVERT_MP4_TO_WAV(mp4Path, wavPath, 44100, 2)
        Assert.Equal(3, CoreB.ANALYZE_MARKER_SOUNDS(wavPath, 0.2F).Count)

        WriteDeck(DeckPath, {New DeckSlide With {.Shapes = Shape(2), .Timing = Timing({Effect("clickEffect", 2)})}})
        Using dialog As New Dialog(DeckPath)
            Assert.Equal("変換が完了しました.", Convert(dialog, audioEnabled:=True))
        End Using
        Assert.Equal("", Probe(Unscramble(WwmPath), "-select_streams a -show_entries stream=codec_name -of csv=p=0"))
    End Sub

    <Fact>
    Sub ConvertWithParapara()
        ConvertSampleDeck(withParapara:=True)
        CheckWwm(WwmPath, "0110")
        Dim paraparaPath As String = CheckWwm(Path.Combine(Path.GetDirectoryName(WwmPath), "deck(parapara).wwm"), "0210")
        Assert.Equal({"0.000 Slide 1", "0.100 Slide 1-2", "0.300 Slide 1 C", "0.500 Slide 2 T", "1.100 Slide 2-2", "1.300 Slide 2 C", "1.500 Slide 3 T", "1.700 Slide 3 C"}, Chapters(paraparaPath))
        Assert.Equal("5/1,11" & vbLf, Probe(paraparaPath, "-select_streams v:0 -count_frames -show_entries stream=r_frame_rate,nb_read_frames -of csv=p=0"))
    End Sub

    ''' <summary>A run that fails (the output folder is a file, a tool is missing) shows the error
    ''' with the exception text, leaves the status still and the dialog usable.</summary>
    <Fact>
    Sub ConvertFailureShowsTheError()
        WriteSampleDeck(DeckPath)
        Using dialog As New Dialog(DeckPath)
            dialog.Invoke(Sub() dialog.Form.SaveFilePathTextBox.Text = Path.Combine(DeckPath, "deck.wwm"))
            Dim message As String = Convert(dialog)
            Assert.StartsWith("エラーの発生により変換を中断しました." & vbCrLf & vbCrLf, message)
            Assert.Contains("PPTX2WWM.Main.Convert", message)
            dialog.Invoke(Sub() dialog.Form.SaveFilePathTextBox.Text = WwmPath)
            Dim mp4chaps As String = CoreA.FILE_PATH_OF_MP4CHAPS_EXE
            File.Move(mp4chaps, mp4chaps & ".gone")
            Try
                Assert.Contains("ADD_CHAPTER_USING_MP4CHAPS", Convert(dialog))
            Finally
                File.Move(mp4chaps & ".gone", mp4chaps)
            End Try
            Thread.Sleep(1500)
            dialog.Invoke(Sub() Assert.Equal(0, dialog.Form.StatusProgressBar.Value))
            Assert.Equal("変換が完了しました.", Convert(dialog))
        End Using
    End Sub

End Class
