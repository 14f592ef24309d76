' Binds to one drive and reads or writes the icon entry of the autorun.inf in its root. Initialize
' matches the given directory's root against the system's drives and records the directory, drive
' type and a ready flag. Every later operation checks that flag first and returns False, an empty
' string or an empty result when it is not set. SetIconToAutoRunInf writes the icon key through
' IniFileApi and records whether the file existed beforehand, which HideAutoRunInf relies on, so
' it must run first. The OnSuperUser variants hand the same work to a helper executable and wait
' for it to exit.
Imports Net.Talnotra.DriveIconChanger.ApiLib
Imports System.IO

''' <summary>
''' オートランファイルの編集を行う
''' </summary>
''' <remarks></remarks>
Public Class AutoRunEdit

    ''' <summary>
    ''' ドライブオブジェクトを取得または設定します。
    ''' </summary>
    ''' <remarks>この属性は現状では完全に無意味です。</remarks>
    Dim drives() As DriveInfo

    ''' <summary>
    ''' オートラン定義ファイル名の定数
    ''' </summary>
    ''' <remarks></remarks>
    Public Const AutorunInfFileName As String = "autorun.inf"

    ''' <summary>
    ''' autorun.infファイルが新規作成されたかどうかを保持
    ''' </summary>
    ''' <remarks></remarks>
    Dim isNewAutorunInf As Boolean = False

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' An empty path takes the Nothing branch of Initialize, so the object starts with no drive
        ' and IsReady stays False.
        Initialize("")
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="path">初期化するドライブのルートディレクトリのパス</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal path As String)
        Initialize(path)
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <param name="pathInfo">初期化するドライブのルートディレクトリ情報</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pathInfo As DirectoryInfo)
        Initialize(pathInfo)
    End Sub

    ''' <summary>
    ''' 初期化処理
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Clear()
        ' Resets the drive state first, so a failed Initialize never keeps the previous drive's
        ' values.
        changeIconDriveRootDirInfo = Nothing
        changeIconDriveType = IO.DriveType.Unknown
        isReadyChangeIcon = False
    End Sub

    ''' <summary>
    ''' アットラン定義ファイルを操作する前の初期化処理
    ''' </summary>
    ''' <param name="path">初期化するドライブのルートディレクトリのパス</param>
    ''' <remarks></remarks>
    Public Function Initialize(ByVal path As String) As Boolean
        Dim info As DirectoryInfo = Nothing
        ' A null or empty path becomes Nothing, which the DirectoryInfo overload treats as "no
        ' drive".
        If String.IsNullOrEmpty(path) = False Then info = New DirectoryInfo(path)
        Return Initialize(info)
    End Function

    ''' <summary>
    ''' アットラン定義ファイルを操作する前の初期化処理
    ''' </summary>
    ''' <param name="pathInfo">初期化するドライブのルートディレクトリ情報</param>
    ''' <remarks></remarks>
    Public Function Initialize(ByRef pathInfo As DirectoryInfo) As Boolean
        Clear()
        If pathInfo Is Nothing Then
            ' Returns True here even though IsReady stays False, so callers that pass no path must
            ' check IsReady rather than this return value.
            Return True
        End If

        ' Both sides are upper-cased so the match ignores case. For example, "e:\data" has the
        ' root "e:\", which becomes "E:\" and equals DriveInfo.Name "E:\".
        Dim rp As String = UCase(pathInfo.Root.FullName)

        'ドライブの外部情報に変換
        Dim coll = From info In DriveInfo.GetDrives() _
        Select info, RootPath = UCase(info.Name) _
        Where RootPath = rp _
        Select RootPath, info.DriveType, info.IsReady

        '一致するドライブが1であることを確認。
        If coll.Count <> 1 Then
            ' No match, or more than one, returns the False that Clear just set.
            Return isReadyChangeIcon
        End If

        'それでは処理対象ドライブに適応するか判断していく。
        Dim d = coll.First()

        'ドライブの状態をチェック
        If d.IsReady = True Then
            'チェックOK

            'ドライブの種類をチェック。
            If d.DriveType = IO.DriveType.Fixed _
            OrElse d.DriveType = IO.DriveType.Removable Then

                ' Only a ready Fixed or Removable drive qualifies. The DirectoryInfo is stored as
                ' passed, not its root, so DriveRootPath and AutoRunInfPath are built from the
                ' given path.
                isReadyChangeIcon = True
                changeIconDriveRootDirInfo = pathInfo
                changeIconDriveType = d.DriveType

            End If

        End If

        Return isReadyChangeIcon
    End Function

    ''' <summary>
    ''' 処理対象のドライブのルートディレクトリを表す DirectoryInfoオブジェクトを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DriveRootDirInfo() As DirectoryInfo
        Get
            Return changeIconDriveRootDirInfo
        End Get
    End Property

    ''' <summary>
    ''' Set only by a successful Initialize. Otherwise it is Nothing, which DriveRootPath turns into
    ''' an empty string.
    ''' </summary>
    Dim changeIconDriveRootDirInfo As DirectoryInfo = Nothing

    ''' <summary>
    ''' アイコンを変更しようとしているドライブを指定します。
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property DriveRootPath() As String
        Get
            If changeIconDriveRootDirInfo Is Nothing Then
                Return String.Empty
            Else
                Return changeIconDriveRootDirInfo.FullName
            End If
        End Get
    End Property

    ''' <summary>
    ''' 処理対象ドライブの自動再生情報ファイルのフルパスを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property AutoRunInfPath() As String
        Get
            If isReadyChangeIcon = True Then
                ' For a drive initialized with "E:\", this gives "E:\autorun.inf".
                Return Path.Combine(DriveRootPath, AutorunInfFileName)
            Else
                Return String.Empty
            End If
        End Get
    End Property

    ''' <summary>
    ''' Unknown until Initialize accepts a drive. After that it holds either Fixed or Removable.
    ''' </summary>
    Dim changeIconDriveType As DriveType = DriveType.Unknown
    ''' <summary>
    ''' 処理対象のドライブの種類を表すDriveTypeオブジェクトを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DriveType() As DriveType
        Get
            Return changeIconDriveType
        End Get
    End Property

    ''' <summary>
    ''' Gate for every read, write, hide and refresh method in the class. Only Initialize sets it to
    ''' True.
    ''' </summary>
    Dim isReadyChangeIcon As Boolean = False
    ''' <summary>
    ''' アイコンパスの読み込み、書き込みができる状態であるかを取得します。
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property IsReady() As Boolean
        Get
            Return isReadyChangeIcon
        End Get
    End Property

    ''' <summary>
    ''' AtrunInfに書かれているアイコンファイルの位置を取得します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIconFromAutoRunInf() As IniFileApi.ResultReadIniFileValue

        If isReadyChangeIcon = True Then

            'ドライブのオートラン定義ファイルからアイコンの位置情報を取得する。
            Return IniFileApi.ReadIniFileValue(New FileInfo(AutoRunInfPath), "autorun", "icon")
        Else

            ' The not-ready result is built with three False flags and an empty value, so no file
            ' access happens.
            Return New IniFileApi.ResultReadIniFileValue(False, False, False, "")

        End If

    End Function

    ''' <summary>
    ''' AtrunInfにアイコンファイルの位置を設定します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetIconToAutoRunInf(Optional ByRef iconFileInfo As FileInfo = Nothing, Optional ByRef retResultWriteIni As IniFileApi.ResultWriteIniFileValue = Nothing) As Boolean

        ' With no icon file given, nothing is written and False comes back.
        If isReadyChangeIcon = True AndAlso iconFileInfo IsNot Nothing Then

            ' Wraps the icon's full path so the other overload does the actual write and sets
            ' isNewAutorunInf.
            Dim iconPathValue As New DriveIconHistory.AutorunInfValue
            iconPathValue.IconPath = iconFileInfo.FullName

            Dim resVal As IniFileApi.ResultWriteIniFileValue = Nothing

            ' resVal is filled through the ByRef parameter, and its IsError decides the return
            ' value and the caller's copy.
            SetIconToAutoRunInf(iconPathValue, resVal)

            retResultWriteIni = resVal

            Return Not resVal.IsError

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' AtrunInfにアイコンファイルの位置を設定します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetIconToAutoRunInf(ByRef iconPathValue As DriveIconHistory.AutorunInfValue, Optional ByRef retResultWriteIni As IniFileApi.ResultWriteIniFileValue = Nothing) As Boolean

        If isReadyChangeIcon = True Then

            Dim fi As New FileInfo(AutoRunInfPath)

            ' Captured before the write so that it reflects whether autorun.inf existed
            ' beforehand. HideAutoRunInf reads it later.
            isNewAutorunInf = Not fi.Exists

            ' Writes key "icon" in section "autorun". The full result is passed back through
            ' retResultWriteIni, and only IsError decides the return value.
            Dim resVal As IniFileApi.ResultWriteIniFileValue = IniFileApi.WriteIniFileValue(fi, "autorun", "icon", iconPathValue.IconPath, False, False)
            retResultWriteIni = resVal

            Return Not resVal.IsError

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' アットランファイルを隠しファイルにする。
    ''' </summary>
    ''' <param name="onlyNewCreated">True:初回作成時のみ隠しファイルに、False:すでにアットランファイルが存在している場合、存在している状態を優先</param>
    ''' <remarks></remarks>
    Public Function HideAutoRunInf(Optional onlyNewCreated As Boolean = True) As Boolean
        Try
            'そもそもオートラン情報ファイル(autorun.inf)は新しく作成されたか。
            '既に存在するのならば変更しない設定なのであれば、
            '何もせず戻る。
            If onlyNewCreated = True AndAlso isNewAutorunInf = False Then
                ' With the default onlyNewCreated True, an autorun.inf that already existed keeps
                ' its attributes. Exit Try falls through to Return True, so skipping counts as
                ' success.
                Exit Try
            End If

            Dim fi As New FileInfo(AutoRunInfPath)

            ' OR adds the System and Hidden bits while keeping the others. For example, Archive
            ' becomes Archive, System and Hidden. The attributes are written only if a bit was
            ' missing.
            Dim currentAttr As FileAttributes = fi.Attributes
            Dim newAttr As FileAttributes = currentAttr

            'システムファイル。
            newAttr = newAttr Or FileAttributes.System
            '隠しファイル。
            newAttr = newAttr Or FileAttributes.Hidden

            If currentAttr <> newAttr Then
                fi.Attributes = newAttr
            End If


        Catch ex As Exception
            ' Any exception yields False. This includes a missing file, denied access, or an empty
            ' AutoRunInfPath when not ready, which FileInfo rejects.
            Return False
        End Try

        Return True
    End Function

    Public Function RefreshExplorer() As Boolean
        Try
            If isReadyChangeIcon = True Then
                Dim infoForRefresh As DriveInfo = New DriveInfo(DriveRootPath)
                ' Sets the volume label to its current value, which writes to the volume without
                ' changing its name. Denied access or another failure is caught and returns False.
                infoForRefresh.VolumeLabel = infoForRefresh.VolumeLabel
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 管理者権限で実行する補助プログラムにより、AtrunInfにアイコンファイルの位置を設定します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetIconToAutoRunInfOnSuperUser(Optional ByRef iconFileFullPath As String = "/NoSet") As Boolean
        Try
            If isReadyChangeIcon = True Then
                ' Runs DriveIconChangeExecute.exe from the application's directory, passing the
                ' drive root and the quoted icon path, or "/NoSet" by default. True means only
                ' that the process was started and exited, whatever its exit code.
                Dim p As Process = Process.Start(My.Application.Info.DirectoryPath & "\DriveIconChangeExecute.exe", DriveRootPath & " """ & iconFileFullPath & """")
                p.WaitForExit()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ドライブの情報を再度取得する事により、ドライブの状態が更新されたことを再認識させます。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RefreshExplererOnSuperUser() As Boolean
        Try
            If isReadyChangeIcon = True Then
                ' Runs the same helper with only the drive root as its argument, and blocks until
                ' it exits.
                Dim p As Process = Process.Start(My.Application.Info.DirectoryPath & "\DriveIconChangeExecute.exe", DriveRootPath)
                p.WaitForExit()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
