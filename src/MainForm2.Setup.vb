' Constructs the form through its designer setup, holds one instance of each helper object plus
' the form's path, text, flag and counter state, and frees designer components on disposal.
Partial Public Class MainForm2
    Inherits Form


    Sub New()
        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
    End Sub

    Private _backupSettings As New BackupSettings
    Private _fileCollector As New FileCollector
    Private _commandRunner As New DbCommandRunner
    Private _pathBuilder As New PathBuilder
    Private _passwordValidator As New PasswordValidator


    ''' <summary>
    ''' Starts out holding a multi-line Japanese notice whose lines are joined by CRLF breaks.
    ''' </summary>
    Dim _currentSettingsPath As String = "注意）運用してきた場合。" & vbCrLf & _
                           "今までに保存したデータが、ストレージにゴミとして残ります。" & vbCrLf & _
                           "正常に、アップロード出来なくなってしまいます。" & vbCrLf & _
                           vbCrLf & _
                           "そこで、Ｑ＆Ａ『システムをクリアしたい場合』の手順に従って、" & vbCrLf & _
                           "一旦、システムをクリア、リセットして下さい。"


    Dim _backupFolderPath As String = ""

    Dim _backupPath As String = ""

    Dim _pendingText As String = ""

    Dim _isReady As Boolean = True

    Dim _retryCount As Integer = 0
    Dim _errorCount As Integer = 0


    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base Dispose run even if disposing the components throws, and
        ' components are freed only when disposing is True.
        Try
            If disposing AndAlso _components IsNot Nothing Then
                _components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
