Namespace Global.Net.Talnotra.DriveIconChanger.ApiLib

    ''' <summary>
    ''' INIファイルの値の読み書きを行う
    ''' </summary>
    ''' <remarks>Windowsのプロファイル APIと同じ規則を、マネージコードだけで実装しています。</remarks>
    Public Class IniFileApi

        ''' <summary>
        ''' INIファイルの文字コード(既定の文字コード。UTF-8の場合もBOMは書かない)
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly IniEncoding As Text.Encoding = If(Text.Encoding.Default.CodePage = 65001, New Text.UTF8Encoding(False), Text.Encoding.Default)

        ''' <summary>
        ''' INIファイルの値の読み込み結果
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ResultReadIniFileValue
            ''' <summary>読み込みに失敗したかどうか</summary>
            Public IsError As Boolean
            ''' <summary>INIファイルが存在したかどうか</summary>
            Public FileExists As Boolean
            ''' <summary>セクションにキーが存在したかどうか</summary>
            Public KeyExists As Boolean
            ''' <summary>読み込んだ値(無い場合は空文字列)</summary>
            Public Value As String

            Public Sub New(ByVal isError As Boolean, ByVal fileExists As Boolean, ByVal keyExists As Boolean, ByVal value As String)
                Me.IsError = isError
                Me.FileExists = fileExists
                Me.KeyExists = keyExists
                Me.Value = value
            End Sub
        End Structure

        ''' <summary>
        ''' INIファイルの値の書き込み結果
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ResultWriteIniFileValue
            ''' <summary>書き込みに失敗したかどうか</summary>
            Public IsError As Boolean
        End Structure

        ''' <summary>
        ''' INIファイルから値を読み込みます。
        ''' </summary>
        ''' <param name="iniFile">INIファイル</param>
        ''' <param name="section">セクション名(大文字小文字を区別しない)</param>
        ''' <param name="key">キー名(大文字小文字を区別しない)</param>
        ''' <returns>ファイル、セクション、キーが無い場合はエラーではなく空の値</returns>
        ''' <remarks>値は前後の空白と、値全体を囲む一組の引用符を除いて返します。</remarks>
        Public Shared Function ReadIniFileValue(ByVal iniFile As IO.FileInfo, ByVal section As String, ByVal key As String) As ResultReadIniFileValue
            ' Any exception, such as an unreadable file, becomes IsError with FileExists and
            ' KeyExists False, so callers never need their own Try.
            Try
                If Not IO.File.Exists(iniFile.FullName) Then
                    ' A missing file is not an error; it reads as FileExists False with an empty
                    ' value.
                    Return New ResultReadIniFileValue(False, False, False, "")
                End If

                ' The file is read with IniEncoding, the same encoding the writer uses, so a read
                ' after a write sees the same text.
                Dim lines As New List(Of String)(IO.File.ReadAllLines(iniFile.FullName, IniEncoding))
                ' A read does not need the section positions, so Nothing is passed and the ByRef
                ' results are dropped.
                Dim keyLine As Integer = FindKeyLine(lines, section, key, Nothing, Nothing)
                If keyLine < 0 Then
                    Return New ResultReadIniFileValue(False, True, False, "")
                End If

                ' Everything after the first '=' is the value, so an '=' inside it is kept; for
                ' example, " icon = a=b.ico " gives "a=b.ico".
                Dim value As String = lines(keyLine).Substring(lines(keyLine).IndexOf("="c) + 1).Trim()
                ' Only one pair of matching quotes, double or single, around the whole value is
                ' removed: "v 1" in quotes gives v 1, while a value that opens with a double quote
                ' and closes with a single quote is left as is.
                If value.Length >= 2 AndAlso (value(0) = """"c OrElse value(0) = "'"c) AndAlso value(value.Length - 1) = value(0) Then
                    value = value.Substring(1, value.Length - 2)
                End If
                Return New ResultReadIniFileValue(False, True, True, value)
            Catch ex As Exception
                Return New ResultReadIniFileValue(True, False, False, "")
            End Try
        End Function

        ''' <summary>
        ''' INIファイルに値を書き込みます。ファイルが無い場合は作成します。
        ''' </summary>
        ''' <param name="iniFile">INIファイル</param>
        ''' <param name="section">セクション名(大文字小文字を区別しない)</param>
        ''' <param name="key">キー名(大文字小文字を区別しない)</param>
        ''' <param name="value">書き込む値</param>
        ''' <param name="deleteKey">True:値を書かず、キーを削除する</param>
        ''' <param name="deleteSection">True:値を書かず、セクション全体を削除する</param>
        ''' <returns></returns>
        ''' <remarks>キーがあれば値を置き換え、無ければセクションの末尾に、セクションも無ければファイルの末尾に追加します。ほかの行はそのまま残します。</remarks>
        Public Shared Function WriteIniFileValue(ByVal iniFile As IO.FileInfo, ByVal section As String, ByVal key As String, ByVal value As String, ByVal deleteKey As Boolean, ByVal deleteSection As Boolean) As ResultWriteIniFileValue
            ' IsError starts False and is set only in the Catch, so a successful write returns the
            ' default.
            Dim ret As New ResultWriteIniFileValue
            Try
                Dim lines As New List(Of String)
                ' A missing file starts as an empty list, so the write below creates it with a new
                ' section.
                If IO.File.Exists(iniFile.FullName) Then lines.AddRange(IO.File.ReadAllLines(iniFile.FullName, IniEncoding))

                Dim sectionLine As Integer, lastLine As Integer
                ' sectionLine and lastLine come back from FindKeyLine and decide where lines are
                ' inserted or removed.
                Dim keyLine As Integer = FindKeyLine(lines, section, key, sectionLine, lastLine)

                If deleteSection Then
                    ' A section is removed from its header through its last non-blank line, so
                    ' blank lines after it stay; a header at 3 with lastLine 5 removes 3 lines.
                    If sectionLine >= 0 Then lines.RemoveRange(sectionLine, lastLine - sectionLine + 1)
                ElseIf deleteKey Then
                    ' Only the first matching key line is removed; any later duplicates remain.
                    If keyLine >= 0 Then lines.RemoveAt(keyLine)
                ElseIf keyLine >= 0 Then
                    'キーの書き方はそのままに、値だけを置き換える
                    lines(keyLine) = lines(keyLine).Substring(0, lines(keyLine).IndexOf("="c) + 1) & value
                ElseIf sectionLine >= 0 Then
                    ' A new key goes right after the section's last non-blank line, before any
                    ' trailing blank lines, so "j=3" lands after "; note" and ahead of the blank
                    ' line.
                    lines.Insert(lastLine + 1, key & "=" & value)
                Else
                    ' When no section matches, a new header and the key are appended at the end of
                    ' the file.
                    lines.Add("[" & section & "]")
                    lines.Add(key & "=" & value)
                End If

                ' The whole list is written back with IniEncoding, so lines not touched above keep
                ' their text.
                IO.File.WriteAllLines(iniFile.FullName, lines, IniEncoding)
            Catch ex As Exception
                ' Any failure, such as a folder that does not exist, is reported only through
                ' IsError.
                ret.IsError = True
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' セクション内のキーの行を探します。
        ''' </summary>
        ''' <param name="sectionLine">セクション見出しの行(無い場合は-1)</param>
        ''' <param name="lastLine">セクション内の空行でない最後の行</param>
        ''' <returns>キーの行(無い場合は-1)</returns>
        ''' <remarks></remarks>
        Private Shared Function FindKeyLine(ByVal lines As List(Of String), ByVal section As String, ByVal key As String, ByRef sectionLine As Integer, ByRef lastLine As Integer) As Integer
            Dim keyLine As Integer = -1
            Dim inSection As Boolean = False
            sectionLine = -1
            ' Both outputs start at -1, so callers can tell "not found" even when the list is
            ' empty.
            lastLine = -1
            For i As Integer = 0 To lines.Count - 1
                ' Lines are trimmed before matching, so indented headers and keys such as " [Sect]
                ' " still match.
                Dim line As String = lines(i).Trim()
                If line.StartsWith("[") AndAlso line.Contains("]") Then
                    '最初に一致したセクションだけを対象にする
                    inSection = sectionLine < 0 AndAlso String.Equals(line.Substring(1, line.IndexOf("]"c) - 1).Trim(), section, StringComparison.OrdinalIgnoreCase)
                    ' Every header reassigns inSection, so the matched section ends at the next
                    ' header of any name.
                    If inSection Then
                        sectionLine = i
                        ' lastLine starts at the header, so a key added to an empty section goes
                        ' right after its header.
                        lastLine = i
                    End If
                ElseIf inSection AndAlso line.Length > 0 Then
                    ' Any non-blank line, including a comment such as "; note", moves the
                    ' section's end forward.
                    lastLine = i
                    ' The key name is the trimmed text before the first '='; lines without '=' are
                    ' skipped, and only the first match counts.
                    If keyLine < 0 AndAlso line.Contains("=") AndAlso String.Equals(line.Substring(0, line.IndexOf("="c)).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                        keyLine = i
                    End If
                End If
            Next
            Return keyLine
        End Function

    End Class

End Namespace
