''' <summary>
''' 製造元のライセンス部品（LicenseInfo）の代替。
''' 本物は入手できないため、常に拒否する: レベルは未登録（試用でもない）、残日数 0、
''' シリアルコードなし、解除キーの登録は False。
''' </summary>
Public Class LicenseInfo

    ''' <summary>未登録（試用でもない）</summary>
    Private Const NoLicenseLevel As Integer = 0
    ''' <summary>試用版</summary>
    Public Const TrialLevel As Integer = 1
    ''' <summary>試用版（TrialLevel と同じ）</summary>
    Public Const Trial As Integer = TrialLevel
    ''' <summary>有料版</summary>
    Public Const PaidLevel As Integer = 2
    ''' <summary>全機能版</summary>
    Public Const FullLevel As Integer = 3

    ''' <summary>ライセンスのレベル。常に未登録。</summary>
    Public Shared Function GetLicenseLevel() As Integer
        Return NoLicenseLevel
    End Function

    ''' <summary>試用期間の残日数。常に 0。</summary>
    Public Shared Function GetRemainingDays() As Integer
        Return 0
    End Function

    ''' <summary>登録されたシリアルコード。常に空。</summary>
    Public Shared Function GetSerialCode() As String
        Return ""
    End Function

    ''' <summary>解除キーの登録（本物は入力画面を出す）。登録できないので、そう知らせて常に False。</summary>
    Public Shared Function RegisterKey(ByVal key As String, ByVal userName As String) As Boolean
        MessageBox.Show("解除キーを登録できません。", "", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Return False
    End Function

    ''' <summary>試用期間切れの通知を表示する。継続できないので常に False。</summary>
    Public Shared Function ShowTrialExpired(ByVal message As String, ByVal title As String) As Boolean
        MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Return False
    End Function

End Class
