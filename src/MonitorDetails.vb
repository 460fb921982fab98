''' <summary>
''' Describes one directory to monitor: its path, whether subdirectories count, search patterns
''' built from a comma-separated extension list, and a FileList that starts as Nothing.
''' </summary>
Public Class MonitorDetails
    Public DirectoryPath As String
    Public SearchSubDirectories As Boolean
    Public FileExtensions As List(Of String)
    Public FileList As List(Of System.IO.FileInfo)

    Public Sub New(ByVal DirectoryPath As String, Optional ByVal FileExtensions As String = Nothing, Optional ByVal SearchSubDirectories As Boolean = False)
        Me.DirectoryPath = DirectoryPath
        Me.SearchSubDirectories = SearchSubDirectories
        Me.FileList = Nothing

        Me.FileExtensions = New List(Of String)

        If FileExtensions IsNot Nothing Then
            ' Each item gets a leading "*" unless it has one, so ".txt,.log" gives "*.txt" and
            ' "*.log"; with no list, "*.*" matches every file.
            For Each ext As String In FileExtensions.Split(","c)
                If Not ext.StartsWith("*") Then
                    Me.FileExtensions.Add("*" & ext)
                Else
                    Me.FileExtensions.Add(ext)
                End If
            Next
        Else
            Me.FileExtensions.Add("*.*")
        End If
    End Sub

End Class
