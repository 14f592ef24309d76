''' <summary>
''' 管理者権限で実行する補助プログラム。AutoRunEdit の SetIconToAutoRunInfOnSuperUser と
''' RefreshExplererOnSuperUser から起動されます。
''' </summary>
''' <remarks></remarks>
Module DriveIconChangeExecute

    ''' <summary>
    ''' AtrunInfにアイコンファイルの位置を設定し、ドライブの状態が更新されたことを再認識させます。
    ''' </summary>
    ''' <param name="args">0:ドライブのルートディレクトリのパス、1:アイコンファイルの位置(省略時、または"/NoSet"の場合は設定しない)</param>
    ''' <returns>0:正常、1:処理対象にできないドライブ</returns>
    ''' <remarks></remarks>
    Function Main(ByVal args() As String) As Integer
        ' args(0) is the drive root path; with no arguments at all, this indexing throws before
        ' any exit code is returned.
        Dim autoRun As New AutoRunEdit(args(0))
        ' Exit code 1 means the drive cannot be handled, and nothing is written or refreshed.
        If autoRun.IsReady = False Then Return 1

        ' With no second argument, or with "/NoSet", only the Explorer refresh below runs.
        If args.Length > 1 AndAlso args(1) <> "/NoSet" Then
            Dim iconPathValue As New DriveIconHistory.AutorunInfValue
            iconPathValue.IconPath = args(1)
            autoRun.SetIconToAutoRunInf(iconPathValue)
            autoRun.HideAutoRunInf()
        End If

        ' The refresh runs on both paths, so Explorer re-reads the drive whether or not
        ' autorun.inf changed.
        autoRun.RefreshExplorer()
        Return 0
    End Function

End Module
