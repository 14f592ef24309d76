' Keeps a per-drive record of three icon slots (original, current and one previous icon with index
' 1) in an XML file, each slot held as a disable flag, a path and a date string. The constructor
' loads the file when it exists and copies each enabled slot into the public fields. The UpdateFor
' methods move values between slots in memory only. Save writes the fields back, building a fresh
' document when none was loaded, so it must be called after updates for them to last.
' AutorunInfValue converts between an autorun.inf icon value and a path plus index.
Imports System.IO
Imports System.Xml.Linq

Public Class DriveIconHistory

#Region "Constructor"
    Private Const HistoryXmlFileName As String = "DriveIconChangerHistory.xml"
    Private driveDirInfo As DirectoryInfo
    Private historyXmlFilePath As String
    ''' <summary>
    ''' Stays Nothing when no file existed, which makes Save build a new skeleton; a loaded document
    ''' is reused, so elements Save does not touch are kept on disk.
    ''' </summary>
    Private settingXml As XDocument = Nothing
    ''' <summary>
    ''' A disable value of "true" in any letter case marks a slot as empty, and an empty string
    ''' marks it as in use; the defaults leave every slot empty until loaded or updated.
    ''' </summary>
    Public orgDisable As String = "true"
    Public orgPathValue As String = ""
    Public orgDateTime As String = ""
    Public curDisable As String = "true"
    Public curPathValue As String = ""
    Public curDateTime As String = ""
    Public old1Disable As String = "true"
    Public old1PathValue As String = ""
    Public old1DateTime As String = ""
    Public Sub New(ByVal targetDriveDirInfo As DirectoryInfo)
        driveDirInfo = targetDriveDirInfo
        ' The file sits under the given directory itself, while IconCopy places icons under the
        ' root of its target directory.
        historyXmlFilePath = Path.Combine(Path.Combine(driveDirInfo.FullName, CommonConsts.IconPlaceDriveIconChangeDirectiry), HistoryXmlFileName)
        If File.Exists(historyXmlFilePath) Then
            Try
                ' A malformed or unreadable file raises an exception here, and the rethrow below
                ' passes it out of the constructor.
                settingXml = XDocument.Load(historyXmlFilePath)

                ' Each queried element must carry a disable attribute, since ToLower is called on
                ' it. If the TalnotraNet/DriveIconChanger elements are absent, nothing matches and
                ' every slot stays disabled.
                Dim appObjectRoot As IEnumerable(Of XElement) = settingXml.<TalnotraNet>.<DriveIconChanger>

                Dim nodeObj As XElement
                'orgProperty
                nodeObj = (From ele In appObjectRoot.<OriginalIcon> Where Not ele.@disable.ToLower = "true").FirstOrDefault()
                ' FirstOrDefault gives Nothing when no OriginalIcon is enabled, so the slot falls
                ' back to its defaults; otherwise the flag is stored as an empty string rather
                ' than the attribute's own text.
                If nodeObj Is Nothing Then
                    orgDisable = "true"
                    orgPathValue = ""
                    orgDateTime = ""
                Else
                    orgDisable = ""
                    ' The axis Value is Nothing when the path or date child is missing, so these
                    ' fields can end up Nothing rather than empty.
                    orgPathValue = nodeObj.<path>.Value
                    orgDateTime = nodeObj.<date>.Value
                End If

                'curProperty
                nodeObj = (From ele In appObjectRoot.<CurrentIcon> Where Not ele.@disable.ToLower = "true").FirstOrDefault()
                If nodeObj Is Nothing Then
                    curDisable = "true"
                    curPathValue = ""
                    curDateTime = ""
                Else
                    curDisable = ""
                    curPathValue = nodeObj.<path>.Value
                    curDateTime = nodeObj.<date>.Value
                End If

                'old1Property
                nodeObj = (From ele In appObjectRoot.<OldSetIcon> _
                            Where ele.@index = "1" _
                            AndAlso Not ele.@disable.ToLower = "true" _
                            ).FirstOrDefault()
                ' Only an OldSetIcon whose index attribute is exactly "1" is read; entries with
                ' other indexes are ignored.
                If nodeObj Is Nothing Then
                    old1Disable = "true"
                    old1PathValue = ""
                    old1DateTime = ""
                Else
                    old1Disable = ""
                    old1PathValue = nodeObj.<path>.Value
                    old1DateTime = nodeObj.<date>.Value
                End If

                appObjectRoot = Nothing

            Catch ex As Exception
                Throw
            End Try

        Else
            settingXml = Nothing
        End If

    End Sub
