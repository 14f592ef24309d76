' Puts icon files into a fixed folder at the drive root of a destination directory and checks
' whether they are already there. Copy first makes sure the folder exists, then overwrites any
' file with the same name and returns the new path, or an empty string if copying fails. Verify
' returns the same path only when a file of that name and the same byte length is already present.
' CreateIconPlaceFolder creates the folder, marks a newly created folder hidden and system, and on
' drives other than the system drive also marks the folder two levels above it.
Imports System.IO

''' <summary>
''' Copies icons into Icons\Talnotra.net\DriveIconChanger at the root of the target's drive.
''' </summary>
Public Class IconCopy
    Public Shared Function Copy(ByRef iconFile As FileInfo, ByRef copyTo As DirectoryInfo) As String
        ' The Boolean result is ignored; if creating the folder failed, File.Copy throws and the
        ' catch below returns an empty string.
        CreateIconPlaceFolder(copyTo.Root.FullName)

        Dim ipFolderPath As String = Path.Combine(copyTo.Root.FullName, CommonConsts.IconPlaceDriveIconChangeDirectiry)
        Dim copyToPath As String = Path.Combine(ipFolderPath, iconFile.Name)
        Try
            File.Copy(iconFile.FullName, copyToPath, True)
            Return copyToPath
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function Verify(ByRef iconFile As FileInfo, ByRef copyTo As DirectoryInfo) As String
        Dim ipFolderPath As String = Path.Combine(copyTo.Root.FullName, CommonConsts.IconPlaceDriveIconChangeDirectiry)
        Dim copyToPath As String = Path.Combine(ipFolderPath, iconFile.Name)

        Try
            If File.Exists(copyToPath) Then
                Dim localfileInfo As New FileInfo(copyToPath)
                ' Only the sizes are compared, so a different file of equal length counts as
                ' already copied.
                If iconFile.Length = localfileInfo.Length Then
                    Return copyToPath
                Else
                    '違うのがある
                    Return ""
                End If
            Else
                '無い場合
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Shared Function CreateIconPlaceFolder(ByVal changeIconDriveRootPath As String) As Boolean
        Dim ipFolderPath As String = Path.Combine(changeIconDriveRootPath, CommonConsts.IconPlaceDriveIconChangeDirectiry)
        ' Once the folder exists, nothing is created or re-marked and the function returns True.
        If Directory.Exists(ipFolderPath) = False Then
            Try
                ' These checks run before CreateDirectory, so they show whether the upper folders
                ' existed beforehand.
                Dim IconsFolder As Boolean = Directory.Exists(Path.Combine(changeIconDriveRootPath, CommonConsts.IconPlaceRootDirectory))
                Dim TalnotraNetFolder As Boolean = Directory.Exists(Path.Combine(changeIconDriveRootPath, CommonConsts.IconPlaceTalnotraDirectory))
                Dim ipFolderWasExists As Boolean = Directory.Exists(ipFolderPath)
                '作成
                Dim ipDirInfo As DirectoryInfo = Directory.CreateDirectory(ipFolderPath)

                'すでにあった場合はFileAttributesを取得できないもよう
                Dim ipDirInfoOriginalAttributes As FileAttributes, ipDirInfoChangedAttributes As FileAttributes
                If ipFolderWasExists = False Then
                    '属性を変更するFolderには 隠しファイル属性 とシステム属性をつける
                    ipDirInfoOriginalAttributes = ipDirInfo.Attributes
                    ipDirInfoChangedAttributes = ipDirInfoOriginalAttributes
                    '現在の値に隠しファイル属性 とシステム属性が足されていたら、属性を設定し直す
                    ipDirInfoChangedAttributes = ipDirInfoChangedAttributes Or FileAttributes.System
                    ipDirInfoChangedAttributes = ipDirInfoChangedAttributes Or FileAttributes.Hidden
                    ' Attributes are written only when adding Hidden and System actually changes
                    ' the value.
                    If ipDirInfoOriginalAttributes.CompareTo(ipDirInfoChangedAttributes) <> 0 Then
                        ipDirInfo.Attributes = ipDirInfoChangedAttributes
                    End If
                End If

                'システムフォルダの存在するドライブでない場合
                If IconsFolder = False AndAlso _
                    New DirectoryInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.System)).FullName.Substring(0, 3).ToLower <> ipDirInfo.FullName.Substring(0, 3).ToLower _
                Then
                    'Iconsフォルダには
                    ipDirInfoOriginalAttributes = ipDirInfo.Parent.Parent.Attributes
                    ipDirInfoChangedAttributes = ipDirInfoOriginalAttributes
                    '現在の値に隠しファイル属性 とシステム属性が足されていたら、属性を設定し直す
                    ipDirInfoChangedAttributes = ipDirInfoChangedAttributes Or FileAttributes.System
                    ipDirInfoChangedAttributes = ipDirInfoChangedAttributes Or FileAttributes.Hidden
                    If ipDirInfoOriginalAttributes.CompareTo(ipDirInfoChangedAttributes) <> 0 Then
                        ipDirInfo.Parent.Parent.Attributes = ipDirInfoChangedAttributes
                    End If
                End If

                Return True
            Catch ex As Exception
                ' Any failure while creating the folder or setting its attributes is reported as
                ' False instead of being thrown.
                Return False
            End Try
        End If
        Return True
    End Function

End Class
