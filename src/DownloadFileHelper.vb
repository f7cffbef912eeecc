''' <summary>
''' Downloads one URL to a file in Dir named FileName plus Extension, either on the caller's thread
''' or on a thread-pool task, and records the outcome in CurrentStage. CurrentStage starts at Ready,
''' the enum's default. CacheFilePath is computed on each read, so FileName must be set before
''' Start. Run creates the folder and writes the file with WebClient. It sets Finish, or Failed on
''' any exception. When Delete is true, the default, it then removes the file, so the caller keeps
''' only the stage.
''' </summary>
Public Class DownloadFileHelper
    Public Enum Stage
        Ready
        Finish
        Failed
    End Enum

    Private ReadOnly Url, Dir, Extension As String
    ' True: the cached file is removed after the download.
    Public Delete As Boolean = True
    Public FileName As String
    Public CurrentStage As Stage

    Public Sub New(Name As String, Url As String, Dir As String, Extension As String)
        Me.Url = Url
        Me.Dir = Dir
        Me.Extension = Extension
    End Sub

    Public ReadOnly Property CacheFilePath As String
        Get
            Return IO.Path.Combine(Dir, FileName + Extension)
        End Get
    End Property

    ' True: returns when the download has ended.
    Public Sub Start(Wait As Boolean)
        If Wait Then Run() Else Threading.Tasks.Task.Run(AddressOf Run)
    End Sub

    Private Sub Run()
        Try
            IO.Directory.CreateDirectory(Dir)
            Using Client As New Net.WebClient
                Client.DownloadFile(Url, CacheFilePath)
            End Using
            CurrentStage = Stage.Finish
        Catch ex As Exception
            CurrentStage = Stage.Failed
        End Try
        If Delete AndAlso IO.File.Exists(CacheFilePath) Then IO.File.Delete(CacheFilePath)
    End Sub
End Class
