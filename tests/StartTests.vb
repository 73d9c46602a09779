Public Class StartTests

    <Fact>
    Sub StartShowsTheDialogOnTheActivePresentation()
        WriteSampleDeck("/tmp/sample/deck.pptx")
        Using dialog As New Dialog("/tmp/sample/deck.pptx")
            dialog.Invoke(Sub()
                              Console.WriteLine(dialog.Form.Text)
                              Console.WriteLine(dialog.Form.SaveFilePathTextBox.Text)
                              Console.WriteLine("{0} {1} {2} [{3}] [{4}]", dialog.Form.VerticalResolutionDomainUpDown.SelectedItem, dialog.Form.FrameRateDomainUpDown.SelectedItem, dialog.Form.QualityDomainUpDown.SelectedItem, dialog.Form.VerticalResolutionDomainUpDown.Text, dialog.Form.FrameRateDomainUpDown.SelectedIndex)
                          End Sub)
        End Using
    End Sub

End Class
