' Stand-in for PowerPoint (see Application.vb): the enumerations that src/ names. Only the members
' that src/ uses exist, with values of this stand-in's own.

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTriStateMixed = -2
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public Enum MsoSyncEventType
        msoSyncEventDownloadInitiated = 0
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum MsoAnimTriggerType
        msoAnimTriggerMixed = -1
        msoAnimTriggerNone = 0
        msoAnimTriggerOnPageClick = 1
        msoAnimTriggerWithPrevious = 2
        msoAnimTriggerAfterPrevious = 3
        msoAnimTriggerOnShapeClick = 4
        msoAnimTriggerOnMediaBookmark = 5
    End Enum

    ''' <summary>Any effect that is none of the named ones is msoAnimEffectCustom.</summary>
    Public Enum MsoAnimEffect
        msoAnimEffectCustom = 0
        msoAnimEffectFade = 10
        msoAnimEffectMediaPlay = 1001
        msoAnimEffectMediaPause = 1002
        msoAnimEffectMediaStop = 1003
        msoAnimEffectMediaPlayFromBookmark = 1004
    End Enum

    Public Enum MsoAnimateByLevel
        msoAnimateLevelNone = 0
    End Enum

    ''' <summary>ppEffectMixed stands for any transition effect.</summary>
    Public Enum PpEntryEffect
        ppEffectMixed = -2
        ppEffectNone = 0
    End Enum

    Public Enum PpSoundEffectType
        ppSoundNone = 0
        ppSoundFile = 1
    End Enum

    Public Enum PpSaveAsFileType
        ppSaveAsDefault = 11
    End Enum

    Public Enum PpMediaTaskStatus
        ppMediaTaskStatusNone = 0
        ppMediaTaskStatusInProgress = 1
        ppMediaTaskStatusQueued = 2
        ppMediaTaskStatusDone = 3
        ppMediaTaskStatusFailed = 4
    End Enum

    Public Enum PpProtectedViewCloseReason
        ppProtectedViewCloseNormal = 0
    End Enum

    ''' <summary>Types that only Main's empty event handlers name.</summary>
    Public Class SlideRange
    End Class

    Public Class SlideShowWindow
    End Class

    Public Class DocumentWindow
    End Class

    Public Class Selection
    End Class

    Public Class ProtectedViewWindow
    End Class

End Namespace
