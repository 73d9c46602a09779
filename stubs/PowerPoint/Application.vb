' Stand-in for PowerPoint. No registry serves the Office interop assemblies and there is no COM
' here, so this plain class library plays the PowerPoint host that src/ drives, with only the
' members that src/ calls. It works on the real .pptx package (a zip) and leaves every part that it
' does not touch as it was.
' Settings (environment):
'   POWERPOINT_PRESENTATION  full path of the presentation that is open and active in PowerPoint;
'                            unset, no presentation is open.
'   POWERPOINT_VERSION       "15.0" (PowerPoint 2013, the default) or "14.0" (PowerPoint 2010).
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application

        Private _ActivePresentation As Presentation

        Public ReadOnly Property Version As String
            Get
                Dim value As String = Environment.GetEnvironmentVariable("POWERPOINT_VERSION")
                Return If(String.IsNullOrEmpty(value), "15.0", value)
            End Get
        End Property

        ''' <summary>
        ''' The presentation that POWERPOINT_PRESENTATION names, opened once and kept while the
        ''' setting names it, so that changes made through it stay unsaved until Save.
        ''' </summary>
        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Dim filePath As String = Environment.GetEnvironmentVariable("POWERPOINT_PRESENTATION")
                If String.IsNullOrEmpty(filePath) Then
                    Throw New COMException("ActivePresentation : Invalid request. There is no active presentation.")
                End If
                If _ActivePresentation Is Nothing OrElse _ActivePresentation.FullName <> filePath Then
                    _ActivePresentation = Presentations.Open(filePath)
                End If
                Return _ActivePresentation
            End Get
        End Property

        Public ReadOnly Property Presentations As New Presentations

    End Class

    Public Class Presentations

        Public Function Open(FileName As String, Optional [ReadOnly] As MsoTriState = MsoTriState.msoFalse, Optional Untitled As MsoTriState = MsoTriState.msoFalse, Optional WithWindow As MsoTriState = MsoTriState.msoTrue) As Presentation
            Return New Presentation(FileName)
        End Function

    End Class

End Namespace
