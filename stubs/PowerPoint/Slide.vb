' Stand-in for PowerPoint (see Application.vb): slides, their shapes and their transitions.
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Slide

        Friend ReadOnly Presentation As Presentation
        Private ReadOnly SldId As XmlElement
        Private ReadOnly Relationship As XmlElement
        Friend ReadOnly Part As String
        Private _TimeLine As TimeLine

        Friend Sub New(presentation As Presentation, sldId As XmlElement, relationship As XmlElement, part As String)
            Me.Presentation = presentation
            Me.SldId = sldId
            Me.Relationship = relationship
            Me.Part = part
            Me.Shapes = New Shapes(Me)
            Me.SlideShowTransition = New SlideShowTransition(Me)
        End Sub

        Public ReadOnly Property Shapes As Shapes
        Public ReadOnly Property SlideShowTransition As SlideShowTransition

        Friend ReadOnly Property Document As XmlDocument
            Get
                Return Presentation.Xml(Part)
            End Get
        End Property

        Public ReadOnly Property SlideIndex As Integer
            Get
                Return Presentation.Slides.List.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property TimeLine As TimeLine
            Get
                If _TimeLine Is Nothing Then _TimeLine = New TimeLine(Me)
                Return _TimeLine
            End Get
        End Property

        ''' <summary>The part that a relationship of this slide (r:embed, r:id) points at.</summary>
        Friend Function RelatedPart(id As String) As String
            Dim target As XmlElement = SelectElement(Presentation.Xml(RelationshipsPart(Part)), "/pr:Relationships/pr:Relationship[@Id = '" & id & "']")
            Return ResolvePart(Part, target.GetAttribute("Target"))
        End Function

        ''' <summary>Out of p:sldIdLst, its relationship, its part and content type.</summary>
        Public Sub Delete()
            SldId.ParentNode.RemoveChild(SldId)
            Relationship.ParentNode.RemoveChild(Relationship)
            Presentation.DeletePart(Part)
            If Presentation.HasPart(RelationshipsPart(Part)) Then Presentation.DeletePart(RelationshipsPart(Part))
            Presentation.Slides.List.Remove(Me)
            Presentation.Changed()
        End Sub

    End Class

    Public Class Shapes

        Private ReadOnly Slide As Slide

        Friend Sub New(slide As Slide)
            Me.Slide = slide
        End Sub

        ''' <summary>A p:cxnSp with preset geometry line, placed in EMU (12700 a point).</summary>
        Public Function AddLine(BeginX As Single, BeginY As Single, EndX As Single, EndY As Single) As Shape
            Dim document As XmlDocument = Slide.Document
            Dim id As Integer = NextId(document, "//p:cNvPr/@id")
            Dim connector As XmlElement = Fragment(document, String.Format(
                "<p:cxnSp><p:nvCxnSpPr><p:cNvPr id=""{0}"" name=""Straight Connector {1}""/><p:cNvCxnSpPr/><p:nvPr/></p:nvCxnSpPr>" &
                "<p:spPr><a:xfrm xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><a:off x=""{2}"" y=""{3}""/><a:ext cx=""{4}"" cy=""{5}""/></a:xfrm>" &
                "<a:prstGeom xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" prst=""line""><a:avLst/></a:prstGeom></p:spPr></p:cxnSp>",
                id, id - 1, CLng(Math.Min(BeginX, EndX) * 12700), CLng(Math.Min(BeginY, EndY) * 12700),
                CLng(Math.Abs(EndX - BeginX) * 12700), CLng(Math.Abs(EndY - BeginY) * 12700)))
            SelectElement(document, "/p:sld/p:cSld/p:spTree").AppendChild(connector)
            Slide.Presentation.Changed()
            Return New Shape(Slide, connector)
        End Function

    End Class

    Public Class Shape

        Private ReadOnly Slide As Slide
        Private ReadOnly NonVisualProperties As XmlElement

        Friend Sub New(slide As Slide, element As XmlElement)
            Me.Slide = slide
            NonVisualProperties = SelectElement(element, "*/p:cNvPr")
        End Sub

        Friend ReadOnly Property Id As String
            Get
                Return NonVisualProperties.GetAttribute("id")
            End Get
        End Property

        Public Property Name As String
            Get
                Return NonVisualProperties.GetAttribute("name")
            End Get
            Set(value As String)
                NonVisualProperties.SetAttribute("name", value)
                Slide.Presentation.Changed()
            End Set
        End Property

    End Class

    ''' <summary>
    ''' p:sld/p:transition, also where it stands twice in mc:AlternateContent (Choice and Fallback):
    ''' what is read comes from the first, what is set goes to all.
    ''' </summary>
    Public Class SlideShowTransition

        Friend ReadOnly Slide As Slide

        Friend Sub New(slide As Slide)
            Me.Slide = slide
            Me.SoundEffect = New SoundEffect(Me)
        End Sub

        Public ReadOnly Property SoundEffect As SoundEffect

        Friend ReadOnly Property Transitions As List(Of XmlElement)
            Get
                Return SelectElements(Slide.Document, "/p:sld/p:transition | /p:sld/mc:AlternateContent/*/p:transition")
            End Get
        End Property

        Friend Function Setting(name As String, Optional namespaceUri As String = "") As String
            Dim first As XmlElement = Transitions.FirstOrDefault()
            Return If(first Is Nothing OrElse Not first.HasAttribute(name, namespaceUri), Nothing, first.GetAttribute(name, namespaceUri))
        End Function

        Friend Sub SetSetting(name As String, value As String, Optional namespaceUri As String = "")
            For Each transition As XmlElement In Transitions
                If value Is Nothing Then
                    transition.RemoveAttribute(name, namespaceUri)
                Else
                    Dim attribute As XmlAttribute = Slide.Document.CreateAttribute(If(namespaceUri = P14, "p14:", "") & name, namespaceUri)
                    attribute.Value = value
                    transition.SetAttributeNode(attribute)
                End If
            Next
            Slide.Presentation.Changed()
        End Sub

        ''' <summary>
        ''' Hidden can only be read in this stub, while PowerPoint lets SlideShowTransition.Hidden
        ''' be set as well.
        ''' </summary>
        Public ReadOnly Property Hidden As MsoTriState
            Get
                Return If(Slide.Document.DocumentElement.GetAttribute("show") = "0", MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        ''' <summary>The effect is any child of p:transition but p:sndAc and p:extLst.</summary>
        Private ReadOnly Property EffectElements As List(Of XmlElement)
            Get
                Return Transitions.SelectMany(Function(transition) SelectElements(transition, "*[not(self::p:sndAc or self::p:extLst)]")).ToList()
            End Get
        End Property

        ''' <summary>
        ''' In this stub the getter gives only ppEffectMixed or ppEffectNone, and the setter takes
        ''' only ppEffectNone. PowerPoint returns the slide's actual transition effect and accepts
        ''' any PpEntryEffect value.
        ''' </summary>
        Public Property EntryEffect As PpEntryEffect
            Get
                Return If(EffectElements.Any(), PpEntryEffect.ppEffectMixed, PpEntryEffect.ppEffectNone)
            End Get
            Set(value As PpEntryEffect)
                If value <> PpEntryEffect.ppEffectNone Then Throw New NotSupportedException("Only ppEffectNone can be set.")
                For Each effect As XmlElement In EffectElements
                    effect.ParentNode.RemoveChild(effect)
                Next
                Slide.Presentation.Changed()
            End Set
        End Property

        ''' <summary>Seconds: @p14:dur (ms), else @spd (fast 0.5, med 0.75, slow 1.0).</summary>
        Public Property Duration As Single
            Get
                Dim milliseconds As String = Setting("dur", P14)
                If milliseconds IsNot Nothing Then Return CSng(Val(milliseconds) / 1000)
                Select Case Setting("spd")
                    Case "slow" : Return 1.0F
                    Case "med" : Return 0.75F
                    Case Else : Return 0.5F
                End Select
            End Get
            Set(value As Single)
                SetSetting("spd", Nothing)
                SetSetting("dur", CInt(value * 1000).ToString(), P14)
            End Set
        End Property

        Public Property AdvanceOnClick As MsoTriState
            Get
                Return If(Setting("advClick") = "0", MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(value As MsoTriState)
                SetSetting("advClick", If(value = MsoTriState.msoFalse, "0", Nothing))
            End Set
        End Property

        Public Property AdvanceOnTime As MsoTriState
            Get
                Return If(Setting("advTm") Is Nothing, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
            Set(value As MsoTriState)
                SetSetting("advTm", If(value = MsoTriState.msoFalse, Nothing, If(Setting("advTm"), "0")))
            End Set
        End Property

        ''' <summary>Seconds in @advTm (ms); kept only while AdvanceOnTime is on.</summary>
        Public Property AdvanceTime As Single
            Get
                Return CSng(Val(Setting("advTm")) / 1000)
            End Get
            Set(value As Single)
                If Setting("advTm") IsNot Nothing Then SetSetting("advTm", CInt(value * 1000).ToString())
            End Set
        End Property

    End Class

    Public Class SoundEffect

        Private ReadOnly Transition As SlideShowTransition

        Friend Sub New(transition As SlideShowTransition)
            Me.Transition = transition
        End Sub

        ''' <summary>ppSoundFile where p:transition/p:sndAc/p:stSnd holds a sound.</summary>
        Public Property Type As PpSoundEffectType
            Get
                Dim first As XmlElement = Transition.Transitions.FirstOrDefault()
                Return If(first IsNot Nothing AndAlso SelectElement(first, "p:sndAc/p:stSnd") IsNot Nothing, PpSoundEffectType.ppSoundFile, PpSoundEffectType.ppSoundNone)
            End Get
            Set(value As PpSoundEffectType)
                ' This stub rejects every value but ppSoundNone, while PowerPoint also accepts the
                ' other PpSoundEffectType values.
                If value <> PpSoundEffectType.ppSoundNone Then Throw New NotSupportedException("Only ppSoundNone can be set.")
                For Each transitionElement As XmlElement In Transition.Transitions
                    For Each sound As XmlElement In SelectElements(transitionElement, "p:sndAc")
                        transitionElement.RemoveChild(sound)
                    Next
                Next
                Transition.Slide.Presentation.Changed()
            End Set
        End Property

    End Class

End Namespace
