' Converts a PowerPoint presentation into a chaptered MP4 using PowerPoint automation, edits to
' the unpacked package XML, and the 7za, ffmpeg, MP4Box and mp4chaps command-line tools. Most
' path-taking overloads open a deck, apply one change, save it in place and close it, so steps can
' be chained on one file. Chapter times come from sound: CREATE_MARKER_EFFECT_PPOL14/15 insert
' marker effects and return one guide per chapter, DOPE_MARKER_SOUNDS attaches a beep made by
' GENERATE_MARKER_SOUND to each titled marker while muting other media, and ANALYZE_MARKER_SOUNDS
' finds where the beeps start in a 16-bit stereo WAV. SCALE_TIMESPANS maps those times onto the
' MP4's duration, and MERGE_GUIDES pairs them with the guides by position, so the number and order
' of beeps must match the guides after the first. The Guide and OldGuide collections,
' TO_OLD_GUIDES, and the box-appending and key-frame functions then turn the guides into chapter
' data in several forms.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Core

Public Module CoreB

    ''' <summary>
    ''' Removes a directory tree on a best-effort basis. Each child directory is deleted on its own,
    ''' so one locked subtree does not stop the others. The root goes last, which also removes any
    ''' files lying directly in it. Every exception is swallowed, so the caller gets no sign that
    ''' something was left behind, and a missing directory returns at once.
    ''' </summary>
    Public Sub CLEANUP_TEMPORARY(ByVal directoryPath As String)
        If Not Directory.Exists(directoryPath) Then Return

        Try
            For Each childDirectoryPath As String In Directory.GetDirectories(directoryPath)
                Try
                    My.Computer.FileSystem.DeleteDirectory(childDirectoryPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
                Catch ex As Exception
                End Try
            Next

            ' Runs even when some children failed to delete; anything still locked makes this call
            ' throw, and the outer Catch swallows that too.
            My.Computer.FileSystem.DeleteDirectory(directoryPath, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Writes a copy of the open presentation to pptxFilePath in the default save format.
    ''' SaveCopyAs leaves the open presentation tied to its own file, so callers can keep working on
    ''' it. The target is deleted and its folder created first, so no stale file is left at that
    ''' path after a failed save.
    ''' </summary>
    Public Sub SAVE_AS_PPTX(ByVal presentation As Presentation, ByVal pptxFilePath As String)
        DeleteFileIfExists(pptxFilePath)
        CreateParentDirectoryIfNotExists(pptxFilePath)
        presentation.SaveCopyAs(pptxFilePath, PpSaveAsFileType.ppSaveAsDefault, MsoTriState.msoTriStateMixed)
    End Sub

    ''' <summary>
    ''' Opens the source through OpenPresentation and writes the copy. The Finally closes the
    ''' presentation whether the copy succeeds or fails, and ClosePresentation is passed Nothing
    ''' when the open itself failed. ThreadAbortException is rethrown explicitly; other exceptions
    ''' pass up unchanged. The other path-taking overloads below follow the same open, change, close
    ''' shape.
    ''' </summary>
    Public Sub SAVE_AS_PPTX(ByVal presentationFilePath As String, ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(presentationFilePath)
            presentation = OpenPresentation(presentationFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            SAVE_AS_PPTX(presentation, pptxFilePath)
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every slide whose transition is marked hidden. Slides are gathered first and deleted
    ''' in a second pass, so the Slides collection being enumerated is not changed underneath the
    ''' loop.
    ''' </summary>
    Public Sub DELETE_HIDDEN_SLIDE(ByVal presentation As Presentation)
        Dim slides As New List(Of Slide)
        For Each slide As Slide In presentation.Slides
            If slide.SlideShowTransition.Hidden = MsoTriState.msoTrue Then
                slides.Add(slide)
            End If
        Next

        For Each slide As Slide In slides
            slide.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Saves with Save rather than SaveCopyAs, so the file at pptxFilePath itself is overwritten
    ''' with the slides removed.
    ''' </summary>
    Public Sub DELETE_HIDDEN_SLIDE(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            DELETE_HIDDEN_SLIDE(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every effect found in each slide's interactive sequences and leaves the main
    ''' sequence alone. Effects are collected per slide before any deletion, and the Contains check
    ''' keeps one effect object from being queued, and so deleted, twice.
    ''' </summary>
    Public Sub DELETE_INTERACTIVE_SEQUENCES_EFFECT(ByVal presentation As Presentation)
        For Each slide As Slide In presentation.Slides
            Dim effects As New List(Of Effect)
            For Each sequence As Sequence In slide.TimeLine.InteractiveSequences
                For Each effect_ As Effect In sequence
                    If Not effects.Contains(effect_) Then
                        effects.Add(effect_)
                    End If
                Next
            Next

            For Each effect_ As Effect In effects
                effect_.Delete()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Opens the deck, removes the interactive-sequence effects and saves over the same file; the
    ''' Finally closes the deck even when Save throws.
    ''' </summary>
    Public Sub DELETE_INTERACTIVE_SEQUENCES_EFFECT(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            DELETE_INTERACTIVE_SEQUENCES_EFFECT(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes from each slide's main sequence the effects started by a click on a shape or by a
    ''' media bookmark, and keeps those started by a page click. triggerType is set once per slide
    ''' and is changed only by those three trigger kinds. A with-previous or after-previous effect
    ''' therefore inherits the kind of the last click-like effect before it. It is deleted after a
    ''' shape-click effect and kept after a page click, and it is also kept before any click-like
    ''' effect, where the value is still 0.
    ''' </summary>
    Public Sub DELETE_UNSUPPORTED_EFFECT(ByVal presentation As Presentation)
        For Each slide As Slide In presentation.Slides
            Dim triggerType As Integer = 0
            Dim effects As New List(Of Effect)
            For Each effect_ As Effect In slide.TimeLine.MainSequence
                ' A None or Mixed trigger throws NotSupportedException. That stops the whole
                ' method, with earlier slides already changed in memory.
                Select Case effect_.Timing.TriggerType
                    Case MsoAnimTriggerType.msoAnimTriggerOnPageClick
                        triggerType = 1
                    Case MsoAnimTriggerType.msoAnimTriggerOnShapeClick
                        triggerType = 2
                    Case MsoAnimTriggerType.msoAnimTriggerOnMediaBookmark
                        triggerType = 3
                    Case MsoAnimTriggerType.msoAnimTriggerWithPrevious
                    Case MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                    Case MsoAnimTriggerType.msoAnimTriggerNone
                        Throw New NotSupportedException
                    Case MsoAnimTriggerType.msoAnimTriggerMixed
                        Throw New NotSupportedException
                End Select

                ' Example: page-click A, after-previous B, shape-click C, with-previous D. A and B
                ' see 1 and stay; C sets 2 and D inherits 2, so C and D are deleted.
                Select Case triggerType
                    Case 0
                    Case 1
                    Case 2
                        effects.Add(effect_)
                    Case 3
                        effects.Add(effect_)
                End Select
            Next

            ' Deletion waits until the slide's main sequence has been enumerated, so the
            ' collection is not changed while it is being walked.
            For Each effect_ As Effect In effects
                effect_.Delete()
            Next
        Next
    End Sub

    ''' <summary>
    ''' If any slide has a None or Mixed trigger, the exception escapes before Save is reached, so
    ''' the file on disk keeps all its effects.
    ''' </summary>
    Public Sub DELETE_UNSUPPORTED_EFFECT(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            DELETE_UNSUPPORTED_EFFECT(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes main-sequence effects that play, play from a bookmark, pause or stop media; effects
    ''' of every other type are kept. Interactive sequences are not examined. As elsewhere, the
    ''' effects are collected first and deleted once the sequence has been walked.
    ''' </summary>
    Public Sub DELETE_MEDIA_CONTROL_EFFECT(ByVal presentation As Presentation)
        For Each slide As Slide In presentation.Slides
            Dim triggerType As Integer = 0
            Dim effects As New List(Of Effect)
            For Each effect_ As Effect In slide.TimeLine.MainSequence
                Select Case effect_.EffectType
                    Case MsoAnimEffect.msoAnimEffectMediaPlay
                        effects.Add(effect_)
                    Case MsoAnimEffect.msoAnimEffectMediaPlayFromBookmark
                        effects.Add(effect_)
                    Case MsoAnimEffect.msoAnimEffectMediaPause
                        effects.Add(effect_)
                    Case MsoAnimEffect.msoAnimEffectMediaStop
                        effects.Add(effect_)
                End Select
            Next

            For Each effect_ As Effect In effects
                effect_.Delete()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Saves over the same file once every slide is processed; a failure part-way leaves the file
    ''' on disk as it was, because Save is never reached.
    ''' </summary>
    Public Sub DELETE_MEDIA_CONTROL_EFFECT(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            DELETE_MEDIA_CONTROL_EFFECT(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub


    ''' <summary>
    ''' Clamps each main-sequence effect's duration into the range minDuration to maxDuration. With
    ''' 0.5 and 2, a 0.1 s effect becomes 0.5 and a 3 s effect becomes 2. The upper check runs
    ''' second, so if minDuration exceeds maxDuration every effect ends at exactly maxDuration: with
    ''' min 3 and max 2, a 1 s effect goes to 3 and then to 2.
    ''' </summary>
    Public Sub FIX_EFFECT_DURATION(ByVal presentation As Presentation, ByVal minDuration As Single, ByVal maxDuration As Single)
        For Each slide As Slide In presentation.Slides
            For Each effect_ As Effect In slide.TimeLine.MainSequence
                If effect_.Timing.Duration < minDuration Then effect_.Timing.Duration = minDuration
                If effect_.Timing.Duration > maxDuration Then effect_.Timing.Duration = maxDuration
            Next
        Next
    End Sub

    ''' <summary>
    ''' minDuration and maxDuration are passed through unchanged in seconds, and the deck is saved
    ''' in place.
    ''' </summary>
    Public Sub FIX_EFFECT_DURATION(ByVal pptxFilePath As String, ByVal minDuration As Single, ByVal maxDuration As Single)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            FIX_EFFECT_DURATION(presentation, minDuration, maxDuration)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Makes every slide advance on click only and clears any stored automatic advance time, so no
    ''' slide leaves after a timer of its own.
    ''' </summary>
    Public Sub FIX_SLIDE_SHOW_TRANSITION(ByVal presentation As Presentation)
        For Each slide As Slide In presentation.Slides
            slide.SlideShowTransition.AdvanceOnClick = MsoTriState.msoTrue
            slide.SlideShowTransition.AdvanceOnTime = MsoTriState.msoFalse
            slide.SlideShowTransition.AdvanceTime = 0
        Next
    End Sub

    ''' <summary>
    ''' Same open, change, save-in-place and close sequence as the other path overloads.
    ''' </summary>
    Public Sub FIX_SLIDE_SHOW_TRANSITION(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            FIX_SLIDE_SHOW_TRANSITION(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every slide's transition to no entry effect and no sound, and its transition duration
    ''' to 2. Afterwards CREATE_MARKER_EFFECT_PPOL14/15 see ppEffectNone on every slide and so add
    ''' no SlideTransition guides.
    ''' </summary>
    Public Sub DELETE_SLIDE_SHOW_TRANSITION(ByVal presentation As Presentation)
        For Each slide As Slide In presentation.Slides
            slide.SlideShowTransition.EntryEffect = PpEntryEffect.ppEffectNone
            slide.SlideShowTransition.SoundEffect.Type = PpSoundEffectType.ppSoundNone
            slide.SlideShowTransition.Duration = 2
        Next
    End Sub

    ''' <summary>
    ''' Saves over the same file; the Finally closes the deck on every path.
    ''' </summary>
    Public Sub DELETE_SLIDE_SHOW_TRANSITION(ByVal pptxFilePath As String)
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            DELETE_SLIDE_SHOW_TRANSITION(presentation)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a zero-length line at the slide's top-left corner and gives it the name passed in. It
    ''' then appends a fade effect for that line to the end of the main sequence, triggered on page
    ''' click and lasting duration seconds. The name is either a guide title or "(SPACE)".
    ''' DopePptSlidesSlideXml later finds markers in the slide XML by this exact geometry (line
    ''' preset, offset 0,0, extent 0,0) and by that name. Callers move the returned effect into
    ''' place and may change its trigger.
    ''' </summary>
    Public Function APPEND_MARKER_EFFECT(ByVal slide As Slide, ByVal name As String, ByVal duration As Single) As Effect
        Dim shape As Shape = slide.Shapes.AddLine(0, 0, 0, 0)
        shape.Name = name

        Dim markerEffect As Effect = slide.TimeLine.MainSequence.AddEffect(shape, MsoAnimEffect.msoAnimEffectFade, MsoAnimateByLevel.msoAnimateLevelNone, MsoAnimTriggerType.msoAnimTriggerOnPageClick)
        markerEffect.Timing.Duration = duration
        Return markerEffect
    End Function

    ''' <summary>
    ''' Rewrites every slide's main sequence so that each chapter point starts with a click on an
    ''' invisible marker effect, and returns one guide per chapter in playback order. Guide 0 is the
    ''' start of the video and has no marker. Every later guide belongs to exactly one marker
    ''' effect, which DOPE_MARKER_SOUNDS later gives a beep. MERGE_GUIDES pairs guides with detected
    ''' beeps by position, so the order of the guides.Add calls here must match the order in which
    ''' the markers play.
    ''' </summary>
    Public Function CREATE_MARKER_EFFECT_PPOL14(ByVal presentation As Presentation, ByVal duration As Single) As GuideCollection
        ' Guides are appended in the order their markers will play, slide by slide, so the list's
        ' order is the playback order that the beeps will follow.
        Dim guides As New GuideCollection

        ' Guide 0 is SlideTransition when slide 1 has an entry effect and Slide otherwise.
        ' Slides.Item(1) throws when the presentation has no slides.
        Dim firstSlide As Slide = presentation.Slides.Item(1)
        If firstSlide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
            guides.Add(GuideType.SlideTransition, firstSlide.SlideIndex, 0, New TimeSpan)
        Else
            guides.Add(GuideType.Slide, firstSlide.SlideIndex, 0, New TimeSpan)
        End If

        For Each slide As Slide In presentation.Slides
            ' The slide's own effects are copied into a list before any marker is inserted. The
            ' loops below then walk only those effects, and each reference stays valid as markers
            ' are moved around it.
            Dim mainSequenceEffects As New List(Of Effect)
            For Each mainSequenceEffect As Effect In slide.TimeLine.MainSequence
                mainSequenceEffects.Add(mainSequenceEffect)
            Next

            Dim markerEffect As Effect
            ' A (SPACE) marker becomes the slide's first step and starts after previous. Each
            ' slide therefore opens with a marker that DopePptSlidesSlideXml gives no beep.
            markerEffect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
            markerEffect.MoveTo(1)
            markerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
            markerEffect = Nothing

            ' Every slide after the first gets a Slide guide whose click marker sits at position
            ' 2, right after the leading space. Slide 1 gets one only when it has an entry effect,
            ' because otherwise guide 0 already stands for it. With a transition on slide 1, guide
            ' 0 is "Slide 1 Transition" at time 0, and this marker's beep starts the "Slide 1"
            ' guide.
            If slide.SlideIndex > 1 OrElse slide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
                markerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.Slide, slide.SlideIndex, 0, New TimeSpan).Title, duration)
                markerEffect.MoveTo(2)
                markerEffect = Nothing
            End If

            ' Example: slide 2 holds page-click E1, with-previous E2 and page-click E3, and slide
            ' 3 has no transition. The order becomes: space, Slide 2, Animation 1, E1, E2, space,
            ' Animation 2, E3, space, Animation End, space. The guides added are Slide 2, Slide 2
            ' Animation 1, Slide 2 Animation 2 and Slide 2 Animation End.
            If mainSequenceEffects.Count > 0 Then
                Dim animationIndex As Integer = 0

                Dim mainSequenceEffect As Effect

                mainSequenceEffect = mainSequenceEffects.Item(0)
                ' When the first effect starts automatically, an Auto guide numbered 1 and its
                ' marker go before it. The effect is switched to after previous, so it waits for
                ' that marker instead of starting with the slide. animationIndex is then already
                ' 1, so the first click guide is numbered 2.
                If mainSequenceEffect.Timing.TriggerType <> MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                    animationIndex += 1
                    Dim autoMarkerEffect As Effect
                    autoMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimationAuto, slide.SlideIndex, animationIndex, New TimeSpan).Title, duration)
                    autoMarkerEffect.MoveBefore(mainSequenceEffect)
                    autoMarkerEffect = Nothing
                    mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                End If

                ' Each click-triggered effect gets a numbered click marker placed just before it
                ' and is itself switched to after previous. The marker's click therefore starts
                ' the group, and its beep comes right before the group's first effect.
                For i As Integer = 0 To mainSequenceEffects.Count - 1
                    mainSequenceEffect = mainSequenceEffects.Item(i)

                    If mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                        animationIndex += 1
                        Dim clickMarkerEffect As Effect
                        clickMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimation, slide.SlideIndex, animationIndex, New TimeSpan).Title, duration)
                        clickMarkerEffect.MoveBefore(mainSequenceEffect)
                        clickMarkerEffect = Nothing
                        mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                    End If

                    ' A (SPACE) marker closes each click group, placed after the last effect or
                    ' after any effect whose successor is click-triggered. The successor's trigger
                    ' is read before its own iteration switches it to after previous, so this test
                    ' still sees the original trigger.
                    If i = mainSequenceEffects.Count - 1 OrElse mainSequenceEffects.Item(i + 1).Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                        Dim spaceMarkerEffect As Effect
                        spaceMarkerEffect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
                        spaceMarkerEffect.MoveAfter(mainSequenceEffect)
                        spaceMarkerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                        spaceMarkerEffect = Nothing
                    End If
                Next

                Dim endMarkerEffect As Effect
                ' The end marker is added only for slides that had effects. It goes to the very
                ' end, after the group's closing space, and yields a SlideAnimationEnd guide once
                ' the last animation has run.
                endMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimationEnd, slide.SlideIndex, 0, New TimeSpan).Title, duration)
                endMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                endMarkerEffect = Nothing
            End If

            ' Every slide ends with a (SPACE) marker, even a slide without effects. The beep of
            ' the following transition or presentation-end marker is thus kept apart from the beep
            ' before it by duration seconds without a beep.
            Dim tailSpaceMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
            tailSpaceMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
            tailSpaceMarkerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
            tailSpaceMarkerEffect = Nothing

            ' When the next slide has an entry effect, its SlideTransition guide carries the next
            ' slide's index, but its marker is the last step of this slide, so that beep plays
            ' just before the slide change.
            If slide.SlideIndex < presentation.Slides.Count Then
                Dim nextSlide As Slide = presentation.Slides.Item(slide.SlideIndex + 1)
                If nextSlide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
                    Dim transitionMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideTransition, nextSlide.SlideIndex, 0, New TimeSpan).Title, duration)
                    transitionMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                    transitionMarkerEffect = Nothing
                End If
            Else
                ' The last slide instead ends with a PresentationEnd guide, stored with slide
                ' index 0.
                Dim presentationEndMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.PresentationEnd, 0, 0, New TimeSpan).Title, duration)
                presentationEndMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                presentationEndMarkerEffect = Nothing
            End If
        Next


        Return guides
    End Function

    ''' <summary>
    ''' The guides are returned only after the deck with its markers has been saved in place. Any
    ''' failure, Save included, propagates, so a caller never receives guides for a file that was
    ''' not saved.
    ''' </summary>
    Public Function CREATE_MARKER_EFFECT_PPOL14(ByVal pptxFilePath As String, ByVal duration As Single) As GuideCollection
        Dim guides As GuideCollection = Nothing
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            guides = CREATE_MARKER_EFFECT_PPOL14(presentation, duration)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
        Return guides
    End Function

    ''' <summary>
    ''' Builds the same guides, in the same order, as CREATE_MARKER_EFFECT_PPOL14, with one
    ''' difference. On a slide that has effects, an extra after-previous (SPACE) marker goes
    ''' directly before the first original effect, ahead of any Auto or click marker. A step with no
    ''' beep then also separates the Slide marker from the first animation marker. (SPACE) markers
    ''' add no guide, so the returned list is identical for the same deck.
    ''' </summary>
    Public Function CREATE_MARKER_EFFECT_PPOL15(ByVal presentation As Presentation, ByVal duration As Single) As GuideCollection
        Dim guides As New GuideCollection

        Dim firstSlide As Slide = presentation.Slides.Item(1)
        If firstSlide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
            guides.Add(GuideType.SlideTransition, firstSlide.SlideIndex, 0, New TimeSpan)
        Else
            guides.Add(GuideType.Slide, firstSlide.SlideIndex, 0, New TimeSpan)
        End If

        For Each slide As Slide In presentation.Slides
            Dim mainSequenceEffects As New List(Of Effect)
            For Each mainSequenceEffect As Effect In slide.TimeLine.MainSequence
                mainSequenceEffects.Add(mainSequenceEffect)
            Next

            Dim markerEffect As Effect
            markerEffect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
            markerEffect.MoveTo(1)
            markerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
            markerEffect = Nothing

            If slide.SlideIndex > 1 OrElse slide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
                markerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.Slide, slide.SlideIndex, 0, New TimeSpan).Title, duration)
                markerEffect.MoveTo(2)
                markerEffect = Nothing
            End If

            If mainSequenceEffects.Count > 0 Then
                Dim animationIndex As Integer = 0

                Dim mainSequenceEffect As Effect

                ' The head space is placed first. The Auto or click marker moved before the same
                ' effect afterwards lands between this space and the effect.
                mainSequenceEffect = mainSequenceEffects.Item(0)
                Dim headSpaceMarkerEffect As Effect
                headSpaceMarkerEffect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
                headSpaceMarkerEffect.MoveBefore(mainSequenceEffect)
                headSpaceMarkerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                headSpaceMarkerEffect = Nothing
                If mainSequenceEffect.Timing.TriggerType <> MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                    animationIndex += 1
                    Dim autoMarkerEffect As Effect
                    autoMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimationAuto, slide.SlideIndex, animationIndex, New TimeSpan).Title, duration)
                    autoMarkerEffect.MoveBefore(mainSequenceEffect)
                    autoMarkerEffect = Nothing
                    mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                End If

                For i As Integer = 0 To mainSequenceEffects.Count - 1
                    mainSequenceEffect = mainSequenceEffects.Item(i)

                    If mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                        animationIndex += 1
                        Dim clickMarkerEffect As Effect
                        clickMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimation, slide.SlideIndex, animationIndex, New TimeSpan).Title, duration)
                        clickMarkerEffect.MoveBefore(mainSequenceEffect)
                        clickMarkerEffect = Nothing
                        mainSequenceEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                    End If

                    If i = mainSequenceEffects.Count - 1 OrElse mainSequenceEffects.Item(i + 1).Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick Then
                        Dim spaceMarkerEffect As Effect
                        spaceMarkerEffect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
                        spaceMarkerEffect.MoveAfter(mainSequenceEffect)
                        spaceMarkerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                        spaceMarkerEffect = Nothing
                    End If
                Next

                Dim endMarkerEffect As Effect
                endMarkerEffect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideAnimationEnd, slide.SlideIndex, 0, New TimeSpan).Title, duration)
                endMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                endMarkerEffect = Nothing
            End If

            Dim tailSpaceMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, "(SPACE)", duration)
            tailSpaceMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
            tailSpaceMarkerEffect.Timing.TriggerType = MsoAnimTriggerType.msoAnimTriggerAfterPrevious
            tailSpaceMarkerEffect = Nothing

            If slide.SlideIndex < presentation.Slides.Count Then
                Dim nextSlide As Slide = presentation.Slides.Item(slide.SlideIndex + 1)
                If nextSlide.SlideShowTransition.EntryEffect <> PpEntryEffect.ppEffectNone Then
                    Dim transitionMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.SlideTransition, nextSlide.SlideIndex, 0, New TimeSpan).Title, duration)
                    transitionMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                    transitionMarkerEffect = Nothing
                End If
            Else
                Dim presentationEndMarkerEffect As Effect = APPEND_MARKER_EFFECT(slide, guides.Add(GuideType.PresentationEnd, 0, 0, New TimeSpan).Title, duration)
                presentationEndMarkerEffect.MoveTo(slide.TimeLine.MainSequence.Count)
                presentationEndMarkerEffect = Nothing
            End If
        Next


        Return guides
    End Function

    ''' <summary>
    ''' As in the PPOL14 path overload, the guides are returned only after the marked-up deck has
    ''' been saved in place; failures propagate.
    ''' </summary>
    Public Function CREATE_MARKER_EFFECT_PPOL15(ByVal pptxFilePath As String, ByVal duration As Single) As GuideCollection
        Dim guides As GuideCollection = Nothing
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            guides = CREATE_MARKER_EFFECT_PPOL15(presentation, duration)
            presentation.Save()
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
        Return guides
    End Function

    ''' <summary>
    ''' Writes a 16-bit stereo PCM WAV holding a square wave. In each sample frame the two
    ''' amplitudes sit on opposite channels, and they swap sides every frameLength frames. The data
    ''' is built in memory first and the header written afterwards, because the header needs the
    ''' data size. The target is deleted up front, and exceptions other than ThreadAbortException
    ''' pass to the caller.
    ''' </summary>
    Public Sub GENERATE_MARKER_SOUND(ByVal wavFilePath As String, ByVal samplePerSecond As Integer, ByVal duration As Single, ByVal frequency As Integer, ByVal lowerAmplitude As Int16, ByVal upperAmplitude As Int16)
        Try
            Dim data As Byte()
            Dim subchunk2Size As UInt32
            Dim subchunk2ID As Byte()
            Dim bitsPerSample As UInt16
            Dim blockAlign As UInt16
            Dim byteRate As UInt32
            Dim numChannels As UInt16
            Dim audioFormat As UInt16
            Dim sampleRate As UInt32
            Dim subchunk1Size As UInt32
            Dim subchunk1ID As Byte()
            Dim chunkSize As UInt32
            Dim chunkID As Byte()
            Dim riffFormat As Byte()

            DeleteFileIfExists(wavFilePath)

            subchunk1ID = Encoding.ASCII.GetBytes("fmt ")
            subchunk1Size = 16
            audioFormat = 1
            numChannels = 2
            sampleRate = CUInt(samplePerSecond)
            bitsPerSample = 16
            ' blockAlign is the number of bytes per frame: 2 channels × 16 / 8 = 4. byteRate is 4
            ' × sampleRate, so 176400 at 44100 Hz. In VB, bitsPerSample / 8 is floating-point
            ' division, hence the CUShort.
            blockAlign = CUShort(numChannels * (bitsPerSample / 8))
            byteRate = blockAlign * sampleRate
            subchunk2ID = Encoding.ASCII.GetBytes("data")

            ' The data size is duration × byteRate: 0.5 s at 44100 Hz gives 88200 bytes. The
            ' MemoryStream below wraps this fixed array and cannot grow. The loop writes 4 bytes
            ' for each of CInt(duration × sampleRate) frames, 22050 × 4 = 88200 here, and must
            ' stay within this size.
            subchunk2Size = CUInt(duration * byteRate)
            data = New Byte(CInt(subchunk2Size) - 1) {}

            Using stream As New MemoryStream(data, True)
                stream.Position = 0
                Using writer As New BinaryWriter(stream)
                    Dim high As Boolean = False
                    Dim count As Integer = 0
                    ' This is the number of frames per half period. At 44100 Hz and 1000 Hz it is
                    ' 44100 / 2000 = 22.05, which CInt rounds to 22, so the tone comes out near
                    ' 1002 Hz. A frequency so high that this rounds to 0 or 1 swaps the sides on
                    ' every frame, and a frequency of 0 makes CInt throw on the infinite quotient.
                    Dim frameLength As Integer = CInt(sampleRate / (2 * frequency))

                    For i As Integer = 0 To CInt(duration * sampleRate) - 1
                        ' Left and right always hold opposite amplitudes, so the channels are in
                        ' antiphase. BinaryWriter writes each Int16 little-endian, the byte order
                        ' WAV uses.
                        writer.Write(If(high, upperAmplitude, lowerAmplitude))
                        writer.Write(If(high, lowerAmplitude, upperAmplitude))

                        count += 1
                        If count >= frameLength Then
                            count = 0
                            high = Not high
                        End If
                    Next
                End Using
            End Using

            riffFormat = Encoding.ASCII.GetBytes("WAVE")
            chunkID = Encoding.ASCII.GetBytes("RIFF")
            ' The RIFF chunk size counts everything after its own size field: the "WAVE" tag (4),
            ' the fmt header (8) and body (16), the data header (8) and the data. That is 88236
            ' for the 88200-byte example.
            chunkSize = CUInt(4 + 8 + subchunk1Size + 8 + subchunk2Size)

            CreateParentDirectoryIfNotExists(wavFilePath)
            ' OpenOrCreate followed by SetLength(0) truncates any file that appeared after the
            ' earlier delete, so no stale bytes can trail the new data.
            Using output As FileStream = New FileStream(wavFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                output.SetLength(0)
                Using writer As BinaryWriter = New BinaryWriter(output)
                    ' Fields are written in RIFF/WAVE header order, each integer little-endian
                    ' through BinaryWriter. Byte arrays are written raw, without a length prefix,
                    ' which keeps the four-character tags at exactly four bytes.
                    writer.Write(chunkID)
                    writer.Write(chunkSize)
                    writer.Write(riffFormat)
                    writer.Write(subchunk1ID)
                    writer.Write(subchunk1Size)
                    writer.Write(audioFormat)
                    writer.Write(numChannels)
                    writer.Write(sampleRate)
                    writer.Write(byteRate)
                    writer.Write(blockAlign)
                    writer.Write(bitsPerSample)
                    writer.Write(subchunk2ID)
                    writer.Write(subchunk2Size)
                    writer.Write(data)
                End Using
            End Using
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the package, which is a ZIP archive, into pptxDirectoryPath with 7za. The x command
    ''' keeps internal folders, -y answers yes to prompts, and -o takes the path with no space after
    ''' it. The target directory is removed first, so no parts from an earlier run remain. A nonzero
    ''' exit code becomes a bare Exception, and the captured output is not inspected.
    ''' </summary>
    Public Sub UNPACK_PPTX(ByVal pptxFilePath As String, ByVal pptxDirectoryPath As String)
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            DeleteDirectoryIfExists(pptxDirectoryPath)
            Dim arguments As String = String.Format("x -y ""{0}"" -o""{1}""", pptxFilePath, pptxDirectoryPath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(pptxDirectoryPath)
            EXECUTE_7ZA_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Strips the whitespace next to any tag, so a part that was written indented comes back on one
    ''' line: "&lt;a&gt;\n  &lt;b /&gt;\n&lt;/a&gt;" becomes "&lt;a&gt;&lt;b/&gt;&lt;/a&gt;".
    ''' Whitespace at the ends of text content is trimmed as well, so "&lt;t&gt; x &lt;/t&gt;"
    ''' becomes "&lt;t&gt;x&lt;/t&gt;". Each XML writer below calls this after XmlDocument.Save,
    ''' which indents its output when whitespace is not preserved.
    ''' </summary>
    Public Sub SerializeXml(ByVal xmlFilePath As String)
        Dim xml As String = ReadAllText(xmlFilePath)
        xml = Regex.Replace(xml, ">\s+<", "><")
        xml = Regex.Replace(xml, "\s+<", "<")
        xml = Regex.Replace(xml, ">\s+", ">")
        xml = Regex.Replace(xml, "\s+/>", "/>")
        WriteAllText(xmlFilePath, xml, False)
    End Sub

    ''' <summary>
    ''' Adds a Default element mapping an extension to a content type, unless one with the same
    ''' Extension and ContentType already exists; in that case the file is left untouched. Only the
    ''' exact pair is matched, so a Default for the same extension with another content type does
    ''' not prevent a second entry. The root must carry an xmlns attribute, and both values go into
    ''' single-quoted XPath literals, so neither may contain an apostrophe.
    ''' </summary>
    Public Sub AddDefault(ByVal xmlFilePath As String, ByVal [extension] As String, ByVal contentType As String)
        ThrowExceptionIfNotFoundFile(xmlFilePath)

        Dim xmlNodes As XmlNodeList

        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        document.Load(xmlFilePath)

        Dim namespaceManager As XmlNamespaceManager
        Dim documentElementXmlNode As XmlNode
        Dim rootNamespace As String

        documentElementXmlNode = document.DocumentElement

        ' XPath 1.0 has no default namespace, so the root's namespace is bound to the prefix "c"
        ' for the query.
        rootNamespace = documentElementXmlNode.Attributes("xmlns").Value
        namespaceManager = New XmlNamespaceManager(document.NameTable)
        namespaceManager.AddNamespace("c", rootNamespace)
        xmlNodes = documentElementXmlNode.SelectNodes("c:Default[@Extension = '" & [extension] & "' and @ContentType = '" & contentType & "']", namespaceManager)
        If xmlNodes.Count > 0 Then Return
        ' The new element is created in the root's namespace, so it serialises without a prefix
        ' and without an empty xmlns attribute of its own.
        With documentElementXmlNode.AppendChild(document.CreateElement("Default", rootNamespace))
            .Attributes.Append(document.CreateAttribute("Extension")).Value = [extension]
            .Attributes.Append(document.CreateAttribute("ContentType")).Value = contentType
        End With

        document.Save(xmlFilePath)
        SerializeXml(xmlFilePath)
    End Sub

    ''' <summary>
    ''' Registers png as image/png, so the PNG parts written by MODIFY_MEDIA_IMAGES have a content
    ''' type.
    ''' </summary>
    Public Sub AddTypeImagePng(ByVal filePath As String)
        AddDefault(filePath, "png", "image/png")
    End Sub

    ''' <summary>
    ''' Changes the first Relationship whose Target equals relativeGifFilePath exactly to the same
    ''' path ending in .png; "../media/image1.gif" becomes "../media/image1.png". When no
    ''' relationship matches, the file is not rewritten at all. The comparison is a plain string
    ''' match, so the target must be in the same escaped relative form that MODIFY_MEDIA_IMAGES
    ''' builds.
    ''' </summary>
    Public Sub ModifyRelationshipTargetExtensionGifToPng(ByVal relsFilePath As String, ByVal relativeGifFilePath As String)
        ThrowExceptionIfNotFoundFile(relsFilePath)

        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        document.Load(relsFilePath)

        Dim namespaceManager As XmlNamespaceManager
        Dim documentElementXmlNode As XmlNode
        Dim relationshipXmlNode As XmlNode
        Dim rootNamespace As String

        documentElementXmlNode = document.DocumentElement

        rootNamespace = documentElementXmlNode.Attributes("xmlns").Value
        namespaceManager = New XmlNamespaceManager(document.NameTable)
        namespaceManager.AddNamespace("r", rootNamespace)
        relationshipXmlNode = documentElementXmlNode.SelectSingleNode("r:Relationship[@Target = '" & relativeGifFilePath & "']", namespaceManager)
        If relationshipXmlNode Is Nothing Then Return

        Dim relativePngFilePath As String = System.IO.Path.ChangeExtension(relativeGifFilePath, ".png")
        With relationshipXmlNode
            .Attributes("Target").Value = relativePngFilePath
        End With

        document.Save(relsFilePath)
        SerializeXml(relsFilePath)
    End Sub

    ''' <summary>
    ''' Replaces every GIF in ppt\media of an unpacked package with a PNG of the same base name,
    ''' then points the slides' relationships at the new files. The png content type is registered
    ''' before any image is converted. Nothing happens when there is no media folder or no GIF in
    ''' it. Every slide part is checked against every GIF, and only relationships that match are
    ''' changed.
    ''' </summary>
    Public Sub MODIFY_MEDIA_IMAGES(ByVal pptxDirectoryPath As String)
        Dim pptMediaDirectoryPath As String = CombinePath(pptxDirectoryPath, "ppt\media")
        If Not Directory.Exists(pptMediaDirectoryPath) Then Return

        Dim gifFilePaths As String() = IO.Directory.GetFiles(pptMediaDirectoryPath, "*.gif")
        If gifFilePaths.Length = 0 Then Return

        AddTypeImagePng(pptxDirectoryPath & "\[Content_Types].xml")

        ' The PNG keeps the GIF's folder and base name, e.g. image3.gif becomes image3.png.
        For Each gifFilePath As String In gifFilePaths
            Dim pngFilePath As String = IO.Path.ChangeExtension(gifFilePath, ".png")
            ' GDI+ takes a path as it is, so '\' separators become the platform's own first.
            Using gifImage As Image = Image.FromFile(gifFilePath.Replace("\"c, Path.DirectorySeparatorChar))
                gifImage.Save(pngFilePath.Replace("\"c, Path.DirectorySeparatorChar), Imaging.ImageFormat.Png)
            End Using
            ' The GIF is deleted only after the Using block has disposed the image, because
            ' Image.FromFile keeps the file open until then.
            DeleteFileIfExists(gifFilePath)
        Next

        Dim slidesDirectoryPath As String = pptxDirectoryPath & "\ppt\slides"
        If Not Directory.Exists(slidesDirectoryPath) Then Return
        ' slide*.xml in the top folder only, so files under _rels are not picked up; slide1.xml
        ' and slide12.xml both match.
        Dim xmlFilePaths As String() = Directory.GetFiles(slidesDirectoryPath, "slide*.xml", SearchOption.TopDirectoryOnly)

        For Each xmlFilePath As String In xmlFilePaths
            ' MakeRelativeUri from the slide's file URI gives each GIF's path as seen from the
            ' slides folder, such as "../media/image1.gif", in escaped URI form, which is the form
            ' the rels Target attributes hold.
            Dim xmlUri As New Uri(xmlFilePath)

            Dim relativeGifFilePaths As New List(Of String)
            For Each gifFilePath As String In gifFilePaths
                Dim gifUri As New Uri(gifFilePath)
                Dim relativeUri As Uri
                relativeUri = xmlUri.MakeRelativeUri(gifUri)
                relativeGifFilePaths.Add(relativeUri.ToString)
            Next

            For Each relativeGifFilePath As String In relativeGifFilePaths
                ' The rels file for slideN.xml is _rels\slideN.xml.rels in the same folder; each
                ' GIF's relative path is tried against it in turn.
                ModifyRelationshipTargetExtensionGifToPng(IO.Path.GetDirectoryName(xmlFilePath) & "\_rels\" & IO.Path.GetFileName(xmlFilePath) & ".rels", relativeGifFilePath)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Registers wav as audio/wav, so the marker sound that DOPE_MARKER_SOUNDS copies into
    ''' ppt\media has a content type.
    ''' </summary>
    Public Sub AddTypeAudioWav(ByVal filePath As String)
        AddDefault(filePath, "wav", "audio/wav")
    End Sub

    ''' <summary>
    ''' Copies the WAV into the media folder under the first unused name in the series audio1.wav,
    ''' audio2.wav and so on. With audio1.wav and audio2.wav present the copy becomes audio3.wav,
    ''' and a gap is reused: with audio1 and audio3 present it becomes audio2.wav. Returns the full
    ''' path of the copy.
    ''' </summary>
    Public Function AddAudioFileToPptMediaDirectory(ByVal directoryPath As String, ByVal wavFilePath As String) As String
        Dim i As Integer = 1
        Dim filePath As String = ""
        Do
            filePath = directoryPath & "\audio" & i & ".wav"
            If Not File.Exists(filePath) Then
                Exit Do
            End If
            i += 1
        Loop

        CopyFile(wavFilePath, filePath)
        Return filePath
    End Function

    ''' <summary>
    ''' Appends a Relationship with the given target and type to a rels file and returns its Id, one
    ''' above the largest numeric rId already present. rId1, rId2 and rId7 give rId8; a file with no
    ''' relationships gives rId1. Ids not of the form rId followed by digits are ignored when
    ''' finding the largest. A new relationship is added even if one with the same target already
    ''' exists.
    ''' </summary>
    Public Function AddRelationship(ByVal relsFilePath As String, ByVal target As String, ByVal type As String) As String
        ThrowExceptionIfNotFoundFile(relsFilePath)

        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        document.Load(relsFilePath)

        Dim namespaceManager As XmlNamespaceManager
        Dim documentElementXmlNode As XmlNode
        Dim relationshipXmlNodes As XmlNodeList
        Dim rootNamespace As String

        documentElementXmlNode = document.DocumentElement

        rootNamespace = documentElementXmlNode.Attributes("xmlns").Value
        namespaceManager = New XmlNamespaceManager(document.NameTable)
        namespaceManager.AddNamespace("r", rootNamespace)
        Dim maxId As Long = 0
        Dim idCheckRegex As New Regex("^rId(\d+)$")
        relationshipXmlNodes = documentElementXmlNode.SelectNodes("r:Relationship", namespaceManager)
        For Each relationshipXmlNode As XmlNode In relationshipXmlNodes
            Dim idMatch As Match = idCheckRegex.Match(relationshipXmlNode.Attributes("Id").Value)
            If idMatch.Success Then
                Dim number As Long = Long.Parse(idMatch.Groups(1).Value)
                If number > maxId Then maxId = number
            End If
        Next
        Dim relationshipId As String = "rId" & (maxId + 1).ToString
        ' Target, Type and Id are appended as attributes of a Relationship element created in the
        ' root's namespace, so it matches its siblings.
        With documentElementXmlNode.AppendChild(document.CreateElement("Relationship", rootNamespace))
            .Attributes.Append(document.CreateAttribute("Target")).Value = target
            .Attributes.Append(document.CreateAttribute("Type")).Value = type
            .Attributes.Append(document.CreateAttribute("Id")).Value = relationshipId
        End With

        document.Save(relsFilePath)
        SerializeXml(relsFilePath)

        Return relationshipId
    End Function

    ''' <summary>
    ''' Uses the Office Open XML audio relationship type, through which the r:embed reference
    ''' written by DopePptSlidesSlideXml resolves.
    ''' </summary>
    Public Function AddAudioRelationship(ByVal relsFilePath As String, ByVal audioFilePath As String) As String
        Return AddRelationship(relsFilePath, audioFilePath, "http://schemas.openxmlformats.org/officeDocument/2006/relationships/audio")
    End Function

    ''' <summary>
    ''' Edits one slide part so that every titled marker effect plays the marker sound. Existing
    ''' media is muted, transition sounds are removed, and each click effect whose target is a
    ''' marker shape gets a child audio node that starts with it. The root must declare the p, a and
    ''' r prefixes, because namespaces("p") and namespaces("r") throw when they are missing. id is
    ''' the relationship Id that AddAudioRelationship returned for this slide's rels file.
    ''' </summary>
    Public Sub DopePptSlidesSlideXml(ByVal xmlFilePath As String, ByVal audioFileName As String, ByVal id As String)
        ThrowExceptionIfNotFoundFile(xmlFilePath)

        Dim document As New XmlDocument
        document.XmlResolver = Nothing
        document.Load(xmlFilePath)

        Dim documentElementXmlNode As XmlNode

        documentElementXmlNode = document.DocumentElement


        ' Only prefixed declarations on the root element are collected. A default xmlns, which has
        ' no colon, is skipped, because the queries below always use prefixes.
        Dim namespaces As New Dictionary(Of String, String)
        Dim namespaceManager As New XmlNamespaceManager(document.NameTable)
        For Each attribute As XmlAttribute In documentElementXmlNode.Attributes
            Dim nameParts As String() = Split(attribute.Name, ":", 2)
            If nameParts(0) = "xmlns" AndAlso nameParts.Length = 2 Then
                namespaces.Add(nameParts(1), attribute.Value)
                namespaceManager.AddNamespace(nameParts(1), attribute.Value)
            End If
        Next

        ' Muting happens before any marker audio is added. The audio nodes built further down
        ' therefore stay unmuted, while media already on the slide is silenced and cannot blur the
        ' beeps that ANALYZE_MARKER_SOUNDS looks for.
        For Each cMediaNodeXmlNode As XmlNode In documentElementXmlNode.SelectNodes("//p:cMediaNode", namespaceManager)
            Dim muteXmlAttribute As XmlAttribute = cMediaNodeXmlNode.Attributes("mute")
            If muteXmlAttribute Is Nothing Then
                With cMediaNodeXmlNode
                    .Attributes.Append(document.CreateAttribute("mute")).Value = "1"
                End With
            Else
                muteXmlAttribute.Value = "1"
            End If
        Next
        ' A transition sound is no media node and cannot be muted, so it is removed.
        For Each sndAcXmlNode As XmlNode In New List(Of XmlNode)(documentElementXmlNode.SelectNodes("//p:transition/p:sndAc", namespaceManager).Cast(Of XmlNode))
            sndAcXmlNode.ParentNode.RemoveChild(sndAcXmlNode)
        Next

        ' Marker shapes are recognised by what APPEND_MARKER_EFFECT creates: a p:cxnSp with line
        ' geometry, offset 0,0 and extent 0,0. (SPACE) markers are left out, so they get no sound.
        ' The remaining markers are keyed by their cNvPr id, which the animation targets refer to,
        ' and a repeated id makes Dictionary.Add throw.
        Dim targetXmlNodes As New Dictionary(Of String, XmlNode)
        For Each cxnSpXmlNode As XmlNode In documentElementXmlNode.SelectNodes("p:cSld/p:spTree/p:cxnSp", namespaceManager)
            If cxnSpXmlNode.SelectSingleNode("p:nvCxnSpPr/p:cNvPr[@name = '(SPACE)']", namespaceManager) IsNot Nothing Then
                Continue For
            End If
            If cxnSpXmlNode.SelectSingleNode("p:spPr/a:prstGeom[@prst = 'line']", namespaceManager) Is Nothing Then
                Continue For
            End If
            If cxnSpXmlNode.SelectSingleNode("p:spPr/a:xfrm/a:off[@x = 0 and @y = 0]", namespaceManager) Is Nothing Then
                Continue For
            End If
            If cxnSpXmlNode.SelectSingleNode("p:spPr/a:xfrm/a:ext[@cx = 0 and @cy = 0]", namespaceManager) Is Nothing Then
                Continue For
            End If
            Dim cNvPrXmlNode As XmlNode = cxnSpXmlNode.SelectSingleNode("p:nvCxnSpPr/p:cNvPr", namespaceManager)
            If cNvPrXmlNode Is Nothing Then
                Continue For
            End If
            targetXmlNodes.Add(cNvPrXmlNode.Attributes("id").Value, cxnSpXmlNode)
        Next

        Dim cTnXmlNodes As New List(Of XmlNode)
        ' The click effects are copied into a list before any change, because the loop below edits
        ' the tree the query ran over.
        For Each cTnXmlNode As XmlNode In documentElementXmlNode.SelectNodes("//p:cTn[@nodeType = 'clickEffect']", namespaceManager)
            cTnXmlNodes.Add(cTnXmlNode)
        Next

        For i As Integer = 0 To cTnXmlNodes.Count - 1
            Dim cTnXmlNode As XmlNode = cTnXmlNodes.Item(i)

            ' Any existing sub-timeline is removed from every click effect, marker or not, before
            ' the target check. A marker processed twice therefore still ends up with exactly one
            ' audio node.
            Dim subTnLstXmlNode As XmlNode = cTnXmlNode.SelectSingleNode("p:subTnLst", namespaceManager)
            If subTnLstXmlNode IsNot Nothing Then
                cTnXmlNode.RemoveChild(subTnLstXmlNode)
            End If

            Dim spTgtXmlNode As XmlNode = cTnXmlNode.SelectSingleNode(".//p:tgtEl/p:spTgt[@spid]", namespaceManager)

            ' A click effect without a shape target throws, which stops this slide before anything
            ' is saved. An effect that targets a non-marker shape is skipped once its sub-timeline
            ' is gone.
            If spTgtXmlNode Is Nothing Then
                Throw New Exception
            End If
            If Not targetXmlNodes.ContainsKey(spTgtXmlNode.Attributes("spid").Value) Then
                Continue For
            End If

            ' The audio node starts on the begin event of this effect's own time node, the tn val
            ' being the effect's cTn id, so the beep starts together with the marker's fade. It
            ' ends on onStopAudio aimed at the slide.
            Dim tnId As String
            tnId = cTnXmlNode.Attributes("id").Value

            With cTnXmlNode
                With .AppendChild(document.CreateElement("p:subTnLst", namespaces("p")))
                    With .AppendChild(document.CreateElement("p:audio", namespaces("p")))
                        With .AppendChild(document.CreateElement("p:cMediaNode", namespaces("p")))
                            With .AppendChild(document.CreateElement("p:cTn", namespaces("p")))
                                .Attributes.Append(document.CreateAttribute("masterRel")).Value = "sameClick"
                                .Attributes.Append(document.CreateAttribute("display")).Value = "0"
                                With .AppendChild(document.CreateElement("p:stCondLst", namespaces("p")))
                                    With .AppendChild(document.CreateElement("p:cond", namespaces("p")))
                                        .Attributes.Append(document.CreateAttribute("delay")).Value = "0"
                                        .Attributes.Append(document.CreateAttribute("evt")).Value = "begin"
                                        With .AppendChild(document.CreateElement("p:tn", namespaces("p")))
                                            .Attributes.Append(document.CreateAttribute("val")).Value = tnId
                                        End With
                                    End With
                                End With
                                With .AppendChild(document.CreateElement("p:endCondLst", namespaces("p")))
                                    With .AppendChild(document.CreateElement("p:cond", namespaces("p")))
                                        .Attributes.Append(document.CreateAttribute("delay")).Value = "0"
                                        .Attributes.Append(document.CreateAttribute("evt")).Value = "onStopAudio"
                                        With .AppendChild(document.CreateElement("p:tgtEl", namespaces("p")))
                                            .AppendChild((document.CreateElement("p:sldTgt", namespaces("p"))))
                                        End With
                                    End With
                                End With
                            End With
                            ' The sound target names the media file and points to it through the
                            ' relationship id in r:embed, using the r namespace declared on the
                            ' root.
                            With .AppendChild(document.CreateElement("p:tgtEl", namespaces("p")))
                                With .AppendChild(document.CreateElement("p:sndTgt", namespaces("p")))
                                    .Attributes.Append(document.CreateAttribute("name")).Value = audioFileName
                                    .Attributes.Append(document.CreateAttribute("r:embed", namespaces("r"))).Value = id
                                End With
                            End With
                        End With
                    End With
                End With
            End With

        Next

        document.Save(xmlFilePath)
        SerializeXml(xmlFilePath)
    End Sub

    ''' <summary>
    ''' Adds the marker sound to an unpacked package. It registers the wav content type and copies
    ''' wavFilePath into ppt\media under a free audioN.wav name. Then, for every slide, it adds a
    ''' relationship to that one file and rewrites the slide so its titled markers play it. The
    ''' content type and the media file are added even when there is no slides folder; the method
    ''' then returns early.
    ''' </summary>
    Public Sub DOPE_MARKER_SOUNDS(ByVal pptxDirectoryPath As String, ByVal wavFilePath As String)
        Try
            Dim relativeAudioFilePath As String
            Dim relationshipId As String

            ThrowExceptionIfNotFoundDirectory(pptxDirectoryPath)

            AddTypeAudioWav(pptxDirectoryPath & "\[Content_Types].xml")
            Dim audioFilePath As String = AddAudioFileToPptMediaDirectory(pptxDirectoryPath & "\ppt\media", wavFilePath)

            Dim slidesDirectoryPath As String = pptxDirectoryPath & "\ppt\slides"
            If Not Directory.Exists(slidesDirectoryPath) Then Return
            Dim xmlFilePaths As String() = Directory.GetFiles(slidesDirectoryPath, "slide*.xml", SearchOption.TopDirectoryOnly)

            ' Each slide gets its own new relationship id, since ids are unique only within one
            ' rels file. The relative path is built from the slide's location, as in
            ' MODIFY_MEDIA_IMAGES.
            For Each xmlFilePath As String In xmlFilePaths
                Dim xmlUri As New Uri(xmlFilePath)
                Dim audioUri As New Uri(audioFilePath)

                Dim relativeUri As Uri = xmlUri.MakeRelativeUri(audioUri)
                relativeAudioFilePath = relativeUri.ToString
                relationshipId = AddAudioRelationship(IO.Path.GetDirectoryName(xmlFilePath) & "\_rels\" & IO.Path.GetFileName(xmlFilePath) & ".rels", relativeAudioFilePath)

                DopePptSlidesSlideXml(xmlFilePath, IO.Path.GetFileName(audioFilePath), relationshipId)
            Next
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Zips the contents of pptxDirectoryPath into pptxFilePath with 7za. Each top-level entry is
    ''' passed by its own quoted path rather than passing the folder itself. The archive root then
    ''' holds [Content_Types].xml and the part folders directly instead of one folder named after
    ''' the directory. The old file is deleted first, because 7za's add command would otherwise add
    ''' to an existing archive.
    ''' </summary>
    Public Sub PACK_PPTX(ByVal pptxDirectoryPath As String, ByVal pptxFilePath As String)
        Try
            ThrowExceptionIfNotFoundDirectory(pptxDirectoryPath)
            DeleteFileIfExists(pptxFilePath)
            Dim fileSystemEntries As String() = Directory.GetFileSystemEntries(pptxDirectoryPath)
            Dim quotedFileSystemEntries As String = """" & Join(fileSystemEntries, """ """) & """"
            Dim arguments As String = String.Format("a -tzip ""{0}"" {1}", pptxFilePath, quotedFileSystemEntries)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(pptxFilePath)
            EXECUTE_7ZA_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Starts PowerPoint's video export, which runs in the background, and polls CreateVideoStatus
    ''' every checkInterval milliseconds until it reports done. Queued and in progress keep waiting;
    ''' None or Failed throw a bare Exception. There is no upper bound on the wait while the status
    ''' stays pending or the status read keeps failing.
    ''' </summary>
    Public Sub CONVERT_PPTX_TO_VIDEO(ByVal presentation As Presentation, ByVal videoFilePath As String, ByVal useTimingsAndNarrations As Boolean, ByVal defaultSlideDuration As Integer, ByVal vertResolution As Integer, ByVal framePerSecond As Integer, ByVal quality As Integer, ByVal checkInterval As Integer)
        CreateParentDirectoryIfNotExists(videoFilePath)
        presentation.CreateVideo(videoFilePath, useTimingsAndNarrations, defaultSlideDuration, vertResolution, framePerSecond, quality)
        While True
            Dim status As PpMediaTaskStatus
            Dim isCOMException As Boolean
            Try
                ' A COMException from the status read is treated as no answer yet: the loop sleeps
                ' and asks again rather than failing.
                status = presentation.CreateVideoStatus
                isCOMException = False
            Catch ex As COMException
                status = PpMediaTaskStatus.ppMediaTaskStatusNone
                isCOMException = True
            End Try

            If Not isCOMException Then
                Select Case status
                    Case PpMediaTaskStatus.ppMediaTaskStatusQueued
                    Case PpMediaTaskStatus.ppMediaTaskStatusInProgress
                    Case PpMediaTaskStatus.ppMediaTaskStatusDone
                        Exit While
                    Case PpMediaTaskStatus.ppMediaTaskStatusNone
                        Throw New Exception
                    Case PpMediaTaskStatus.ppMediaTaskStatusFailed
                        Throw New Exception
                End Select
            End If
            Thread.Sleep(checkInterval)
        End While
    End Sub

    Public Sub CONVERT_PPTX_TO_VIDEO(ByVal pptxFilePath As String, ByVal videoFilePath As String, ByVal useTimingsAndNarrations As Boolean, ByVal defaultSlideDuration As Integer, ByVal vertResolution As Integer, ByVal framePerSecond As Integer, ByVal quality As Integer, ByVal checkInterval As Integer)
        ' The output file is deleted before the export starts. The presentation is closed without
        ' Save, so the source deck is not changed.
        Dim presentation As Presentation = Nothing
        Try
            ThrowExceptionIfNotFoundFile(pptxFilePath)
            DeleteFileIfExists(videoFilePath)
            presentation = OpenPresentation(pptxFilePath, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
            CONVERT_PPTX_TO_VIDEO(presentation, videoFilePath, useTimingsAndNarrations, defaultSlideDuration, vertResolution, framePerSecond, quality, checkInterval)
        Catch ex As ThreadAbortException
            Throw
        Finally
            ClosePresentation(presentation)
        End Try
    End Sub

    ''' <summary>
    ''' Re-encodes the video with ffmpeg into an MP4 with H.264 video at frame rate r in yuv420p and
    ''' AAC audio at ar Hz with ac channels; -y overwrites without asking. A nonzero exit throws a
    ''' bare Exception, and the captured error text is not kept.
    ''' </summary>
    Public Sub CONVERT_WMV_TO_MP4(ByVal wmvFilePath As String, ByVal mp4FilePath As String, ByVal r As Integer, ByVal ar As Integer, ByVal ac As Integer)
        Try
            ThrowExceptionIfNotFoundFile(wmvFilePath)
            DeleteFileIfExists(mp4FilePath)
            Dim arguments As String = String.Format("-y -i ""{0}"" -f mp4 -vcodec libx264 -r {1} -coder 1 -pix_fmt yuv420p -acodec libvo_aacenc -ar {2} -ac {3} -qscale 0 ""{4}""", wmvFilePath, r, ar, ac, mp4FilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4FilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Extracts the soundtrack as 16-bit little-endian PCM WAV at ar Hz with ac channels, dropping
    ''' the video. ANALYZE_MARKER_SOUNDS steps through the data 4 bytes per frame, so a file meant
    ''' for it must be made with ac = 2.
    ''' </summary>
    Public Sub CONVERT_MP4_TO_WAV(ByVal mp4FilePath As String, ByVal wavFilePath As String, ByVal ar As Integer, ByVal ac As Integer)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            DeleteFileIfExists(wavFilePath)
            Dim arguments As String = String.Format("-y -i ""{0}"" -f wav -vn -acodec pcm_s16le -ar {1} -ac {2} -qscale 0 ""{3}""", mp4FilePath, ar, ac, wavFilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(wavFilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Finds the marker beeps in a WAV and returns their start times, preceded by 0 for guide 0. It
    ''' walks the RIFF chunks and counts, per millisecond, the frames that have any nonzero sample.
    ''' Consecutive sounding milliseconds are joined into ranges, and only ranges longer than
    ''' duration seconds are kept. Returns Nothing when the file is not a RIFF/WAVE stream or lacks
    ''' a fmt or data chunk; a chunk that runs past the end of the file throws.
    ''' </summary>
    Public Function ANALYZE_MARKER_SOUNDS(ByVal wavFilePath As String, ByVal duration As Single) As TimeSpanCollection
        Dim timespans As TimeSpanCollection = Nothing
        Try
            ThrowExceptionIfNotFoundFile(wavFilePath)
            Using stream As New FileStream(wavFilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using reader As New BinaryReader(stream)
                    Dim isValid As Boolean = False
                    Dim chunks As New List(Of Tuple(Of String, Long, Long))

                    If stream.Length - stream.Position >= 8 Then
                        Dim headerBuffer As Byte()
                        Dim id As String
                        Dim size As UInt32
                        headerBuffer = reader.ReadBytes(4)
                        id = Encoding.ASCII.GetString(headerBuffer)
                        If id = "RIFF" Then
                            size = reader.ReadUInt32()
                            ' The RIFF size must fit in what remains of the file, and at least the
                            ' 4-byte form tag must follow. Otherwise the file counts as invalid
                            ' and Nothing is returned.
                            If stream.Length - stream.Position >= size AndAlso stream.Length - stream.Position >= 4 Then
                                Dim formatBuffer As Byte()
                                Dim riffFormat As String
                                formatBuffer = reader.ReadBytes(4)
                                riffFormat = Encoding.ASCII.GetString(formatBuffer)
                                If riffFormat = "WAVE" Then
                                    Dim chunkOffset As Long
                                    ' The chunk walk succeeds only when the last chunk ends
                                    ' exactly at end of file. Fewer than 8 bytes left for a
                                    ' header, or a chunk size beyond the file, throws. Each chunk
                                    ' is recorded as its id, the offset of its body and the body
                                    ' size.
                                    Do
                                        If stream.Length - stream.Position = 0 Then
                                            isValid = True
                                            Exit Do
                                        End If

                                        If stream.Length - stream.Position < 8 Then Throw New Exception

                                        headerBuffer = reader.ReadBytes(4)
                                        id = Encoding.ASCII.GetString(headerBuffer)
                                        size = reader.ReadUInt32()

                                        chunkOffset = stream.Position
                                        If stream.Length - chunkOffset < size Then Throw New Exception

                                        chunks.Add(New Tuple(Of String, Long, Long)(id, chunkOffset, size))
                                        stream.Seek(size, SeekOrigin.Current)
                                    Loop
                                End If
                            End If
                        End If
                    End If

                    If isValid Then
                        Dim fmtChunk As Tuple(Of String, Long, Long) = Nothing
                        Dim dataChunk As Tuple(Of String, Long, Long) = Nothing
                        ' When a chunk id occurs more than once, the later chunk wins.
                        For Each chunk As Tuple(Of String, Long, Long) In chunks
                            Select Case chunk.Item1
                                Case "fmt "
                                    fmtChunk = chunk
                                Case "data"
                                    dataChunk = chunk
                            End Select
                        Next
                        ' The fmt body must hold at least the 16 bytes read below.
                        If fmtChunk IsNot Nothing AndAlso dataChunk IsNot Nothing AndAlso fmtChunk.Item3 >= 16 Then
                            Dim audioFormat As UInt16
                            Dim numChannels As UInt16
                            Dim sampleRate As UInt32
                            Dim bitsPerSample As UInt16
                            Dim byteRate As UInt32
                            Dim blockAlign As UInt16
                            stream.Seek(fmtChunk.Item2, SeekOrigin.Begin)
                            audioFormat = reader.ReadUInt16
                            numChannels = reader.ReadUInt16
                            sampleRate = reader.ReadUInt32
                            byteRate = reader.ReadUInt32
                            blockAlign = reader.ReadUInt16
                            bitsPerSample = reader.ReadUInt16
                            ' scale is the number of sample frames and resolution the length in
                            ' milliseconds. 441000 data bytes at 44100 Hz, 2 channels and 16 bits
                            ' give scale = 441000 × 8 / 2 / 16 = 110250 and resolution = 110250 /
                            ' 44.1 = 2500. counts then gets 2501 one-millisecond slots, since VB
                            ' array bounds are inclusive.
                            Dim scale As Long = CLng(dataChunk.Item3 * 8 / numChannels / bitsPerSample)
                            Dim resolution As Double = scale / (sampleRate / 1000)

                            Dim counts(CInt(resolution)) As UInt32

                            stream.Seek(dataChunk.Item2, SeekOrigin.Begin)
                            Dim dataOffsetEnd As Long = dataChunk.Item2 + dataChunk.Item3
                            ' Each step reads one 4-byte frame, and its frame number becomes a
                            ' time in milliseconds. Index 1000 at 44100 Hz is 22.68 ms and lands
                            ' in slot 23 after CInt rounding. A data size that is not a multiple
                            ' of 4 throws at the final partial frame.
                            Do
                                If stream.Position = dataOffsetEnd Then Exit Do
                                If stream.Position + 4 > dataOffsetEnd Then Throw New Exception

                                Dim index As Long
                                index = (stream.Position - dataChunk.Item2) \ 4

                                Dim time As Double = index / (sampleRate / 1000)

                                ' Samples are read as UInt16 and squared only to test for nonzero.
                                ' Any frame where either channel is nonzero counts as sound,
                                ' however quiet, so exact digital silence is what separates one
                                ' beep from the next.
                                Dim left As UInt16 = reader.ReadUInt16
                                Dim right As UInt16 = reader.ReadUInt16
                                Dim value As Double = left ^ 2 + right ^ 2
                                If value > 0 Then
                                    counts(CInt(time)) += 1
                                End If
                            Loop

                            ' Runs of nonzero slots become ranges of first and last millisecond,
                            ' and a run still open at the end closes at the last slot. Slots 100
                            ' to 700 sounding give the range (100, 700).
                            Dim ranges As New List(Of Tuple(Of Long, Long))
                            Dim isLoud As Boolean = False
                            Dim start_time As Long = -1
                            For i As Integer = 0 To counts.Length - 1
                                If Not isLoud Then
                                    If counts(i) > 0 Then
                                        'silence to sound
                                        start_time = i
                                        isLoud = True
                                    End If
                                Else
                                    If counts(i) = 0 Then
                                        'sound to silence
                                        ranges.Add(New Tuple(Of Long, Long)(start_time, i - 1))
                                        isLoud = False
                                    End If
                                End If
                            Next

                            If isLoud Then
                                ranges.Add(New Tuple(Of Long, Long)(start_time, counts.Length - 1))
                                isLoud = False
                            End If

                            ' Ranges become (start, length) with length = last − first, so (100,
                            ' 700) becomes (100, 600). Only ranges longer than duration × 1000 ms
                            ' are kept: with duration 0.5 the threshold is 500, so this one passes
                            ' while a 300 ms sound is dropped.
                            Dim slidingRanges As New List(Of Tuple(Of Long, Long))

                            For Each range As Tuple(Of Long, Long) In ranges
                                slidingRanges.Add(New Tuple(Of Long, Long)(range.Item1, range.Item2 - range.Item1))
                            Next

                            Dim filteredSlidingRanges As New List(Of Tuple(Of Long, Long))

                            Dim height As Long = CLng(duration * 1000)
                            For Each slidingRange As Tuple(Of Long, Long) In slidingRanges
                                If slidingRange.Item2 > height Then
                                    filteredSlidingRanges.Add(slidingRange)
                                End If
                            Next

                            ' The list starts with 0 for guide 0, which has no beep, and each kept
                            ' range adds its start in seconds, so 100 ms gives 0.1. The For Each
                            ' narrows each Double to Single before TimeSpan.FromSeconds.
                            Dim beginTimes As New List(Of Double)
                            beginTimes.Add(0)
                            For Each filteredSlidingRange As Tuple(Of Long, Long) In filteredSlidingRanges
                                beginTimes.Add(filteredSlidingRange.Item1 / 1000)
                            Next

                            timespans = New TimeSpanCollection
                            For Each beginTime As Single In beginTimes
                                timespans.Add(TimeSpan.FromSeconds(beginTime))
                            Next
                        End If
                    End If
                End Using
            End Using
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
        Return timespans
    End Function

    ''' <summary>
    ''' Returns the longest duration ffmpeg reports for a file, in seconds, or 0 when no Duration
    ''' line is found. ffmpeg is run with an input only, so its exit code is not checked, and the
    ''' information comes from the text it prints on standard error. For "Duration: 01:02:03.4" the
    ''' fraction is padded to "400" ms, giving 3723.4 s; a fraction longer than three digits is cut
    ''' to its first three.
    ''' </summary>
    Public Function GET_DURATION(ByVal filePath As String) As Single
        Dim retval As Single
        Try
            ThrowExceptionIfNotFoundFile(filePath)
            Dim arguments As String = String.Format("-i ""{0}""", filePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)
            Dim durationRegex As New Regex("^\s*Duration: (\d+):(\d+):(\d+).(\d+).*?$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim matches As MatchCollection = durationRegex.Matches(standardError)
            Dim durations As New List(Of TimeSpan)
            ' The digits after the seconds are a fraction: ".50" is 500 ms.
            For Each durationMatch As Match In matches
                durations.Add(New TimeSpan(0, Integer.Parse(durationMatch.Groups(1).Value), Integer.Parse(durationMatch.Groups(2).Value), Integer.Parse(durationMatch.Groups(3).Value), Integer.Parse(durationMatch.Groups(4).Value.PadRight(3, "0"c).Substring(0, 3))))
            Next
            ' The largest of all matched durations wins, so when several Duration lines are
            ' printed the longest is returned.
            Dim maxTimespan As TimeSpan = TimeSpan.FromSeconds(0)
            For Each candidate As TimeSpan In durations
                If candidate > maxTimespan Then
                    maxTimespan = candidate
                End If
            Next
            retval = CSng(maxTimespan.TotalSeconds)
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Maps each time from the WAV's timeline onto the MP4's by the ratio of their durations: 10 s
    ''' in a 100 s WAV with a 100.5 s MP4 becomes 10.05 s. A wavDuration of 0 yields an infinite or
    ''' undefined value, which TimeSpan.FromSeconds rejects with an exception.
    ''' </summary>
    Public Function SCALE_TIMESPANS(ByVal timespans As TimeSpanCollection, ByVal wavDuration As Single, ByVal mp4Duration As Single) As TimeSpanCollection
        Dim scaledTimeSpans As New TimeSpanCollection
        For Each span As TimeSpan In timespans
            scaledTimeSpans.Add(TimeSpan.FromSeconds((span.TotalSeconds) / wavDuration * mp4Duration))
        Next
        Return scaledTimeSpans
    End Function

    ''' <summary>
    ''' Gives each guide the time at the same position and drops the extras on either side: 5 guides
    ''' and 4 times give 4 merged guides, and the last guide is lost. New Guide objects are built,
    ''' so the input guides keep their own begin times.
    ''' </summary>
    Public Function MERGE_GUIDES(ByVal guides As GuideCollection, ByVal timespans As TimeSpanCollection) As GuideCollection
        Dim count As Integer = Math.Min(guides.Count, timespans.Count)
        Dim mergedGuides As New GuideCollection
        For i As Integer = 0 To count - 1
            Dim sourceGuide As Guide = guides.Item(i)
            Dim beginTime As TimeSpan = timespans.Item(i)
            mergedGuides.Add(sourceGuide.Type, sourceGuide.SlideIndex, sourceGuide.AnimationIndex, beginTime)
        Next
        Return mergedGuides
    End Function


    ''' <summary>
    ''' Kinds of chapter point that the marker functions create. Undefined is never created by them
    ''' and makes Guide.Title throw.
    ''' </summary>
    Public Enum GuideType
        Undefined
        SlideTransition
        Slide
        SlideAnimationAuto
        SlideAnimation
        SlideAnimationEnd
        PresentationEnd
    End Enum

    ''' <summary>
    ''' One chapter point: the kind of step, its slide and animation index, and its begin time in
    ''' the final video. The begin time is zero until MERGE_GUIDES or TO_PARAPARA_GUIDES sets it.
    ''' </summary>
    Public Class Guide
        Private _Type As GuideType
        Private _SlideIndex As Integer
        Private _AnimationIndex As Integer
        Private _BeginTime As TimeSpan

        Public Sub New(ByVal type As GuideType, ByVal slideIndex As Integer, ByVal animationIndex As Integer, ByVal beginTime As TimeSpan)
            Me.Type = type
            Me.SlideIndex = slideIndex
            Me.AnimationIndex = animationIndex
            Me.BeginTime = beginTime
        End Sub

        Public Property Type As GuideType
            Set(value As GuideType)
                Me._Type = value
            End Set
            Get
                Return Me._Type
            End Get
        End Property

        Public Property SlideIndex As Integer
            Set(ByVal value As Integer)
                Me._SlideIndex = value
            End Set
            Get
                Return Me._SlideIndex
            End Get
        End Property

        Public Property AnimationIndex As Integer
            Set(ByVal value As Integer)
                Me._AnimationIndex = value
            End Set
            Get
                Return Me._AnimationIndex
            End Get
        End Property

        Public Property BeginTime As TimeSpan
            Set(ByVal value As TimeSpan)
                Me._BeginTime = value
            End Set
            Get
                Return Me._BeginTime
            End Get
        End Property

        ''' <summary>
        ''' Builds the display name from the type and indexes, e.g. "Slide 3 Animation Auto 1" or
        ''' "Slide 2 Transition". The marker functions store this text as the marker shape's name,
        ''' so changing it changes the shape names written into the deck. "(SPACE)" is reserved for
        ''' markers without a beep; a title equal to it would lose its beep.
        ''' </summary>
        Public ReadOnly Property Title As String
            Get
                Select Case Me.Type
                    Case GuideType.SlideTransition
                        Return String.Format("Slide {0} Transition", Me.SlideIndex)
                    Case GuideType.Slide
                        Return String.Format("Slide {0}", Me.SlideIndex)
                    Case GuideType.SlideAnimationAuto
                        Return String.Format("Slide {0} Animation Auto {1}", Me.SlideIndex, Me.AnimationIndex)
                    Case GuideType.SlideAnimation
                        Return String.Format("Slide {0} Animation {1}", Me.SlideIndex, Me.AnimationIndex)
                    Case GuideType.SlideAnimationEnd
                        Return String.Format("Slide {0} Animation End", Me.SlideIndex)
                    Case GuideType.PresentationEnd
                        Return String.Format("Presentation End")
                    Case Else
                        Throw New NotSupportedException
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Produces one tab-separated line: type name, slide index, animation index and begin time
        ''' in seconds to three decimals, e.g. Slide, 2, 0 and 1.250 separated by tabs.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Join(New Object() {Me.Type.ToString(), Me.SlideIndex, Me.AnimationIndex, Math.Round(Me.BeginTime.TotalSeconds, 3).ToString("0.000")}, vbTab)
        End Function
    End Class

    ''' <summary>
    ''' A List of Guide whose Add builds the guide and returns it, which lets the marker functions
    ''' read the new Title in the same expression. The exporters below render every guide in list
    ''' order.
    ''' </summary>
    Public Class GuideCollection
        Inherits List(Of Guide)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overloads Function Add(ByVal type As GuideType, ByVal slideIndex As Integer, ByVal animationIndex As Integer, ByVal beginTime As TimeSpan) As Guide
            Dim newGuide As New Guide(type, slideIndex, animationIndex, beginTime)
            MyBase.Add(newGuide)
            Return newGuide
        End Function

        Public Overrides Function ToString() As String
            Dim builder As New StringBuilder
            For Each item As Guide In Me
                builder.AppendLine(item.ToString())
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' One line per guide: the FormatTime text of the begin time, a space, then the title.
        ''' </summary>
        Public Function ToNero1() As String
            Dim builder As New StringBuilder
            For Each item As Guide In Me
                builder.AppendLine(String.Format("{0} {1}", FormatTime(item.BeginTime), item.Title))
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Two lines per guide, numbered from 1 with four digits: CHAPTER0001=time and
        ''' CHAPTER0001NAME=title.
        ''' </summary>
        Public Function ToNero2() As String
            Dim builder As New StringBuilder
            Dim i As Integer = 1
            For Each item As Guide In Me
                builder.AppendLine(String.Format("CHAPTER{0:D4}={1}", i, FormatTime(item.BeginTime)))
                builder.AppendLine(String.Format("CHAPTER{0:D4}NAME={1}", i, item.Title))
                i += 1
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' An XML text stream with a fixed header and one TextSample per guide, carrying the
        ''' formatted begin time as sampleTime and the title as text.
        ''' </summary>
        Public Function ToQuicktime() As String
            Dim builder As New StringBuilder
            builder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
            builder.AppendLine("<TextStream version=""1.1"">")
            builder.AppendLine("<TextStreamHeader>")
            builder.AppendLine("<TextSampleDescription>")
            builder.AppendLine("</TextSampleDescription>")
            builder.AppendLine("</TextStreamHeader>")
            For Each item As Guide In Me
                builder.AppendLine(String.Format("<TextSample sampleTime=""{0}"">{1}</TextSample>", FormatTime(item.BeginTime), item.Title))
            Next
            builder.AppendLine("</TextStream>")
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' A JSON array with one object per guide holding type name, slide index, animation index,
        ''' begin time in seconds to three decimals, and title.
        ''' </summary>
        Public Function ToDoramichan() As String
            Dim elements As New List(Of String)
            For Each item As Guide In Me
                elements.Add(String.Format("{{""type"":""{0}"",""slideIndex"":{1},""animationIndex"":{2},""beginTime"":{3:0.000},""title"":""{4}""}}", item.Type.ToString(), item.SlideIndex, item.AnimationIndex, Math.Round(item.BeginTime.TotalSeconds, 3), item.Title))
            Next
            Return "[" & Strings.Join(elements.ToArray, ",") & "]"
        End Function
    End Class

    ''' <summary>
    ''' A List of TimeSpan whose ToString writes one FormatTime value per line.
    ''' </summary>
    Public Class TimeSpanCollection
        Inherits List(Of TimeSpan)

        Public Sub New()
            MyBase.New
        End Sub

        Public Overrides Function ToString() As String
            Dim builder As New StringBuilder
            For Each span As TimeSpan In Me
                builder.Append(FormatTime(span))
                builder.Append(Environment.NewLine)
            Next
            Return builder.ToString()
        End Function
    End Class


    ''' <summary>
    ''' Copies the video stream unchanged into a new MP4 and leaves the audio out, so nothing is
    ''' re-encoded.
    ''' </summary>
    Public Sub EXTRACT_MP4_VIDEO(ByVal mp4FilePath As String, ByVal mp4VideoFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            DeleteFileIfExists(mp4VideoFilePath)

            Dim arguments As String = String.Format("-y -i ""{0}"" -f mp4 -vcodec copy -an ""{1}""", mp4FilePath, mp4VideoFilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4VideoFilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether ffmpeg's stream listing for the file includes an audio stream, by matching
    ''' lines such as "Stream #0:1(und): Audio: aac" in standard error. The exit code is ignored;
    ''' when no such line is printed the result is False.
    ''' </summary>
    Public Function CONTAINS_MP4_AUDIO(ByVal mp4FilePath As String) As Boolean
        Dim retval As Boolean
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)

            Dim arguments As String = String.Format("-i ""{0}""", mp4FilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            Dim audioStreamRegex As New Regex("^\s*Stream .*: Audio: .*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim matches As MatchCollection = audioStreamRegex.Matches(standardError)
            retval = (matches.Count > 0)
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Copies the audio stream unchanged into an MP4 with no video; nothing is re-encoded.
    ''' </summary>
    Public Sub EXTRACT_MP4_AUDIO(ByVal mp4FilePath As String, ByVal mp4AudioFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            DeleteFileIfExists(mp4AudioFilePath)

            Dim arguments As String = String.Format("-y -i ""{0}"" -f mp4 -vn -acodec copy ""{1}""", mp4FilePath, mp4AudioFilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4AudioFilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Muxes a video file and an audio file into one MP4 by stream copy. No streams are mapped
    ''' explicitly, so ffmpeg's default stream selection picks the video and audio taken from the
    ''' two inputs.
    ''' </summary>
    Public Sub COMBINE_MP4_VIDEO_AND_MP4_AUDIO(ByVal mp4VideoFilePath As String, ByVal mp4AudioFilePath As String, ByVal mp4FilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4VideoFilePath)
            ThrowExceptionIfNotFoundFile(mp4AudioFilePath)
            DeleteFileIfExists(mp4FilePath)

            Dim arguments As String = String.Format("-y -i ""{0}"" -i ""{1}"" -f mp4 -vcodec copy -acodec copy ""{2}""", mp4VideoFilePath, mp4AudioFilePath, mp4FilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4FilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Joins the times in FormatTime's form with commas, the list shape that -force_key_frames
    ''' takes; an empty list gives an empty string.
    ''' </summary>
    Public Function FormatKeyFrames(ByVal keyFrames As List(Of TimeSpan)) As String
        Dim keyFrameStrings As New List(Of String)
        For Each keyFrame As TimeSpan In keyFrames
            keyFrameStrings.Add(FormatTime(keyFrame))
        Next
        Return Join(keyFrameStrings.ToArray(), ",")
    End Function

    ''' <summary>
    ''' Re-encodes with the same settings as CONVERT_WMV_TO_MP4 but forces a key frame at each given
    ''' time. The list goes on the command line unquoted, so the formatted times must contain no
    ''' spaces.
    ''' </summary>
    Public Sub FORCE_KEY_FRAMES(ByVal mp4FilePath As String, ByVal mp4KeyFramesForcedFilePath As String, ByVal timespans As TimeSpanCollection, ByVal r As Integer, ByVal ar As Integer, ByVal ac As Integer)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            DeleteFileIfExists(mp4KeyFramesForcedFilePath)

            Dim forceKeyFrames As String = FormatKeyFrames(timespans)

            Dim arguments As String = String.Format("-y -i ""{0}"" -force_key_frames {1} -f mp4 -vcodec libx264 -r {2} -coder 1 -pix_fmt yuv420p -acodec libvo_aacenc -ar {3} -ac {4} -qscale 0 ""{5}""", mp4FilePath, forceKeyFrames, r, ar, ac, mp4KeyFramesForcedFilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4KeyFramesForcedFilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Imports the chapter text file into the MP4 with MP4Box -chap, editing mp4FilePath in place;
    ''' a nonzero exit throws.
    ''' </summary>
    Public Sub ADD_CHAPTER_USING_MP4BOX(ByVal mp4FilePath As String, ByVal txtChapterFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            ThrowExceptionIfNotFoundFile(txtChapterFilePath)

            Dim arguments As String = String.Format("""{0}"" -chap ""{1}""", mp4FilePath, txtChapterFilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            EXECUTE_MP4BOX_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' mp4chaps is given only the MP4 path, so the chapter text is first copied beside it as
    ''' &lt;name&gt;.chapters.txt, the name the tool is expected to read. The copy is removed after
    ''' a successful run. On failure the exception skips that delete, and the copy stays next to the
    ''' MP4.
    ''' </summary>
    Public Sub ADD_CHAPTER_USING_MP4CHAPS(ByVal mp4FilePath As String, ByVal txtChapterFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            ThrowExceptionIfNotFoundFile(txtChapterFilePath)

            Dim tempTxtFilePath As String = System.IO.Path.GetDirectoryName(mp4FilePath) & "\" & System.IO.Path.GetFileNameWithoutExtension(mp4FilePath) & ".chapters.txt"
            DeleteFileIfExists(tempTxtFilePath)
            CopyFile(txtChapterFilePath, tempTxtFilePath)

            Dim argument As String = String.Format("-i -z ""{0}""", mp4FilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            EXECUTE_MP4CHAPS_EXE(argument, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If

            DeleteFileIfExists(tempTxtFilePath)
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A chapter record in a second layout: slide and click position with their counts, begin time,
    ''' duration, and a stored title rather than one derived from a type. TO_OLD_GUIDES produces
    ''' these from Guide objects.
    ''' </summary>
    Public Class OldGuide
        Private _slideIndex As Integer
        Private _slideCount As Integer
        Private _clickIndex As Integer
        Private _clickCount As Integer
        Private _beginTime As TimeSpan
        Private _duration As TimeSpan
        Private _title As String

        Public Sub New(ByVal slideIndex As Integer, ByVal slideCount As Integer, ByVal clickIndex As Integer, ByVal clickCount As Integer, ByVal beginTime As TimeSpan, ByVal duration As TimeSpan, ByVal title As String)
            Me.slideIndex = slideIndex
            Me.slideCount = slideCount
            Me.clickIndex = clickIndex
            Me.clickCount = clickCount
            Me.beginTime = beginTime
            Me.duration = duration
            Me.title = title
        End Sub

        Public Property slideIndex As Integer
            Set(ByVal value As Integer)
                Me._slideIndex = value
            End Set
            Get
                Return Me._slideIndex
            End Get
        End Property

        Public Property slideCount As Integer
            Set(ByVal value As Integer)
                Me._slideCount = value
            End Set
            Get
                Return Me._slideCount
            End Get
        End Property

        Public Property clickIndex As Integer
            Set(ByVal value As Integer)
                Me._clickIndex = value
            End Set
            Get
                Return Me._clickIndex
            End Get
        End Property

        Public Property clickCount As Integer
            Set(ByVal value As Integer)
                Me._clickCount = value
            End Set
            Get
                Return Me._clickCount
            End Get
        End Property

        Public Property beginTime As TimeSpan
            Set(ByVal value As TimeSpan)
                Me._beginTime = value
            End Set
            Get
                Return Me._beginTime
            End Get
        End Property

        Public Property duration As TimeSpan
            Set(ByVal value As TimeSpan)
                Me._duration = value
            End Set
            Get
                Return Me._duration
            End Get
        End Property

        Public Property title As String
            Set(ByVal value As String)
                Me._title = value
            End Set
            Get
                Return Me._title
            End Get
        End Property

        ''' <summary>
        ''' Tab-separated output: indexes and counts, begin time and duration in seconds to three
        ''' decimals, then the title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Join(New Object() {Me.slideIndex, Me.slideCount, Me.clickIndex, Me.clickCount, Math.Round(Me.beginTime.TotalSeconds, 3).ToString("0.000"), Math.Round(Me.duration.TotalSeconds, 3).ToString("0.000"), Me.title}, vbTab)
        End Function
    End Class

    Public Class OldGuideCollection
        Inherits System.Collections.Generic.List(Of OldGuide)

        Public Sub New()
        End Sub

        Public Overloads Function Add(ByVal slideIndex As Integer, ByVal slideCount As Integer, ByVal clickIndex As Integer, ByVal clickCount As Integer, ByVal beginTime As TimeSpan, ByVal duration As TimeSpan, ByVal title As String) As OldGuide
            Dim newGuide As New OldGuide(slideIndex, slideCount, clickIndex, clickCount, beginTime, duration, title)
            MyBase.Add(newGuide)
            Return newGuide
        End Function

        Public Overrides Function ToString() As String
            Dim builder As New StringBuilder
            For Each item As OldGuide In Me
                builder.AppendLine(item.ToString())
            Next
            Return builder.ToString()
        End Function

        Public Function ToNero1() As String
            Dim builder As New StringBuilder
            For Each item As OldGuide In Me
                builder.AppendLine(String.Format("{0} {1}", FormatTime(item.beginTime), item.title))
            Next
            Return builder.ToString()
        End Function

        Public Function ToNero2() As String
            Dim builder As New StringBuilder
            Dim i As Integer = 1
            For Each item As OldGuide In Me
                builder.AppendLine(String.Format("CHAPTER{0:D4}={1}", i, FormatTime(item.beginTime)))
                builder.AppendLine(String.Format("CHAPTER{0:D4}NAME={1}", i, item.title))
                i += 1
            Next
            Return builder.ToString()
        End Function

        Public Function ToQuicktime() As String
            Dim builder As New StringBuilder
            builder.AppendLine("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
            builder.AppendLine("<TextStream version=""1.1"">")
            builder.AppendLine("<TextStreamHeader>")
            builder.AppendLine("<TextSampleDescription>")
            builder.AppendLine("</TextSampleDescription>")
            builder.AppendLine("</TextStreamHeader>")
            For Each item As OldGuide In Me
                builder.AppendLine(String.Format("<TextSample sampleTime=""{0}"">{1}</TextSample>", FormatTime(item.beginTime), item.title))
            Next
            builder.AppendLine("</TextStream>")
            Return builder.ToString()
        End Function

        Public Function ToDoramichan() As String
            Dim elements As New List(Of String)
            For Each item As OldGuide In Me
                elements.Add(String.Format("{{""slideIndex"":{0},""slideCount"":{1},""clickIndex"":{2},""clickCount"":{3},""beginTime"":{4:0.000},""duration"":{5:0.000},""title"":""{6}""}}", item.slideIndex, item.slideCount, item.clickIndex, item.clickCount, Math.Round(item.beginTime.TotalSeconds, 3), Math.Round(item.duration.TotalSeconds, 3), item.title))
            Next
            Return "{""keyTimes"":[" & Strings.Join(elements.ToArray, ",") & "]}"
        End Function
    End Class



    ''' <summary>
    ''' Appends a custom box holding the chapter file to the end of the MP4. The box is a size, the
    ''' type "wwmi", four fixed bytes, the key/value payload, and a trailing length. The payload has
    ''' one entry keyed "/chapter.json" holding the file's text in UTF-8. It is followed by an entry
    ''' with both parts Nothing, which ToArray writes as two zero lengths to end the list. Nothing
    ''' already in the file is rewritten.
    ''' </summary>
    Public Sub ADD_DORAMICHAN(ByVal mp4FilePath As String, ByVal txtChapterFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            ThrowExceptionIfNotFoundFile(txtChapterFilePath)

            Dim doramichanKeyValues As New DoramichanKeyValueCollection
            doramichanKeyValues.Add(Encoding.UTF8.GetBytes("/chapter.json"), Encoding.UTF8.GetBytes(ReadAllText(txtChapterFilePath)))
            doramichanKeyValues.Add(Nothing, Nothing)
            Dim doramichanValue As Byte() = doramichanKeyValues.ToArray()

            Using stream As New FileStream(mp4FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using streamWriter As New BinaryWriter(stream)
                    streamWriter.Seek(0, SeekOrigin.End)
                    ' The leading size counts the 8-byte size-and-type header, the 4 fixed bytes,
                    ' the payload and the 4-byte trailer, so a 229-byte payload gives 245. The
                    ' trailer holds 4 + payload length, 233 here: the bytes between the type and
                    ' the trailer.
                    streamWriter.Write(Int32ToBytes(8 + (4 + doramichanValue.Length + 4)))
                    streamWriter.Write(Encoding.ASCII.GetBytes("wwmi"))
                    streamWriter.Write(New Byte() {0, 114, 12, 2})
                    streamWriter.Write(doramichanValue)
                    streamWriter.Write(Int32ToBytes(4 + doramichanValue.Length))
                End Using
            End Using
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same box layout with the type "wwm " and the payload from
    ''' OldDoramichanKeyValueCollection: one entry named chapter.txt, of type chapter, holding the
    ''' file's UTF-8 text.
    ''' </summary>
    Public Sub ADD_DORAMICHAN_OLD(ByVal mp4FilePath As String, ByVal txtChapterFilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            ThrowExceptionIfNotFoundFile(txtChapterFilePath)

            Dim doramichanKeyValues As New OldDoramichanKeyValueCollection
            doramichanKeyValues.Add("chapter.txt", "chapter", Encoding.UTF8.GetBytes(ReadAllText(txtChapterFilePath)))
            Dim doramichanValue As Byte() = doramichanKeyValues.ToArray()

            Using stream As New FileStream(mp4FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Using streamWriter As New BinaryWriter(stream)
                    streamWriter.Seek(0, SeekOrigin.End)
                    streamWriter.Write(Int32ToBytes(8 + (4 + doramichanValue.Length + 4)))
                    streamWriter.Write(Encoding.ASCII.GetBytes("wwm "))
                    streamWriter.Write(New Byte() {0, 114, 12, 2})
                    streamWriter.Write(doramichanValue)
                    streamWriter.Write(Int32ToBytes(4 + doramichanValue.Length))
                End Using
            End Using
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A raw byte key and value; either may be Nothing, which ToArray encodes as length 0.
    ''' </summary>
    Public Class DoramichanKeyValue
        Private _Key As Byte()
        Private _Value As Byte()

        Public Sub New(ByVal key As Byte(), ByVal value As Byte())
            Me.Key = key
            Me.Value = value
        End Sub

        Public Property Key As Byte()
            Set(value As Byte())
                Me._Key = value
            End Set
            Get
                Return Me._Key
            End Get
        End Property

        Public Property Value As Byte()
            Set(value As Byte())
                Me._Value = value
            End Set
            Get
                Return Me._Value
            End Get
        End Property
    End Class

    Public Class DoramichanKeyValueCollection
        Inherits List(Of DoramichanKeyValue)

        Sub New()
        End Sub

        Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Sub New(ByVal collection As System.Collections.Generic.IEnumerable(Of DoramichanKeyValue))
            MyBase.New(collection)
        End Sub

        Public Overloads Function Add(ByVal key As Byte(), ByVal value As Byte()) As DoramichanKeyValue
            Dim newDoramichanKeyValue As New DoramichanKeyValue(key, value)
            MyBase.Add(newDoramichanKeyValue)
            Return newDoramichanKeyValue
        End Function

        ''' <summary>
        ''' Each entry becomes a 4-byte length, the key bytes, a 4-byte length and the value bytes;
        ''' Nothing writes only the zero length. For the 13-byte key "/chapter.json" and a 200-byte
        ''' value that is 4 + 13 + 4 + 200 = 221 bytes. The closing Nothing/Nothing entry adds 8
        ''' more, giving 229.
        ''' </summary>
        Public Overloads Function ToArray() As Byte()
            Dim retval As Byte()
            Using stream As New MemoryStream()
                Using writer As New BinaryWriter(stream)
                    For Each item As DoramichanKeyValue In Me
                        If item.Key Is Nothing Then
                            writer.Write(Int32ToBytes(0))
                        Else
                            writer.Write(Int32ToBytes(item.Key.Length))
                            writer.Write(item.Key)
                        End If

                        If item.Value Is Nothing Then
                            writer.Write(Int32ToBytes(0))
                        Else
                            writer.Write(Int32ToBytes(item.Value.Length))
                            writer.Write(item.Value)
                        End If
                    Next
                End Using
                ' The array is taken after the writer's Using has closed the stream;
                ' MemoryStream.ToArray still works on a closed stream.
                retval = stream.ToArray()
            End Using
            Return retval
        End Function
    End Class

    ''' <summary>
    ''' An entry of the older payload: file name, type string and data, plus the offset and length
    ''' that ToArray fills in on its copies.
    ''' </summary>
    Public Class OldDoramichanKeyValue
        Private _FileName As String
        Private _Type As String
        Private _Data As Byte()
        Private _Offset As Long
        Private _Length As Long

        Public Sub New(ByVal fileName As String, ByVal type As String, ByVal data As Byte())
            Me.FileName = fileName
            Me.Type = type
            Me.Data = data
            Me.Offset = 0
            Me.Length = 0
        End Sub

        Public Property FileName As String
            Set(value As String)
                Me._FileName = value
            End Set
            Get
                Return Me._FileName
            End Get
        End Property

        Public Property Type As String
            Set(value As String)
                Me._Type = value
            End Set
            Get
                Return Me._Type
            End Get
        End Property

        Public Property Data As Byte()
            Set(value As Byte())
                Me._Data = value
            End Set
            Get
                Return Me._Data
            End Get
        End Property

        Public Property Offset As Long
            Set(value As Long)
                Me._Offset = value
            End Set
            Get
                Return Me._Offset
            End Get
        End Property

        Public Property Length As Long
            Set(value As Long)
                Me._Length = value
            End Set
            Get
                Return Me._Length
            End Get
        End Property
    End Class

    Public Class OldDoramichanKeyValueCollection
        Inherits List(Of OldDoramichanKeyValue)

        Sub New()
        End Sub

        Sub New(ByVal capacity As Integer)
            MyBase.New(capacity)
        End Sub

        Sub New(ByVal collection As System.Collections.Generic.IEnumerable(Of OldDoramichanKeyValue))
            MyBase.New(collection)
        End Sub

        Public Overloads Sub Add(ByVal fileName As String, ByVal type As String, ByVal data As Byte())
            MyBase.Add(New OldDoramichanKeyValue(fileName, type, data))
        End Sub

        ''' <summary>
        ''' Writes all data blocks back to back, recording for each its offset within that block
        ''' area and its length. It then prefixes a JSON index: a 4-byte index length, the UTF-8
        ''' JSON array, and then the data. Offsets count from the first byte after the index, so
        ''' entries of 10 and 20 bytes get offsets 0 and 10. The work is done on copies, so the
        ''' collection's own items keep Offset and Length at 0.
        ''' </summary>
        Public Overloads Function ToArray() As Byte()
            Dim doramichanKeyValues As New OldDoramichanKeyValueCollection
            Dim entryData As Byte() = Nothing
            Using stream As New MemoryStream()
                Using writer As New BinaryWriter(stream)
                    For i As Integer = 0 To Count - 1
                        Dim doramichanKeyValue As OldDoramichanKeyValue = Me.Item(i)
                        Dim newDoramichanKeyValue As New OldDoramichanKeyValue(doramichanKeyValue.FileName, doramichanKeyValue.Type, doramichanKeyValue.Data)
                        newDoramichanKeyValue.Offset = stream.Position
                        newDoramichanKeyValue.Length = newDoramichanKeyValue.Data.Length
                        writer.Write(newDoramichanKeyValue.Data)

                        doramichanKeyValues.Add(newDoramichanKeyValue)
                    Next
                End Using
                entryData = stream.ToArray()
            End Using

            Dim doramichanJson As New List(Of String)

            For Each doramichanKeyValue As OldDoramichanKeyValue In doramichanKeyValues
                ' One index entry per block, e.g.
                ' {"offset":0,"length":150,"filename":"chapter.txt","type":"chapter"}.
                doramichanJson.Add(String.Format("{{""offset"":{0},""length"":{1},""filename"":""{2}"",""type"":""{3}""}}", doramichanKeyValue.Offset, doramichanKeyValue.Length, doramichanKeyValue.FileName, doramichanKeyValue.Type))
            Next

            Dim metaJson As String = "[" & Strings.Join(doramichanJson.ToArray(), ",") & "]"
            Dim metaData As Byte() = Encoding.UTF8.GetBytes(metaJson)

            Dim retval As Byte()
            Using stream As New MemoryStream()
                Using writer As New BinaryWriter(stream)
                    writer.Write(Int32ToBytes(metaData.Length))
                    writer.Write(metaData)
                    writer.Write(entryData)
                End Using
                retval = stream.ToArray()
            End Using
            Return retval
        End Function
    End Class

    ''' <summary>
    ''' XORs the first 8192 bytes of the file with one constant byte, or the whole file if it is
    ''' shorter, and writes them back in place. Applying it a second time restores the original
    ''' bytes, since XOR with the same value cancels out.
    ''' </summary>
    Public Sub SCRAMBLE_MP4(ByVal mp4FilePath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)

            Const SCRAMBLE_MP4_LIMIT As Integer = 8192
            Const SCRAMBLE_MP4_KEY As Byte = &HFB

            Using stream As New FileStream(mp4FilePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim length As Integer = Math.Min(SCRAMBLE_MP4_LIMIT, CInt(stream.Length))

                Dim buf As Byte() = New Byte(length - 1) {}

                stream.Position = 0
                stream.Read(buf, 0, length)
                For i As Integer = 0 To length - 1
                    buf(i) = buf(i) Xor SCRAMBLE_MP4_KEY
                Next
                stream.Position = 0
                stream.Write(buf, 0, length)
            End Using

        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Saves one frame per time as 00000000.png, 00000001.png and so on in a freshly emptied
    ''' folder, the names COMBINE_PNG reads back with %08d from 0. Each frame is first written to
    ''' temp.png and then moved to its numbered name. When ffmpeg exits 0 without writing temp.png,
    ''' that number is skipped and the sequence has a gap.
    ''' </summary>
    Public Sub EXTRACT_PNG(ByVal mp4FilePath As String, ByVal timespans As TimeSpanCollection, ByVal pngDirectoryPath As String)
        Try
            ThrowExceptionIfNotFoundFile(mp4FilePath)
            DeleteDirectoryIfExists(pngDirectoryPath)
            CreateDirectoryIfNotExists(pngDirectoryPath)
            For i As Integer = 0 To timespans.Count - 1
                Dim frameTime As TimeSpan = timespans.Item(i)
                Dim tempFilePath As String = CombinePath(pngDirectoryPath, "temp.png")
                ' -ss placed after -i makes ffmpeg decode up to the requested time instead of
                ' seeking in the input, which is slower but lands on the exact frame.
                Dim arguments As String = String.Format("-y -i ""{0}"" -ss {1} -vframes 1 -f image2 -c:v png ""{2}""", mp4FilePath, FormatTime(frameTime), tempFilePath)
                Dim workingDirectory As String = ""
                Dim standardError As String = ""
                Dim standardOutput As String = ""
                Dim exitCode As Integer = 0
                EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

                If exitCode <> 0 Then
                    Throw New Exception
                End If
                Dim pngFilePath As String = CombinePath(pngDirectoryPath, String.Format("{0:D8}.png", i))
                If File.Exists(tempFilePath) Then
                    MoveFile(tempFilePath, pngFilePath)
                End If
            Next
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Builds an MP4 from the numbered PNGs, showing each image for 1 / framerate seconds; the
    ''' image2 input reads from 00000000.png upward. With framerate 2, image i covers 0.5 × i to 0.5
    ''' × (i + 1) seconds.
    ''' </summary>
    Public Sub COMBINE_PNG(ByVal pngDirectoryPath As String, ByVal mp4FilePath As String, ByVal framerate As Integer, ByVal r As Integer)
        Try
            ThrowExceptionIfNotFoundDirectory(pngDirectoryPath)
            DeleteFileIfExists(mp4FilePath)

            Dim globFileName As String = CombinePath(pngDirectoryPath, "%08d.png")
            Dim arguments As String = String.Format("-y -f image2 -framerate {0} -start_number 0 -i ""{1}"" -f mp4 -qscale 0 ""{2}""", framerate, globFileName, mp4FilePath)
            Dim workingDirectory As String = ""
            Dim standardError As String = ""
            Dim standardOutput As String = ""
            Dim exitCode As Integer = 0
            CreateParentDirectoryIfNotExists(mp4FilePath)
            EXECUTE_FFMPEG_EXE(arguments, workingDirectory, standardError, standardOutput, exitCode)

            If exitCode <> 0 Then
                Throw New Exception
            End If
        Catch ex As ThreadAbortException
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Retimes guides for a video built by COMBINE_PNG at this framerate. The first guide stays at
    ''' 0, the second lands half a frame in, and each later one comes a full frame after the
    ''' previous. With framerate 2 the times are 0, 0.25, 0.75 and 1.25 s. An empty collection
    ''' throws at Item(0).
    ''' </summary>
    Public Function TO_PARAPARA_GUIDES(ByVal guides As GuideCollection, ByVal framerate As Integer) As GuideCollection
        Dim parapara_guides As New GuideCollection
        Dim beginTime As TimeSpan = TimeSpan.FromSeconds(0)
        Dim firstGuide As Guide = guides.Item(0)
        parapara_guides.Add(firstGuide.Type, firstGuide.SlideIndex, firstGuide.AnimationIndex, beginTime)
        beginTime += TimeSpan.FromSeconds(1 / (2 * framerate))
        For i As Integer = 1 To guides.Count - 1
            Dim nextGuide As Guide = guides.Item(i)
            parapara_guides.Add(nextGuide.Type, nextGuide.SlideIndex, nextGuide.AnimationIndex, beginTime)
            beginTime += TimeSpan.FromSeconds(1 / framerate)
        Next
        Return parapara_guides
    End Function

    ''' <summary>
    ''' Lists the guides' begin times, one per guide, in guide order.
    ''' </summary>
    Public Function TO_TIMESPANS(ByVal guides As GuideCollection) As TimeSpanCollection
        Dim timespans As New TimeSpanCollection
        For Each item As Guide In guides
            timespans.Add(item.BeginTime)
        Next
        Return timespans
    End Function

    ''' <summary>
    ''' A scratch record for TO_OLD_GUIDES. The Guide properties copy one guide and the span to the
    ''' next guide. The Has flags say which guide kinds occur on the same slide. The remaining
    ''' properties hold the OldGuide values computed from these, and Visible decides whether the
    ''' chapter is kept.
    ''' </summary>
    Public Class Chapter
        Private _GuideIndex As Integer
        Private _GuideType As GuideType
        Private _GuideSlideIndex As Integer
        Private _GuideAnimationIndex As Integer
        Private _GuideBeginTime As TimeSpan
        Private _GuideTitle As String
        Private _GuideDuration As TimeSpan
        Private _HasSlideTransition As Boolean
        Private _HasSlideAnimationAuto As Boolean
        Private _HasSlideAnimation As Boolean
        Private _Visible As Boolean
        Private _SlideIndex As Integer
        Private _SlideCount As Integer
        Private _ClickIndex As Integer
        Private _ClickCount As Integer
        Private _BeginTime As TimeSpan
        Private _Duration As TimeSpan
        Private _Title As String

        Public Property GuideIndex As Integer
            Set(value As Integer)
                Me._GuideIndex = value
            End Set
            Get
                Return Me._GuideIndex
            End Get
        End Property

        Public Property GuideType As GuideType
            Set(value As GuideType)
                Me._GuideType = value
            End Set
            Get
                Return Me._GuideType
            End Get
        End Property

        Public Property GuideSlideIndex As Integer
            Set(value As Integer)
                Me._GuideSlideIndex = value
            End Set
            Get
                Return Me._GuideSlideIndex
            End Get
        End Property

        Public Property GuideAnimationIndex As Integer
            Set(value As Integer)
                Me._GuideAnimationIndex = value
            End Set
            Get
                Return Me._GuideAnimationIndex
            End Get
        End Property

        Public Property GuideBeginTime As TimeSpan
            Set(value As TimeSpan)
                Me._GuideBeginTime = value
            End Set
            Get
                Return Me._GuideBeginTime
            End Get
        End Property

        Public Property GuideTitle As String
            Set(value As String)
                Me._GuideTitle = value
            End Set
            Get
                Return Me._GuideTitle
            End Get
        End Property

        Public Property GuideDuration As TimeSpan
            Set(value As TimeSpan)
                Me._GuideDuration = value
            End Set
            Get
                Return Me._GuideDuration
            End Get
        End Property

        Public Property HasSlideTransition As Boolean
            Set(value As Boolean)
                Me._HasSlideTransition = value
            End Set
            Get
                Return Me._HasSlideTransition
            End Get
        End Property

        Public Property HasSlideAnimationAuto As Boolean
            Set(value As Boolean)
                Me._HasSlideAnimationAuto = value
            End Set
            Get
                Return Me._HasSlideAnimationAuto
            End Get
        End Property

        Public Property HasSlideAnimation As Boolean
            Set(value As Boolean)
                Me._HasSlideAnimation = value
            End Set
            Get
                Return Me._HasSlideAnimation
            End Get
        End Property

        Public Property Visible As Boolean
            Set(value As Boolean)
                Me._Visible = value
            End Set
            Get
                Return Me._Visible
            End Get
        End Property

        Public Property SlideIndex As Integer
            Set(value As Integer)
                Me._SlideIndex = value
            End Set
            Get
                Return Me._SlideIndex
            End Get
        End Property

        Public Property SlideCount As Integer
            Set(value As Integer)
                Me._SlideCount = value
            End Set
            Get
                Return Me._SlideCount
            End Get
        End Property

        Public Property ClickIndex As Integer
            Set(value As Integer)
                Me._ClickIndex = value
            End Set
            Get
                Return Me._ClickIndex
            End Get
        End Property

        Public Property ClickCount As Integer
            Set(value As Integer)
                Me._ClickCount = value
            End Set
            Get
                Return Me._ClickCount
            End Get
        End Property

        Public Property BeginTime As TimeSpan
            Set(value As TimeSpan)
                Me._BeginTime = value
            End Set
            Get
                Return Me._BeginTime
            End Get
        End Property

        Public Property Duration As TimeSpan
            Set(value As TimeSpan)
                Me._Duration = value
            End Set
            Get
                Return Me._Duration
            End Get
        End Property

        Public Property Title As String
            Set(value As String)
                Me._Title = value
            End Set
            Get
                Return Me._Title
            End Get
        End Property
    End Class

    Public Class ChapterCollection
        Inherits List(Of Chapter)

        Public Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Converts guides into OldGuide chapters with shorter titles and hides some kinds. Each
    ''' chapter's duration is the gap to the next guide, and the last chapter keeps zero. Per slide,
    ''' it records the largest animation index as ClickCount and which of the transition, Auto and
    ''' click kinds occur, then chooses titles from those flags. Hidden chapters are dropped without
    ''' handing their time to a neighbour, so a kept chapter's duration still ends at the next
    ''' guide, hidden or not.
    ''' </summary>
    Public Function TO_OLD_GUIDES(ByVal guides As GuideCollection) As OldGuideCollection
        Dim chapters As New ChapterCollection()
        For i As Integer = 0 To guides.Count - 1
            Dim sourceGuide As Guide = guides.Item(i)
            Dim newChapter As New Chapter
            chapters.Add(newChapter)
            newChapter.GuideIndex = i
            newChapter.GuideType = sourceGuide.Type
            newChapter.GuideSlideIndex = sourceGuide.SlideIndex
            newChapter.GuideAnimationIndex = sourceGuide.AnimationIndex
            newChapter.GuideBeginTime = sourceGuide.BeginTime
            newChapter.GuideTitle = sourceGuide.Title
            If i > 0 Then
                ' Durations are filled one step late: when guide i is read, chapter i − 1 gets
                ' guide i's begin minus its own. Begin times 0, 2.5 and 4 give durations 2.5, 1.5
                ' and 0.
                chapters.Item(i - 1).GuideDuration = chapters.Item(i).GuideBeginTime - chapters.Item(i - 1).GuideBeginTime
            End If
        Next

        ' SlideCount is the largest slide index among the guides; the index 0 of PresentationEnd
        ' never raises it. The per-slide arrays get maxGuideSlideIndex + 1 slots, so index 0 is
        ' valid as well.
        Dim maxGuideSlideIndex As Integer
        maxGuideSlideIndex = 0
        For Each item As Chapter In chapters
            maxGuideSlideIndex = Math.Max(maxGuideSlideIndex, item.GuideSlideIndex)
        Next
        Dim maxGuideAnimationIndexes As Integer() = New Integer(maxGuideSlideIndex) {}
        Dim seenGuideType_SlideTransition As Boolean() = New Boolean(maxGuideSlideIndex) {}
        Dim seenGuideType_SlideAnimationAuto As Boolean() = New Boolean(maxGuideSlideIndex) {}
        Dim seenGuideType_SlideAnimation As Boolean() = New Boolean(maxGuideSlideIndex) {}
        For Each item As Chapter In chapters
            maxGuideAnimationIndexes(item.GuideSlideIndex) = Math.Max(maxGuideAnimationIndexes(item.GuideSlideIndex), item.GuideAnimationIndex)
            Select Case item.GuideType
                Case GuideType.SlideTransition
                    seenGuideType_SlideTransition(item.GuideSlideIndex) = True
                Case GuideType.SlideAnimationAuto
                    seenGuideType_SlideAnimationAuto(item.GuideSlideIndex) = True
                Case GuideType.SlideAnimation
                    seenGuideType_SlideAnimation(item.GuideSlideIndex) = True
            End Select
        Next

        For Each item As Chapter In chapters
            item.HasSlideTransition = seenGuideType_SlideTransition(item.GuideSlideIndex)
            item.HasSlideAnimationAuto = seenGuideType_SlideAnimationAuto(item.GuideSlideIndex)
            item.HasSlideAnimation = seenGuideType_SlideAnimation(item.GuideSlideIndex)
            item.Visible = True
            item.SlideIndex = item.GuideSlideIndex
            item.SlideCount = maxGuideSlideIndex
            item.ClickIndex = item.GuideAnimationIndex
            item.ClickCount = maxGuideAnimationIndexes(item.GuideSlideIndex)
            item.BeginTime = item.GuideBeginTime
            item.Duration = item.GuideDuration
            item.Title = ""
        Next

        For Each item As Chapter In chapters
            Select Case item.GuideType
                Case GuideType.SlideTransition
                    item.Title = String.Format("Slide {0} T", item.SlideIndex)
                Case GuideType.Slide
                    ' The flags are packed as transition 4, Auto 2, click 1. A slide with clicks
                    ' only (1) is titled "Slide N". Auto, with or without clicks (2 or 3), gives
                    ' "Slide N A". Neither kind (0), or only a transition (4), gives "Slide N C".
                    ' A transition together with Auto or clicks (5 to 7) hides the Slide chapter,
                    ' leaving the "Slide N T" transition chapter in its place.
                    Select Case (If(item.HasSlideTransition, 1, 0) << 2) Or (If(item.HasSlideAnimationAuto, 1, 0) << 1) Or (If(item.HasSlideAnimation, 1, 0) << 0)
                        Case 0
                            item.Title = String.Format("Slide {0} C", item.SlideIndex)
                        Case 1
                            item.Title = String.Format("Slide {0}", item.SlideIndex)
                        Case 2
                            item.Title = String.Format("Slide {0} A", item.SlideIndex)
                        Case 3
                            item.Title = String.Format("Slide {0} A", item.SlideIndex)
                        Case 4
                            item.Title = String.Format("Slide {0} C", item.SlideIndex)
                        Case 5
                            item.Visible = False
                            item.Title = "##### REMOVED ##### Slide 5"
                        Case 6
                            item.Visible = False
                            item.Title = "##### REMOVED ##### Slide 6"
                        Case 7
                            item.Visible = False
                            item.Title = "##### REMOVED ##### Slide 7"
                    End Select
                Case GuideType.SlideAnimationAuto
                    item.Visible = False
                    item.Title = "##### REMOVED ##### SlideAnimationAuto"
                Case GuideType.SlideAnimation
                    ' Click numbering counts the slide chapter as part 1. Without an Auto guide
                    ' the first click has index 1 and is titled "Slide N-2". With one, the Auto
                    ' guide took index 1, so the first click has index 2 and keeps it, again
                    ' "Slide N-2".
                    Select Case (If(item.HasSlideTransition, 1, 0) << 1) Or (If(item.HasSlideAnimationAuto, 1, 0) << 0)
                        Case 0
                            item.Title = String.Format("Slide {0}-{1}", item.SlideIndex, item.ClickIndex + 1)
                        Case 1
                            item.Title = String.Format("Slide {0}-{1}", item.SlideIndex, item.ClickIndex)
                        Case 2
                            item.Title = String.Format("Slide {0}-{1}", item.SlideIndex, item.ClickIndex + 1)
                        Case 3
                            item.Title = String.Format("Slide {0}-{1}", item.SlideIndex, item.ClickIndex)
                    End Select
                Case GuideType.SlideAnimationEnd
                    ' The end-of-animations point reuses the "Slide N C" title.
                    item.Title = String.Format("Slide {0} C", item.SlideIndex)
                Case GuideType.PresentationEnd
                    item.Visible = False
                    item.Title = "##### REMOVED ##### PresentationEnd"
            End Select
        Next
        ' Only visible chapters are copied, in guide order, with the values computed above.
        Dim oldGuides As New OldGuideCollection
        For Each item As Chapter In chapters
            If item.Visible Then
                oldGuides.Add(item.SlideIndex, item.SlideCount, item.ClickIndex, item.ClickCount, item.BeginTime, item.Duration, item.Title)
            End If
        Next

        Return oldGuides
    End Function
End Module
