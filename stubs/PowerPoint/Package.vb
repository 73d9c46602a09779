' Stand-in for PowerPoint (see Application.vb): namespaces and XML helpers for the .pptx package.
Imports System.IO

Namespace Microsoft.Office.Interop.PowerPoint

    ''' <summary>A collection that src/ counts and walks; a walk goes over a copy, so that items
    ''' can be deleted or moved meanwhile.</summary>
    Public Class Items(Of T)
        Implements IEnumerable

        Friend ReadOnly List As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function

    End Class

    Friend Module Package

        Public Const P As String = "http://schemas.openxmlformats.org/presentationml/2006/main"
        Public Const R As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Public Const P14 As String = "http://schemas.microsoft.com/office/powerpoint/2010/main"
        Public Const MC As String = "http://schemas.openxmlformats.org/markup-compatibility/2006"
        Public Const PR As String = "http://schemas.openxmlformats.org/package/2006/relationships"
        Public Const CT As String = "http://schemas.openxmlformats.org/package/2006/content-types"

        Public Function NamespacesOf(node As XmlNode) As XmlNamespaceManager
            Dim document As XmlDocument = If(TryCast(node, XmlDocument), node.OwnerDocument)
            Dim manager As New XmlNamespaceManager(document.NameTable)
            manager.AddNamespace("p", P)
            manager.AddNamespace("a", "http://schemas.openxmlformats.org/drawingml/2006/main")
            manager.AddNamespace("r", R)
            manager.AddNamespace("p14", P14)
            manager.AddNamespace("mc", MC)
            manager.AddNamespace("pr", PR)
            manager.AddNamespace("ct", CT)
            Return manager
        End Function

        Public Function SelectElement(node As XmlNode, xpath As String) As XmlElement
            Return CType(node.SelectSingleNode(xpath, NamespacesOf(node)), XmlElement)
        End Function

        Public Function SelectElements(node As XmlNode, xpath As String) As List(Of XmlElement)
            Return node.SelectNodes(xpath, NamespacesOf(node)).Cast(Of XmlElement).ToList()
        End Function

        ''' <summary>One more than the highest number that the XPath selects (ids of a slide).</summary>
        Public Function NextId(node As XmlNode, xpath As String) As Integer
            Dim ids = node.SelectNodes(xpath, NamespacesOf(node)).Cast(Of XmlNode).Select(Function(n) CInt(Val(n.Value)))
            Return If(ids.Any(), ids.Max(), 0) + 1
        End Function

        ''' <summary>Parses a PresentationML fragment (prefix p) into an element of the document.</summary>
        Public Function Fragment(document As XmlDocument, xml As String) As XmlElement
            Dim temporary As New XmlDocument
            temporary.LoadXml("<w xmlns:p=""" & P & """>" & xml & "</w>")
            Return CType(document.ImportNode(temporary.DocumentElement.FirstChild, True), XmlElement)
        End Function

        ''' <summary>Paths reach the stand-in with Windows separators.</summary>
        Public Function LocalPath(filePath As String) As String
            Return filePath.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>The part that a relationship target points at, e.g. ppt/slides/slide1.xml and
        ''' ../media/audio1.wav give ppt/media/audio1.wav.</summary>
        Public Function ResolvePart(sourcePart As String, target As String) As String
            Dim segments As New List(Of String)
            If Not target.StartsWith("/") Then segments.AddRange(sourcePart.Split("/"c).Reverse().Skip(1).Reverse())
            For Each segment As String In target.Split("/"c)
                If segment = ".." Then
                    segments.RemoveAt(segments.Count - 1)
                ElseIf segment <> "" AndAlso segment <> "." Then
                    segments.Add(segment)
                End If
            Next
            Return String.Join("/", segments)
        End Function

        Public Function RelationshipsPart(part As String) As String
            Dim slash As Integer = part.LastIndexOf("/"c)
            Return part.Substring(0, slash + 1) & "_rels/" & part.Substring(slash + 1) & ".rels"
        End Function

    End Module

End Namespace
