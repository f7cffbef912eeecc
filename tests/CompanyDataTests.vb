''' <summary>
''' Tests downloads end to end against a local CompanyDataServer that serves a temporary tree
''' containing Acme/a.txt and Acme/sub/b.txt. StartServer finds a free loopback port by briefly
''' opening a TcpListener on port 0. It writes that URL into Common.HttpAPIUrl and starts the server
''' there, and each Using block disposes the server. Download builds the helper with Delete off, so
''' the zip stays in the cache for inspection, and waits for it to end. The tests check the
''' archive's sorted entry names. They expect no Finish for an unknown company or once the server is
''' gone. They also call CompanyData's private IsInsideFolder by reflection, expecting it to reject
''' a parent path and a sibling folder whose name starts with "Data".
''' </summary>
Public Class CompanyDataTests
    Private Shared Function StartServer() As CompanyDataServer
        Dim Root = IO.Path.GetTempPath() & IO.Path.GetRandomFileName()
        IO.Directory.CreateDirectory(Root & "/Acme/sub")
        IO.File.WriteAllText(Root & "/Acme/a.txt", "a")
        IO.File.WriteAllText(Root & "/Acme/sub/b.txt", "b")
        Dim Probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Probe.Start()
        Common.HttpAPIUrl = "http://localhost:" & CType(Probe.LocalEndpoint, Net.IPEndPoint).Port & "/"
        Probe.Stop()
        Return New CompanyDataServer(Common.HttpAPIUrl, Root)
    End Function

    ' Made the way CompanyData.Download makes it.
    Private Shared Function Download(Company As String) As DownloadFileHelper
        Download = New DownloadFileHelper(Company, Common.HttpAPIUrl + "API/CompanyData.ashx?company=" + Company,
                                          Common.DownloadCacheDir, "") With {.Delete = False, .FileName = Company}
        Download.Start(True)
    End Function

    <Fact>
    Public Sub DownloadFinishesWithTheCompanysArchive()
        Using StartServer()
            Dim Helper = Download("Acme")
            Assert.Equal(DownloadFileHelper.Stage.Finish, Helper.CurrentStage)
            Using Zip = Ionic.Zip.ZipFile.Read(Helper.CacheFilePath)
                Assert.Equal({"a.txt", "sub/", "sub/b.txt"}, Zip.EntryFileNames.OrderBy(Function(Name) Name))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadDoesNotFinish()
        Using StartServer()
            Assert.NotEqual(DownloadFileHelper.Stage.Finish, Download("Nobody").CurrentStage)
        End Using
        Assert.NotEqual(DownloadFileHelper.Stage.Finish, Download("Acme").CurrentStage)
    End Sub

    <Fact>
    Public Sub EntriesMustStayInsideTheFolder()
        Dim IsInsideFolder = GetType(CompanyData).GetMethod("IsInsideFolder", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim Base = IO.Path.GetTempPath() & "Data"
        Assert.False(IsInsideFolder.Invoke(Nothing, {Base, "../x.txt"}))
        Assert.False(IsInsideFolder.Invoke(Nothing, {Base, "../DataX/f.txt"}))
        Assert.True(IsInsideFolder.Invoke(Nothing, {Base, "sub/f.txt"}))
    End Sub
End Class
