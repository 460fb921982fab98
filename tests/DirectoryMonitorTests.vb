Imports System.IO
Imports System.Threading
Imports Xunit
Imports SyveNex

Public Class DirectoryMonitorTests
    <Fact>
    Public Sub FileInfoNameComparerSortsInLogicalOrder()
        Dim Files As List(Of FileInfo) = {"a10", "a2", "A1", "b"}.Select(Function(Name) New FileInfo(Path.Combine(Path.GetTempPath(), Name))).ToList()
        Files.Sort(New General.FileInfoNameComparer())
        ' Case is ignored (A1 comes before a2) and runs of digits compare as numbers (a2 comes
        ' before a10), unlike a plain ordinal sort.
        Assert.Equal({"A1", "a2", "a10", "b"}, Files.Select(Function(File) File.Name))
    End Sub

    <Fact>
    Public Sub MonitorHandsOnFilesInLogicalOrderUntilStopped()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' Processed files are moved to this sibling folder, outside the watched tree, so they
        ' leave the monitored folders once handled.
        Dim Done As String = Folder & "-done"
        Directory.CreateDirectory(Path.Combine(Folder, "sub"))
        Directory.CreateDirectory(Path.Combine(Folder, "Archive"))
        Directory.CreateDirectory(Done)
        ' Of these files, the .csv is filtered out by the ".txt" extension, the file in sub is
        ' expected to be picked up, and the one in Archive is expected to stay where it is.
        For Each Name As String In {"file10.txt", "file2.txt", "note.csv", Path.Combine("sub", "file1.txt"), Path.Combine("Archive", "file0.txt")}
            File.WriteAllText(Path.Combine(Folder, Name), Name)
        Next

        Dim Received As New List(Of String)
        ' This runs on the monitor's side while the test polls Received, hence the lock. The file
        ' is moved away before True is returned.
        Dim Process As ProcessFunction = Function(FilePath As String, MonitorID As String) As Boolean
                                             SyncLock Received
                                                 Received.Add(MonitorID & ":" & Path.GetFileName(FilePath))
                                             End SyncLock
                                             File.Move(FilePath, Path.Combine(Done, Path.GetFileName(FilePath)))
                                             Return True
                                         End Function
        Dim Monitor As New DirectoryMonitor("Monitor1", New List(Of MonitorDetails) From {New MonitorDetails(Folder, ".txt", True)}, Process)
        Monitor.StartMonitoring()
        Assert.True(Monitor.IsMonitorRunning())
        ' Waits at most 100 × 100 ms, about ten seconds, for the three .txt files.
        For Wait As Integer = 1 To 100
            If Received.Count >= 3 Then Exit For
            Thread.Sleep(100)
        Next
        Monitor.StopMonitoring()
        Assert.False(Monitor.IsMonitorRunning())
        Assert.True(Monitor.FinishEvent.WaitOne(5000))

        File.WriteAllText(Path.Combine(Folder, "file3.txt"), "late")
        Thread.Sleep(5000)
        ' file3.txt, written after the stop and given five seconds, must not appear, and the three
        ' earlier files must have arrived as file1, file2, file10.
        Assert.Equal({"Monitor1:file1.txt", "Monitor1:file2.txt", "Monitor1:file10.txt"}, Received)
        Assert.True(File.Exists(Path.Combine(Folder, "Archive", "file0.txt")))
    End Sub

    <Fact>
    Public Sub MonitorOfOnlyAMissingDirectoryEnds()
        Dim Missing As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' The only watched directory does not exist. The monitor is expected to signal FinishEvent
        ' within ten seconds and then report itself stopped.
        Dim Monitor As New DirectoryMonitor("Monitor2", New List(Of MonitorDetails) From {New MonitorDetails(Missing)}, Function(FilePath As String, MonitorID As String) True)
        Monitor.StartMonitoring()
        Assert.True(Monitor.FinishEvent.WaitOne(10000))
        Assert.False(Monitor.IsMonitorRunning())
    End Sub
End Class
