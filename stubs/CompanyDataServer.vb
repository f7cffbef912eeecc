' Stand-in for the program's web API, for the tests: answers API/CompanyData.ashx?company=NAME with
' a zip of the folder NAME under Root, and 404 for a company that has no folder.
Public Class CompanyDataServer
    Implements IDisposable
    Private ReadOnly Listener As New Net.HttpListener

    Public Sub New(Url As String, Root As String)
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Threading.Tasks.Task.Run(Sub() Answer(Root))
    End Sub

    ' Ends when Dispose closes the listener and GetContext throws.
    Private Sub Answer(Root As String)
        Do
            Dim Context = Listener.GetContext()
            Dim Company = Context.Request.QueryString("company")
            If Context.Request.Url.AbsolutePath.EndsWith("/API/CompanyData.ashx") AndAlso Company <> "" AndAlso
                IO.Directory.Exists(Root & "/" & Company) Then
                Using Zip As New Ionic.Zip.ZipFile
                    Zip.AddDirectory(Root & "/" & Company)
                    Zip.Save(Context.Response.OutputStream)
                End Using
            Else
                Context.Response.StatusCode = 404
            End If
            Context.Response.Close()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
