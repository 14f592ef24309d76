''' <summary>
''' Gives each test its own temporary folder under the temp path, removed after the test.
''' </summary>
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly Folder As DirectoryInfo = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))

    Protected ReadOnly Property AutoRunInf As String
        Get
            Return Path.Combine(Folder.FullName, AutoRunEdit.AutorunInfFileName)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Folder.Delete(True)
    End Sub
End Class
