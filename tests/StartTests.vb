Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>The dialog as it opens, its presets, the output file, closing, and the refusals at start.</summary>
Public Class StartTests

    ''' <summary>
    ''' Every test writes the deck again, so no test depends on what an earlier one left.
    ''' </summary>
    Private Shared ReadOnly DeckPath As String = Path.Combine(Path.GetTempPath(), "PPTX2WWM-decks", "start.pptx")

    Private Shared Function Settings(form As Main) As Object()
        ' Vertical resolution, frame rate and quality, in the order that the expected arrays use.
        Return {form.VerticalResolutionDomainUpDown.SelectedItem, form.FrameRateDomainUpDown.SelectedItem, form.QualityDomainUpDown.SelectedItem}
    End Function

    <Fact>
    Sub StartShowsTheDialogOnTheActivePresentation()
        WriteSampleDeck(DeckPath)
        ' Ending the Using closes the dialog and waits for its UI thread.
        Using dialog As New Dialog(DeckPath)
            ' The checks run on the UI thread, and a failed check throws back here through Invoke.
            dialog.Invoke(Sub()
                              Dim form As Main = dialog.Form
                              Assert.Equal("WW Media version " & GetType(Main).Assembly.GetName().Version.ToString(), form.Text)
                              Assert.Equal(Path.ChangeExtension(DeckPath, ".wwm"), form.SaveFilePathTextBox.Text)
                              Assert.True(form.NormalRadioButton.Checked)
                              ' The normal preset is 540 lines, 20 frames per second and quality
                              ' 50.
                              Assert.Equal({540, 20, 50}, Settings(form))
                              Assert.False(form.CustomSettingGroupBox.Enabled)
                          End Sub)
        End Using
    End Sub

    <Fact>
    Sub PresetsSetTheirValuesAndCustomAllowsAnyListedValue()
        WriteSampleDeck(DeckPath)
        Using dialog As New Dialog(DeckPath)
            dialog.Invoke(Sub()
                              Dim form As Main = dialog.Form
                              ' PerformClick runs the same Click handlers that a user's click
                              ' would.
                              form.SizeRadioButton.PerformClick()
                              Assert.Equal({360, 10, 50}, Settings(form))
                              Assert.False(form.CustomSettingGroupBox.Enabled)
                              form.QualityRadioButton.PerformClick()
                              Assert.Equal({720, 30, 85}, Settings(form))
                              Assert.False(form.CustomSettingGroupBox.Enabled)
                              form.NormalRadioButton.PerformClick()
                              Assert.Equal({540, 20, 50}, Settings(form))
                              form.CustomRadioButton.PerformClick()
                              Assert.True(form.CustomSettingGroupBox.Enabled)
                              form.VerticalResolutionDomainUpDown.SelectedIndex = 0
                              form.FrameRateDomainUpDown.SelectedIndex = form.FrameRateDomainUpDown.Items.Count - 1
                              form.QualityDomainUpDown.SelectedIndex = form.QualityDomainUpDown.Items.Count - 1
                              ' The resolution list starts at 1600, and the last frame rate and
                              ' quality items are 10 and 1.
                              Assert.Equal({1600, 10, 1}, Settings(form))
                          End Sub)
        End Using
    End Sub

    ''' <summary>Clicks 選択, checks that the save dialog opens at the current path, types fileName
    ''' and answers with OK or Cancel; returns the output box afterwards.</summary>
    Private Shared Function ChooseOutputFile(dialog As Dialog, fileName As String, accept As Boolean) As String
        Dim saveDialog As SaveFileDialog = dialog.Form.WwmSaveFileDialog
        ' part reads a private FileDialog field, by name, from this save dialog.
        Dim part = Function(name As String) GetType(FileDialog).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(saveDialog)
        ' The save dialog's own window; its Visible property tells when the dialog is up.
        Dim fileDialogForm As Form = CType(part("form"), Form)
        ' Posted rather than invoked: showing the save dialog blocks the UI thread until it
        ' closes, so the test thread must stay free to poll.
        dialog.Form.BeginInvoke(New Action(AddressOf dialog.Form.SelectSaveFilePathButton.PerformClick))
        Do Until fileDialogForm.Visible
            Thread.Sleep(100)
        Loop
        ' The save dialog runs its own message loop on the UI thread, so Invoke still reaches that
        ' thread while the dialog is open.
        dialog.Invoke(Sub()
                          Assert.Equal(Path.GetDirectoryName(DeckPath), saveDialog.InitialDirectory)
                          ' For start.pptx the dialog proposes the file name start.wwm.
                          Assert.Equal("start.wwm", CType(part("fileNameComboBox"), ComboBox).Text)
                          CType(part("fileNameComboBox"), ComboBox).Text = fileName
                          CType(part(If(accept, "openSaveButton", "cancelButton")), Button).PerformClick()
                      End Sub)
        ' The output box is read only after the save dialog has closed.
        Do While fileDialogForm.Visible
            Thread.Sleep(100)
        Loop
        Dim text As String = Nothing
        dialog.Invoke(Sub() text = dialog.Form.SaveFilePathTextBox.Text)
        Return text
    End Function

    <Fact>
    Sub ChooseTheOutputFile()
        WriteSampleDeck(DeckPath)
        Dim chosenPath As String = Path.Combine(Path.GetDirectoryName(DeckPath), "chosen.wwm")
        ' Deleted first, so the file is not left over from an earlier run.
        File.Delete(chosenPath)
        Using dialog As New Dialog(DeckPath)
            ' Cancel keeps the default path even though a full path was typed.
            Assert.Equal(Path.ChangeExtension(DeckPath, ".wwm"), ChooseOutputFile(dialog, chosenPath, False))
        End Using
        Using dialog As New Dialog(DeckPath)
            ' OK with the bare name "chosen" gives a full path in the deck's folder with .wwm
            ' added.
            Assert.Equal(chosenPath, ChooseOutputFile(dialog, "chosen", True))
        End Using
    End Sub

    <Fact>
    Sub CloseEndsTheDialogAndReleasesTheMutex()
        WriteSampleDeck(DeckPath)
        ' Not a Using, so the form can be checked after Dispose.
        Dim dialog As New Dialog(DeckPath)
        dialog.Invoke(Sub() dialog.Form.CloseButton.PerformClick())
        ' Dispose finds the form already disposed and skips posting Close, then joins the UI
        ' thread.
        dialog.Dispose()
        Assert.True(dialog.Form.IsDisposed)
        Using mutex As New Mutex(False, "PPTX2WWM")
            ' WaitOne(0) succeeds at once only if no other thread holds the named mutex.
            Assert.True(mutex.WaitOne(0))
            mutex.ReleaseMutex()
        End Using
    End Sub

    ''' <summary>Each refusal shows its message and ends the program; the harness runs the program
    ''' in a process of its own (see Harness.vb).</summary>
    <Theory>
    <InlineData("no presentation", "プレゼンテーションファイルを開いてください.")>
    <InlineData("no slides", "プレゼンテーションファイルにスライドが含まれていません.")>
    <InlineData("ppsx", "プレゼンテーションファイルを以下の形式で保存してください.")>
    <InlineData("unsaved", "プレゼンテーションファイルを保存してください.")>
    <InlineData("mutex", "他のWW Media変換ダイアログを閉じてから起動してください.")>
    Sub StartRefusesAndEnds(refusal As String, message As String)
        ' The ppsx case uses the same sample deck written under a .ppsx name.
        Dim deck As String = If(refusal = "ppsx", Path.ChangeExtension(DeckPath, ".ppsx"), DeckPath)
        If refusal = "no slides" Then WriteDeck(deck, {}) Else WriteSampleDeck(deck)
        ' The test assembly runs itself as a separate process with the refusal as its argument,
        ' spaces turned to underscores: "no slides" becomes "no_slides".
        Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" {1}", GetType(StartTests).Assembly.Location, refusal.Replace(" ", "_"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        ' Every case but "no presentation" gets the deck path.
        start.EnvironmentVariables("POWERPOINT_PRESENTATION") = If(refusal = "no presentation", "", deck)
        Using program As Process = Process.Start(start)
            ' Reads the whole output before waiting, so the child cannot stall on a full pipe;
            ' ReadToEnd returns once the child closes its output.
            Dim output As String = program.StandardOutput.ReadToEnd()
            Assert.True(program.WaitForExit(60000))
            ' The first line printed must be this refusal's message.
            Assert.StartsWith("message: " & message, output)
            ' Exactly one message box was shown.
            Assert.Equal(1, output.Split({"message: "}, StringSplitOptions.None).Length - 1)
            ' "dialog" never printed, so the form never reached its filled state.
            Assert.DoesNotContain("dialog", output)
        End Using
    End Sub

End Class
