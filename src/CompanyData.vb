''' <summary>
''' Downloads one company's data archive, unpacks it into the company data folder and then deletes
''' the cached archive. Download updates the progress bar and text through the dispatcher, and
''' extraction runs only if the helper reports the Finish stage. Before extracting each zip entry,
''' Download checks it with IsInsideFolder, so any entry whose path resolves outside the data folder
''' is skipped.
''' </summary>
Public Class CompanyData
    Friend Shared Sub Download(Company As String, Dispatcher As System.Windows.Threading.Dispatcher,
                               ProgressBar As System.Windows.Controls.ProgressBar, ProgressText As System.Windows.Controls.TextBlock)
        IO.Directory.CreateDirectory(Common.CompanyDataDir)

        Dim FileUrl = String.Format(Common.HttpAPIUrl + "API/CompanyData.ashx?company={0}", Company)
        Dim DownloadFileHelper As New DownloadFileHelper(Company, FileUrl, Common.DownloadCacheDir, "") With {
            .Delete = False,
            .FileName = Company
            }
        DownloadFileHelper.Start(True)
        Dim CacheFilePath As String
        ' If the helper ends in any stage other than Finish, nothing is extracted and the method
        ' returns.
        If DownloadFileHelper.CurrentStage = DownloadFileHelper.Stage.Finish Then
            CacheFilePath = DownloadFileHelper.CacheFilePath
            ' The controls belong to the dispatcher's thread, so updates are sent there through
            ' Invoke.
            Dispatcher.Invoke(Sub()
                                  ProgressBar.Value = 94
                                  ProgressText.Text = "解压企业数据"
                              End Sub)
            Try
                ' Encoding.Default decodes entry names with the system code page.
                Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(CacheFilePath, New Ionic.Zip.ReadOptions With {.Encoding = System.Text.Encoding.Default})
                    For Each e As Ionic.Zip.ZipEntry In zip
                        ' A failing entry is shown and skipped; the rest still unpack.
                        Try
                            ' For example, an entry named "..\x.txt" resolves above the base
                            ' folder and is skipped.
                            If Not IsInsideFolder(Common.CompanyDataDir, e.FileName) Then
                                Continue For
                            End If
                            If e.FileName.EndsWith("\") Then
                                e.Extract(Common.CompanyDataDir, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                            Else
                                e.Extract(Common.CompanyDataDir, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                            End If
                        Catch ex As Exception
                            System.Windows.MessageBox.Show(ex.Message)
                        End Try
                    Next
                End Using
            Catch ex As Exception
                System.Windows.MessageBox.Show(ex.Message)
            End Try
            ' A failure to delete the cached archive is ignored.
            Try
                If IO.File.Exists(CacheFilePath) Then
                    IO.File.Delete(CacheFilePath)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Shared Function IsInsideFolder(BaseDir As String, EntryName As String) As Boolean
        Dim BaseFull = IO.Path.GetFullPath(If(String.IsNullOrEmpty(BaseDir), IO.Directory.GetCurrentDirectory(), BaseDir))
        ' With the trailing separator, a sibling such as "CompanyData2" cannot pass the prefix
        ' check for "CompanyData".
        BaseFull = BaseFull.TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) + IO.Path.DirectorySeparatorChar
        Dim TargetFull = IO.Path.GetFullPath(IO.Path.Combine(BaseFull, EntryName))
        Return TargetFull.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
