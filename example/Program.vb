''' <summary>
''' DriveIconChangerLib の使用例。ドライブのルートディレクトリとアイコンファイルを受け取り、
''' そのドライブのアイコンを設定して、履歴を残します。
''' </summary>
''' <remarks></remarks>
Module Program

    Sub Main(ByVal args() As String)
        ' args(0) must be the drive root and args(1) the icon file; both are required, and there
        ' is no argument check.
        Dim folder As New DirectoryInfo(args(0))
        Dim icon As New FileInfo(args(1))

        Dim autoRun As New AutoRunEdit(folder)
        If autoRun.IsReady = False Then
            Console.WriteLine(folder.FullName & " is not a drive whose icon can be changed.")
            Return
        End If

        '変更前のアイコンを元のアイコンとして記録する
        Dim history As New DriveIconHistory(folder)
        ' The icon in autorun.inf before the change is offered as the original; the history tests
        ' show that a path this program itself set is not kept as the original.
        history.UpdateForSetOrg(autoRun.GetIconFromAutoRunInf().Value)

        'アイコンをドライブにコピーし、autorun.infに設定する
        Dim copiedPath As String = IconCopy.Copy(icon, folder)
        Dim iconPathValue As New DriveIconHistory.AutorunInfValue
        iconPathValue.IconPath = copiedPath
        ' If the direct write returns False, the same copied path is passed to the helper that
        ' runs with administrator rights.
        If autoRun.SetIconToAutoRunInf(iconPathValue) = False Then
            autoRun.SetIconToAutoRunInfOnSuperUser(copiedPath)
        End If
        autoRun.HideAutoRunInf()

        ' The value read back from IconPath is stored, not copiedPath, so the history holds the
        ' drive-relative form that is written to autorun.inf.
        history.UpdateForSetNew(iconPathValue.IconPath)
        history.Save()

        Console.WriteLine("autorun.inf icon: " & autoRun.GetIconFromAutoRunInf().Value)
        Console.WriteLine("original: " & history.orgPathValue & " (" & history.orgDateTime & ")")
        Console.WriteLine("current:  " & history.curPathValue & " (" & history.curDateTime & ")")
        Console.WriteLine("previous: " & history.old1PathValue & " (" & history.old1DateTime & ")")
    End Sub

End Module