#End Region

#Region "Function"
    ''' <summary>
    ''' Returns True whenever it returns at all; a failure during writing surfaces as an exception,
    ''' not as False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim ret As Boolean

        ' This skeleton has no OldSetIcon; that element is appended further down.
        If settingXml Is Nothing Then
            settingXml = <?xml version="1.0" encoding="UTF-8"?>
                         <TalnotraNet>
                             <DriveIconChanger>
                                 <OriginalIcon disable="true">
                                     <path></path>
                                     <date></date>
                                 </OriginalIcon>
                                 <CurrentIcon disable="true">
                                     <path></path>
                                     <date></date>
                                 </CurrentIcon>
                             </DriveIconChanger>
                         </TalnotraNet>
        End If

        ' A loaded file that lacks TalnotraNet or DriveIconChanger yields Nothing here, and the
        ' following assignments then fail.
        Dim appRoot As XElement = settingXml.Element("TalnotraNet").Element("DriveIconChanger")

        'org
        appRoot.<OriginalIcon>.@disable = orgDisable
        ' Axis setters act only on the first matching element, so when several OriginalIcon
        ' elements exist, only the first one is written.
        appRoot.<OriginalIcon>.<path>.Value = orgPathValue
        appRoot.<OriginalIcon>.<date>.Value = orgDateTime

        'cur
        appRoot.<CurrentIcon>.@disable = curDisable
        appRoot.<CurrentIcon>.<path>.Value = curPathValue
        appRoot.<CurrentIcon>.<date>.Value = curDateTime

        'old1
        Dim old1Node As XElement = (From ele In appRoot.<OldSetIcon> _
                            Where ele.@index = "1" _
                            ).FirstOrDefault()
        ' No index-1 entry exists in a fresh skeleton or in a file that never stored one, so a new
        ' element is appended holding the current old1 values.
        If old1Node Is Nothing Then
            appRoot.Add(<OldSetIcon index="1" disable=<%= old1Disable %>>
                            <path><%= old1PathValue %></path>
                            <date><%= old1DateTime %></date>
                        </OldSetIcon>)
        Else
            old1Node.@disable = old1Disable
            old1Node.<path>.Value = old1PathValue
            old1Node.<date>.Value = old1DateTime
        End If

        appRoot = Nothing
        ' XDocument.Save does not create folders, so the folder that holds the history file must
        ' already exist.
        settingXml.Save(historyXmlFilePath)
        ret = True

        Return ret
    End Function


    Public Sub UpdateForSetNew(ByVal newIconPathValue As String)
        ' The pattern needs at least three characters between and including the quotes, so "a.ico"
        ' (with quotes) becomes a.ico, while a bare pair of quotes is left unchanged.
        If newIconPathValue Like """*?""" Then
            newIconPathValue = Mid(newIconPathValue, 2, newIconPathValue.Length - 2)
        End If

        ''''''' cur >> old1
        If curDisable.ToLower <> "true" Then
            ' The previous current icon overwrites old1 only when it was enabled, so whatever old1
            ' held before is lost.
            old1PathValue = curPathValue
            old1DateTime = curDateTime
            old1Disable = ""
        End If

        'cur
        curPathValue = newIconPathValue
        ' The "/" in the format is the current culture's date separator, so the stored text
        ' depends on the culture.
        curDateTime = Now.ToString("yyyy/MM/dd HH:mm")
        curDisable = ""

    End Sub

    Public Sub UpdateForSetOrg(ByVal orgIconPathValue As String)
        ' The original is recorded only while the slot is empty, so later calls cannot overwrite
        ' the first captured value.
        If orgDisable.ToLower = "true" Then
            'org
            If IsThisApplicationSetPath(orgIconPathValue) Then orgIconPathValue = ""
            orgPathValue = orgIconPathValue
            orgDateTime = Now.ToString("yyyy/MM/dd HH:mm")
            orgDisable = ""
        End If
    End Sub

    Public Sub UpdateForRevertOld1()
        ' Swaps current and old1; current is always marked enabled, but old1 takes over current's
        ' previous flag, so a disabled current leaves old1 disabled after the swap.
        If old1Disable.ToLower <> "true" Then
            ''''''' cur <> old1
            Dim saveCur = New With {curPathValue, curDateTime, curDisable}
            curPathValue = old1PathValue
            curDateTime = old1DateTime
            curDisable = ""
            old1PathValue = saveCur.curPathValue
            old1DateTime = saveCur.curDateTime
            old1Disable = saveCur.curDisable
        End If
    End Sub

    Public Sub UpdateForRevertOrg()
        If orgDisable.ToLower <> "true" Then
            ''''''' cur >> old1
            If curDisable.ToLower <> "true" Then
                old1PathValue = curPathValue
                old1DateTime = curDateTime
                old1Disable = ""
            End If

            'org >> cur
            curPathValue = orgPathValue
            curDateTime = orgDateTime
            curDisable = "true"
            orgDisable = "true"
        End If
    End Sub


    Public Shared Function IsThisApplicationSetPath(ByVal autoruninfIconValue As String) As Boolean
        ' Case-insensitive and relative only: a drive letter or quotes make it fail. For example,
        ' icons\talnotra.net\driveiconchanger\x.ico,0 matches, but ...\x.ico,1 does not.
        Return autoruninfIconValue.ToLower Like (CommonConsts.IconPlaceDriveIconChangeDirectiry.ToLower & "\*.ico,0")
    End Function

#End Region

#Region "Value class"
    '''<summary>Autorun.infのアイコン情報(設定値,インデックス)</summary>
    <System.Diagnostics.DebuggerDisplay("設定値={IconPath}")> _
    Public Class AutorunInfValue
        Public IconIndex As Integer = 0
        Public RelativePath As String = ""

        ''' <summary>
        ''' Formats as a quoted "path,index", for example RelativePath Icons\a.ico with IconIndex 2
        ''' gives "Icons\a.ico,2" in quotes; an empty path gives an empty string.
        ''' </summary>
        Public Property IconPath() As String
            Get
                If String.IsNullOrEmpty(RelativePath) Then
                    Return String.Empty
                Else
                    Return """" & RelativePath & "," & IconIndex.ToString & """"
                End If
            End Get
            Set(ByVal value As String)
                Dim retIconIndex As Integer = 0
                If value Like """?*""" Then
                    value = Mid(value, 2, value.Length - 2)
                End If

                ' A drive prefix is removed, for example E:\Icons\a.ico,3 becomes Icons\a.ico,3.
                If value Like "?:\?*" Then
                    value = Mid(value, 4)
                End If

                ' Only an index of one to three digits is split off; a.ico,12 gives path a.ico and
                ' index 12, while a.ico,-1 or a.ico,1234 keep the whole text as the path with
                ' index 0.
                If value Like "?*,#" _
                Or value Like "?*,##" _
                Or value Like "?*,###" _
                Then
                    ' InStrRev finds the last comma, so any earlier commas stay in the path.
                    Dim iPos As Integer = InStrRev(value, ",")
                    retIconIndex = Integer.Parse(Mid(value, iPos + 1))
                    value = Mid(value, 1, iPos - 1)
                End If

                RelativePath = value
                IconIndex = retIconIndex
            End Set
        End Property

    End Class

#End Region

End Class
