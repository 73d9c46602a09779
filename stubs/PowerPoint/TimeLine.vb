' Stand-in for PowerPoint (see Application.vb): the animation timeline of a slide (p:timing).
' PowerPoint nests the main sequence as p:seq/p:cTn[mainSeq]/p:childTnLst/ click group p:par /
' sub-group p:par / effect p:par. An effect is the p:par whose p:cTn has nodeType clickEffect,
' withEffect or afterEffect; it keeps its own XML, and the groups around it are written anew
' whenever the order, a trigger or a duration changes.

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class TimeLine

        Private ReadOnly Slide As Slide

        Friend Sub New(slide As Slide)
            Me.Slide = slide
            MainSequence = New Sequence(slide, SelectElement(slide.Document, "/p:sld/p:timing//p:cTn[@nodeType = 'mainSeq']"), False)
            InteractiveSequences = New Sequences
            For Each sequenceCTn As XmlElement In SelectElements(slide.Document, "/p:sld/p:timing//p:cTn[@nodeType = 'interactiveSeq']")
                InteractiveSequences.List.Add(New Sequence(slide, sequenceCTn, True))
            Next
        End Sub

        Public ReadOnly Property MainSequence As Sequence
        Public ReadOnly Property InteractiveSequences As Sequences

    End Class

    Public Class Sequences
        Inherits Items(Of Sequence)
    End Class

    Public Class Sequence
        Inherits Items(Of Effect)

        Friend ReadOnly Slide As Slide
        Friend ReadOnly Interactive As Boolean
        Friend SequenceCTn As XmlElement

        Friend Sub New(slide As Slide, sequenceCTn As XmlElement, interactive As Boolean)
            Me.Slide = slide
            Me.SequenceCTn = sequenceCTn
            Me.Interactive = interactive
            If sequenceCTn Is Nothing Then Return
            For Each par As XmlElement In SelectElements(sequenceCTn, "p:childTnLst//p:par[p:cTn[@nodeType = 'clickEffect' or @nodeType = 'withEffect' or @nodeType = 'afterEffect']]")
                List.Add(New Effect(Me, par))
            Next
        End Sub

        ''' <summary>
        ''' Appends an effect on the shape; only the fade-in (p:set of style.visibility and
        ''' p:animEffect filter="fade", 0.5 s) is known here.
        ''' </summary>
        Public Function AddEffect(Shape As Shape, effectId As MsoAnimEffect, Optional Level As MsoAnimateByLevel = MsoAnimateByLevel.msoAnimateLevelNone, Optional trigger As MsoAnimTriggerType = MsoAnimTriggerType.msoAnimTriggerOnPageClick, Optional Index As Integer = -1) As Effect
            ' This stub only adds a fade and rejects every other effect, while PowerPoint adds any
            ' MsoAnimEffect. Level is ignored here. Index is ignored too, so the effect always
            ' goes at the end, whereas PowerPoint places it at Index when Index is not -1.
            If effectId <> MsoAnimEffect.msoAnimEffectFade Then Throw New NotSupportedException("Only msoAnimEffectFade can be added.")
            If SequenceCTn Is Nothing Then CreateMainSequence()
            Dim id As Integer = NextId(Slide.Document, "//p:cTn/@id")
            Dim par As XmlElement = Fragment(Slide.Document, String.Format(
                "<p:par><p:cTn id=""{0}"" presetID=""10"" presetClass=""entr"" presetSubtype=""0"" fill=""hold"" nodeType=""{1}""><p:stCondLst><p:cond delay=""0""/></p:stCondLst><p:childTnLst>" &
                "<p:set><p:cBhvr><p:cTn id=""{2}"" dur=""1"" fill=""hold""><p:stCondLst><p:cond delay=""0""/></p:stCondLst></p:cTn><p:tgtEl><p:spTgt spid=""{4}""/></p:tgtEl><p:attrNameLst><p:attrName>style.visibility</p:attrName></p:attrNameLst></p:cBhvr><p:to><p:strVal val=""visible""/></p:to></p:set>" &
                "<p:animEffect transition=""in"" filter=""fade""><p:cBhvr><p:cTn id=""{3}"" dur=""500""/><p:tgtEl><p:spTgt spid=""{4}""/></p:tgtEl></p:cBhvr></p:animEffect>" &
                "</p:childTnLst></p:cTn></p:par>", id, NodeTypeOf(trigger), id + 1, id + 2, Shape.Id))
            Dim newEffect As New Effect(Me, par)
            List.Add(newEffect)
            Rebuild()
            Return newEffect
        End Function

        Private Sub CreateMainSequence()
            Dim document As XmlDocument = Slide.Document
            Dim root As XmlElement = SelectElement(document, "/p:sld/p:timing/p:tnLst/p:par/p:cTn[@nodeType = 'tmRoot']/p:childTnLst")
            If root Is Nothing Then
                Dim timing As XmlElement = Fragment(document, "<p:timing><p:tnLst><p:par><p:cTn id=""1"" dur=""indefinite"" restart=""never"" nodeType=""tmRoot""><p:childTnLst/></p:cTn></p:par></p:tnLst></p:timing>")
                Dim oldTiming As XmlElement = SelectElement(document, "/p:sld/p:timing")
                If oldTiming IsNot Nothing Then document.DocumentElement.RemoveChild(oldTiming)
                document.DocumentElement.InsertBefore(timing, SelectElement(document, "/p:sld/p:extLst"))
                root = SelectElement(timing, ".//p:childTnLst")
            End If
            Dim sequence As XmlElement = Fragment(document, String.Format(
                "<p:seq concurrent=""1"" nextAc=""seek""><p:cTn id=""{0}"" dur=""indefinite"" nodeType=""mainSeq""><p:childTnLst/></p:cTn>" &
                "<p:prevCondLst><p:cond evt=""onPrev"" delay=""0""><p:tgtEl><p:sldTgt/></p:tgtEl></p:cond></p:prevCondLst>" &
                "<p:nextCondLst><p:cond evt=""onNext"" delay=""0""><p:tgtEl><p:sldTgt/></p:tgtEl></p:cond></p:nextCondLst></p:seq>", NextId(document, "//p:cTn/@id")))
            root.PrependChild(sequence)
            SequenceCTn = SelectElement(sequence, "p:cTn")
        End Sub

        ''' <summary>
        ''' Writes the main sequence back in PowerPoint's nesting: a click group starts at each
        ''' clickEffect (and with the first effect), a sub-group at each afterEffect, and
        ''' withEffects join the current sub-group, which starts when the one before it ends.
        ''' </summary>
        Friend Sub Rebuild()
            Slide.Presentation.Changed()
            If Interactive Then Return
            Dim groups As XmlElement = SelectElement(SequenceCTn, "p:childTnLst")
            groups.RemoveAll()
            Dim clickGroup As XmlElement = Nothing, subGroup As XmlElement = Nothing
            Dim subGroupStart As Integer = 0, subGroupEnd As Integer = 0
            For Each item As Effect In List
                Dim nodeType As String = item.CTn.GetAttribute("nodeType")
                If clickGroup Is Nothing OrElse nodeType = "clickEffect" Then
                    Dim start As String = If(clickGroup Is Nothing AndAlso nodeType <> "clickEffect", String.Format("<p:cond evt=""onBegin"" delay=""0""><p:tn val=""{0}""/></p:cond>", SequenceCTn.GetAttribute("id")), "")
                    clickGroup = AppendGroup(groups, "<p:cond delay=""indefinite""/>" & start)
                    subGroup = Nothing
                    subGroupEnd = 0
                End If
                If subGroup Is Nothing OrElse nodeType = "afterEffect" Then
                    subGroupStart = subGroupEnd
                    subGroup = AppendGroup(clickGroup, String.Format("<p:cond delay=""{0}""/>", subGroupStart))
                End If
                subGroup.AppendChild(item.Par)
                subGroupEnd = Math.Max(subGroupEnd, subGroupStart + CInt(item.Timing.Duration * 1000))
            Next
        End Sub

        Private Function AppendGroup(parent As XmlElement, conditions As String) As XmlElement
            Dim group As XmlElement = Fragment(Slide.Document, String.Format("<p:par><p:cTn id=""{0}"" fill=""hold""><p:stCondLst>{1}</p:stCondLst><p:childTnLst/></p:cTn></p:par>", NextId(Slide.Document, "//p:cTn/@id"), conditions))
            If parent.LocalName = "childTnLst" Then parent.AppendChild(group) Else SelectElement(parent, "p:cTn/p:childTnLst").AppendChild(group)
            Return SelectElement(group, "p:cTn/p:childTnLst")
        End Function

        Friend Shared Function NodeTypeOf(trigger As MsoAnimTriggerType) As String
            Select Case trigger
                Case MsoAnimTriggerType.msoAnimTriggerWithPrevious : Return "withEffect"
                Case MsoAnimTriggerType.msoAnimTriggerAfterPrevious : Return "afterEffect"
                Case Else : Return "clickEffect"
            End Select
        End Function

    End Class

    Public Class Effect

        Friend ReadOnly Sequence As Sequence
        Friend ReadOnly Par As XmlElement

        Friend Sub New(sequence As Sequence, par As XmlElement)
            Me.Sequence = sequence
            Me.Par = par
            Me.Timing = New Timing(Me)
        End Sub

        Public ReadOnly Property Timing As Timing

        Friend ReadOnly Property CTn As XmlElement
            Get
                Return SelectElement(Par, "p:cTn")
            End Get
        End Property

        Public ReadOnly Property EffectType As MsoAnimEffect
            Get
                Return EffectTypeOf(CTn.GetAttribute("presetClass"), CInt(Val(CTn.GetAttribute("presetID"))))
            End Get
        End Property

        ''' <summary>The one place that maps presetClass and presetID to MsoAnimEffect.</summary>
        Friend Shared Function EffectTypeOf(presetClass As String, presetId As Integer) As MsoAnimEffect
            If presetClass = "entr" AndAlso presetId = 10 Then Return MsoAnimEffect.msoAnimEffectFade
            If presetClass = "mediacall" Then
                Select Case presetId
                    Case 1 : Return MsoAnimEffect.msoAnimEffectMediaPlay
                    Case 2 : Return MsoAnimEffect.msoAnimEffectMediaPause
                    Case 3 : Return MsoAnimEffect.msoAnimEffectMediaStop
                    Case 4 : Return MsoAnimEffect.msoAnimEffectMediaPlayFromBookmark
                End Select
            End If
            ' Every preset but the five above reads as msoAnimEffectCustom in this stub, while
            ' PowerPoint reports the effect itself.
            Return MsoAnimEffect.msoAnimEffectCustom
        End Function

        ''' <summary>In an interactive sequence the groups left without an effect go too, and the
        ''' sequence itself once it holds none.</summary>
        Public Sub Delete()
            Sequence.List.Remove(Me)
            If Not Sequence.Interactive Then
                Sequence.Rebuild()
                Return
            End If
            Dim node As XmlNode = Par
            Do
                Dim list As XmlNode = node.ParentNode
                list.RemoveChild(node)
                If list.ParentNode Is Sequence.SequenceCTn OrElse list.SelectSingleNode("*") IsNot Nothing Then Exit Do
                node = list.ParentNode.ParentNode
            Loop
            If Sequence.List.Count = 0 Then
                Dim sequenceElement As XmlNode = Sequence.SequenceCTn.ParentNode
                sequenceElement.ParentNode.RemoveChild(sequenceElement)
            End If
            Sequence.Slide.Presentation.Changed()
        End Sub

        Public Sub MoveTo(toPos As Integer)
            Sequence.List.Remove(Me)
            Sequence.List.Insert(toPos - 1, Me)
            Sequence.Rebuild()
        End Sub

        Public Sub MoveBefore(Effect As Effect)
            Sequence.List.Remove(Me)
            Sequence.List.Insert(Sequence.List.IndexOf(Effect), Me)
            Sequence.Rebuild()
        End Sub

        Public Sub MoveAfter(Effect As Effect)
            Sequence.List.Remove(Me)
            Sequence.List.Insert(Sequence.List.IndexOf(Effect) + 1, Me)
            Sequence.Rebuild()
        End Sub

    End Class

    Public Class Timing

        Private ReadOnly Effect As Effect

        Friend Sub New(effect As Effect)
            Me.Effect = effect
        End Sub

        ''' <summary>
        ''' The effect's nodeType; a click in an interactive sequence is a shape click, or a media
        ''' bookmark where the sequence starts on evt="onMediaBookmark".
        ''' </summary>
        Public Property TriggerType As MsoAnimTriggerType
            Get
                Select Case Effect.CTn.GetAttribute("nodeType")
                    Case "withEffect" : Return MsoAnimTriggerType.msoAnimTriggerWithPrevious
                    Case "afterEffect" : Return MsoAnimTriggerType.msoAnimTriggerAfterPrevious
                End Select
                If Not Effect.Sequence.Interactive Then Return MsoAnimTriggerType.msoAnimTriggerOnPageClick
                If SelectElement(Effect.Sequence.SequenceCTn, "p:stCondLst/p:cond[@evt = 'onMediaBookmark']") IsNot Nothing Then Return MsoAnimTriggerType.msoAnimTriggerOnMediaBookmark
                Return MsoAnimTriggerType.msoAnimTriggerOnShapeClick
            End Get
            Set(value As MsoAnimTriggerType)
                Effect.CTn.SetAttribute("nodeType", Sequence.NodeTypeOf(value))
                Effect.Sequence.Rebuild()
            End Set
        End Property

        Private ReadOnly Property Behaviours As List(Of XmlElement)
            Get
                Return SelectElements(Effect.Par, "p:cTn/p:childTnLst/*/p:cBhvr/p:cTn[@dur != 'indefinite']")
            End Get
        End Property

        ''' <summary>Seconds: the longest behaviour @dur (ms); setting it sets them all.</summary>
        Public Property Duration As Single
            Get
                Return CSng(Behaviours.Select(Function(behaviour) Val(behaviour.GetAttribute("dur"))).DefaultIfEmpty(0).Max() / 1000)
            End Get
            Set(value As Single)
                For Each behaviour As XmlElement In Behaviours
                    behaviour.SetAttribute("dur", CInt(value * 1000).ToString())
                Next
                Effect.Sequence.Rebuild()
            End Set
        End Property

    End Class

End Namespace
