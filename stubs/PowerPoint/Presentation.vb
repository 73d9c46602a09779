' Stand-in for PowerPoint (see Application.vb): a presentation is the .pptx package in memory.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Partial Public Class Presentation

        Private ReadOnly PartNames As New List(Of String)
        Private ReadOnly PartBytes As New Dictionary(Of String, Byte())
        Private ReadOnly PartDocuments As New Dictionary(Of String, XmlDocument)
        Private _Changed As Boolean

        Public ReadOnly Property FullName As String
        Public ReadOnly Property Slides As Slides

        Friend Sub New(fileName As String)
            Me.FullName = fileName
            Dim packagePath As String = LocalPath(fileName)
            If Path.GetExtension(packagePath).ToLower() = ".ppt" Then packagePath = ConvertPpt(packagePath)
            Using archive As ZipArchive = ZipFile.OpenRead(packagePath)
                For Each entry As ZipArchiveEntry In archive.Entries
                    If entry.FullName.EndsWith("/") Then Continue For
                    Using stream As Stream = entry.Open(), buffer As New MemoryStream
                        stream.CopyTo(buffer)
                        PartNames.Add(entry.FullName)
                        PartBytes(entry.FullName) = buffer.ToArray()
                    End Using
                Next
            End Using
            Slides = New Slides(Me)
        End Sub

        ''' <summary>A .ppt is turned into a .pptx by LibreOffice where it is installed.</summary>
        Private Shared Function ConvertPpt(pptPath As String) As String
            Dim outputDirectory As String = Path.Combine(Path.GetTempPath(), "PowerPoint", Guid.NewGuid().ToString())
            Try
                Dim arguments As String = String.Format("--headless --convert-to pptx --outdir ""{0}"" ""{1}""", outputDirectory, pptPath)
                Using soffice As Process = Process.Start(New ProcessStartInfo("soffice", arguments) With {.UseShellExecute = False})
                    soffice.WaitForExit()
                End Using
            Catch ex As ComponentModel.Win32Exception
                Throw New COMException("A .ppt presentation can be opened here only where LibreOffice (soffice) is installed.")
            End Try
            Return Path.Combine(outputDirectory, Path.GetFileNameWithoutExtension(pptPath) & ".pptx")
        End Function

        ''' <summary>
        ''' Saved can only be read in this stub, while PowerPoint also lets it be set.
        ''' </summary>
        Public ReadOnly Property Saved As MsoTriState
            Get
                Return If(_Changed, MsoTriState.msoFalse, MsoTriState.msoTrue)
            End Get
        End Property

        Friend Sub Changed()
            _Changed = True
        End Sub

        Friend Function HasPart(part As String) As Boolean
            Return PartBytes.ContainsKey(part)
        End Function

        Friend Function PartData(part As String) As Byte()
            If PartDocuments.ContainsKey(part) Then Return SerializePart(part)
            Return PartBytes(part)
        End Function

        ''' <summary>An XML part, parsed once; what is changed in it is written back on save.</summary>
        Friend Function Xml(part As String) As XmlDocument
            If Not PartDocuments.ContainsKey(part) Then
                Dim document As New XmlDocument With {.PreserveWhitespace = True, .XmlResolver = Nothing}
                Using stream As New MemoryStream(PartBytes(part))
                    document.Load(stream)
                End Using
                PartDocuments(part) = document
            End If
            Return PartDocuments(part)
        End Function

        Friend Sub DeletePart(part As String)
            PartNames.Remove(part)
            PartBytes.Remove(part)
            PartDocuments.Remove(part)
            Dim overrideElement As XmlElement = SelectElement(Xml("[Content_Types].xml"), "/ct:Types/ct:Override[@PartName = '/" & part & "']")
            If overrideElement IsNot Nothing Then overrideElement.ParentNode.RemoveChild(overrideElement)
        End Sub

        Private Function SerializePart(part As String) As Byte()
            Using stream As New MemoryStream
                PartDocuments(part).Save(stream)
                Return stream.ToArray()
            End Using
        End Function

        Private Sub WritePackage(fileName As String)
            Using archive As ZipArchive = ZipFile.Open(LocalPath(fileName), ZipArchiveMode.Create)
                For Each part As String In PartNames
                    Using stream As Stream = archive.CreateEntry(part).Open()
                        Dim data As Byte() = PartData(part)
                        stream.Write(data, 0, data.Length)
                    End Using
                Next
            End Using
        End Sub

        Public Sub Save()
            File.Delete(LocalPath(FullName))
            WritePackage(FullName)
            _Changed = False
        End Sub

        ''' <summary>
        ''' FileFormat and EmbedTrueTypeFonts are ignored in this stub, so the copy is always the
        ''' zip package as it is held, whereas PowerPoint writes the copy in the format that
        ''' FileFormat asks for.
        ''' </summary>
        Public Sub SaveCopyAs(FileName As String, Optional FileFormat As PpSaveAsFileType = PpSaveAsFileType.ppSaveAsDefault, Optional EmbedTrueTypeFonts As MsoTriState = MsoTriState.msoTriStateMixed)
            File.Delete(LocalPath(FileName))
            WritePackage(FileName)
        End Sub

        ''' <summary>
        ''' Close does nothing in this stub, and the presentation stays loaded in memory;
        ''' PowerPoint's Close closes the presentation and its window.
        ''' </summary>
        Public Sub Close()
        End Sub

    End Class

    Public Class Slides
        Inherits Items(Of Slide)

        Private ReadOnly Presentation As Presentation

        ''' <summary>The slides in the order of ppt/presentation.xml p:sldIdLst.</summary>
        Friend Sub New(presentation As Presentation)
            Me.Presentation = presentation
            Dim relationships As XmlDocument = presentation.Xml("ppt/_rels/presentation.xml.rels")
            For Each sldId As XmlElement In SelectElements(presentation.Xml("ppt/presentation.xml"), "/p:presentation/p:sldIdLst/p:sldId")
                Dim relationship As XmlElement = SelectElement(relationships, "/pr:Relationships/pr:Relationship[@Id = '" & sldId.GetAttribute("id", R) & "']")
                List.Add(New Slide(presentation, sldId, relationship, ResolvePart("ppt/presentation.xml", relationship.GetAttribute("Target"))))
            Next
        End Sub

        ''' <summary>
        ''' Only a 1-based number is taken here; PowerPoint's Slides.Item also takes a slide name.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Integer) As Slide
            Get
                Return List(Index - 1)
            End Get
        End Property

    End Class

End Namespace
