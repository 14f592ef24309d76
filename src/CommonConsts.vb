''' <summary>
''' These are relative backslash paths. Each constant extends the one before, so the last one is
''' three levels deep under "Icons".
''' </summary>
Public Class CommonConsts
    ''' <summary>
    ''' アイコン格納場所のルートディレクトリの定数
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IconPlaceRootDirectory As String = "Icons"

    ''' <summary>
    ''' アイコン格納場所の開発元ディレクトリの定数
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IconPlaceTalnotraDirectory As String = IconPlaceRootDirectory & "\Talnotra.net"

    ''' <summary>
    ''' アイコン格納場所の本ソフトディレクトリの定数
    ''' </summary>
    ''' <remarks></remarks>
    Public Const IconPlaceDriveIconChangeDirectiry As String = IconPlaceTalnotraDirectory & "\DriveIconChanger"

End Class
