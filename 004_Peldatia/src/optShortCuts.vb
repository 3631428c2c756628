''' <summary>
''' Options form that loads keyboard shortcut settings from a Configuration into key-capture boxes
''' on Load, then writes the edited keys back when a caller invokes UnloadMe; closing without that
''' call leaves Config unchanged.
''' </summary>
Public Class optShortCuts
    ''' <summary>
    ''' Supplied by the constructor and shared by Load and UnloadMe.
    ''' </summary>
    Dim Config As Configuration

    Public Sub New(ByVal _config As Configuration)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Config = _config

    End Sub

    Private Sub optShortCuts_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With Config
            Me.tbIntellinput.KeyData = .ShortCut_IntelliInputOnOFF
            Me.tbMin.KeyData = .ShortCut_MiniMainFrm
            Me.tbMouseCap.KeyData = .ShortCut_MouseCaptionOnOFF
            Me.tbSpeak.KeyData = .ShortCut_Speak
            Me.tbActiveMainFrm.KeyData = .ShortCut_ActiveMainFrm

            Me.tbAddToStudyList.KeyData = .ShortCut_AddToStudyList
        End With

    End Sub

    ''' <summary>
    ''' Copies each box's KeyData back into Config.
    ''' </summary>
    Public Sub UnloadMe()

        With Config
            .ShortCut_IntelliInputOnOFF = Me.tbIntellinput.KeyData
            .ShortCut_MiniMainFrm = Me.tbMin.KeyData
            .ShortCut_MouseCaptionOnOFF = Me.tbMouseCap.KeyData
            .ShortCut_Speak = Me.tbSpeak.KeyData
            .ShortCut_ActiveMainFrm = Me.tbActiveMainFrm.KeyData
            ' Only these two shortcuts also store their KeyStr display text alongside the key
            ' data.
            .ShortCut_MouseCaptionOnOFFName = Me.tbMouseCap.KeyStr
            .ShortCut_SpeakName = Me.tbSpeak.KeyStr

            .ShortCut_AddToStudyList = Me.tbAddToStudyList.KeyData
        End With


    End Sub


End Class
