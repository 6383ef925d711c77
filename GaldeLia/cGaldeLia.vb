' Holds shared form instances and the GaldeLia multilanguage text object, which is built when the
' module initializes and rebuilt whenever AccVbLib raises evLanguage.
Option Explicit On

Imports System.Windows.Forms


Public Module GaldeLia
    Public MpfMgr As frmMpfMgr = New frmMpfMgr
    Public DynDir As frmDynDir = New frmDynDir
    Public DirWatch As frmDirWatch = New frmDirWatch
    Public ActiveFileMgr As frmActiveFileMgr = New frmActiveFileMgr
    ''' <summary>
    ''' Creating this instance triggers cGaldeLia's shared constructor, which loads f_oMultiLang.
    ''' </summary>
    Private m_oGaldeLia As New cGaldeLia

    Public ReadOnly Property DirWatchInfoButton() As System.Windows.Forms.Button
        Get
            ' Returns Nothing if DirWatch is Nothing.
            DirWatchInfoButton = DirWatch?.cbInfo
        End Get
    End Property

    Friend f_oMultiLang As AccVbLib.cMultiLang

    Private Class cGaldeLia
        Private Const MINVER_LANGUAGEFILE = "2.0.5.6"

        Public Sub New()
        End Sub

        Shared Sub New()
            AddHandler AccVbLib.AccVbLib.evLanguage, AddressOf LanguageHandler
            ' The first load passes False, so no error message is requested; later evLanguage
            ' events reload through the parameterless overload with True.
            LanguageHandler(False)
        End Sub

        Private Shared Sub LanguageHandler()
            LanguageHandler(True)
        End Sub

        Private Shared Sub LanguageHandler(ByVal bErrMsg As Boolean)
            f_oMultiLang = New AccVbLib.cMultiLang(AccVbLib.AccVbLib.AccVb_BasePathLanguageFiles & "GaldeLia." & AccVbLib.AccVbLib.AccVb_LanguageSpecifier.ToString & ".lang", MINVER_LANGUAGEFILE, bErrMsg)
        End Sub
    End Class

End Module
