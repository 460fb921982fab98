' Polls one or more directories on a background thread and hands each file it finds, one at a
' time, to the Process delegate along with the thread ID. StartMonitoring gives each
' MonitorDetails entry an empty file list and starts the thread. MonitorDirectory then cycles
' through the entries. It rescans an entry's directory only when that entry's list is empty, and
' otherwise processes and removes the list's first file. StopMonitoring clears IsRunning, wakes
' the thread through ResetEvent, joins it and drops the lists. When scanning recursively,
' subdirectories named in the excludeDirectories setting are skipped.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Threading

Public Class DirectoryMonitor

    ''' <summary>
    ''' Called synchronously on the monitor thread with a file's full path and ThreadID.
    ''' </summary>
    Public Process As ProcessFunction
    ''' <summary>
    ''' Used as the worker thread's name and passed to every Process call.
    ''' </summary>
    Protected ThreadID As String
    ''' <summary>
    ''' Shared with the monitor thread, which removes entries whose directory is not found.
    ''' </summary>
    Public Details As List(Of MonitorDetails)
    ''' <summary>
    ''' Set by StartMonitoring and cleared by StopMonitoring; the thread also clears it when its
    ''' loop ends on its own.
    ''' </summary>
    Protected IsRunning As Boolean = False
    Private ProcessThread As Thread
    ''' <summary>
    ''' The thread waits on this between passes; setting it cuts the wait short.
    ''' </summary>
    Protected ResetEvent As AutoResetEvent
    Protected EndEvent As AutoResetEvent
    ''' <summary>
    ''' Lowercased names split on commas with no trimming, so a space after a comma becomes part of
    ''' the next name. This stays Nothing when the setting is absent.
    ''' </summary>
    Protected ExcludeDirectories As List(Of String)

    ''' <summary>
    ''' Can turn False without StopMonitoring, for example once every entry has been removed from
    ''' Details.
    ''' </summary>
    Public Function IsMonitorRunning() As Boolean
        Return IsRunning
    End Function

    ''' <summary>
    ''' Signalled once when the monitor thread leaves its loop; being auto-reset, a single wait
    ''' consumes it.
    ''' </summary>
    Public ReadOnly Property FinishEvent() As AutoResetEvent
        Get
            Return EndEvent
        End Get
    End Property

    ''' <summary>
    ''' Both events start unsignalled, so the first wait lasts its full timeout.
    ''' </summary>
    Public Sub New(ByVal ThreadID As String, ByVal Details As List(Of MonitorDetails), ByVal Process As ProcessFunction)
        Me.ThreadID = ThreadID
        Me.Details = Details
        Me.Process = Process
        Me.ResetEvent = New AutoResetEvent(False)
        Me.EndEvent = New AutoResetEvent(False)

        Dim ExcludeDirs As String = General.GetConfigurationSetting("excludeDirectories")

        If ExcludeDirs IsNot Nothing Then
            ExcludeDirs = ExcludeDirs.ToLower
            ExcludeDirectories = New List(Of String)
            ExcludeDirectories.AddRange(ExcludeDirs.Split(","c))
        End If
    End Sub

    ''' <summary>
    ''' Lists are created before the thread starts because MonitorDirectory reads FileList.Count
    ''' with no Nothing check. A second call while running only fills in missing lists.
    ''' </summary>
    Public Sub StartMonitoring()
        For Each Detail As MonitorDetails In Details
            If Detail.FileList Is Nothing Then Detail.FileList = New List(Of FileInfo)
        Next

        If Not IsRunning Then
            IsRunning = True
            ProcessThread = New Thread(AddressOf MonitorDirectory)
            ProcessThread.Name = Me.ThreadID
            ProcessThread.IsBackground = True
            ProcessThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Join blocks until the current pass ends, which can include a long Process call or the
    ''' 30-second IO pause. The lists are set to Nothing only after the thread is done, so
    ''' StartMonitoring recreates them.
    ''' </summary>
    Public Sub StopMonitoring()
        If Me.IsRunning Then
            Me.IsRunning = False
            Me.ResetEvent.Set()
            ' The thread ends after the pass it is in, and sets FinishEvent.
            Me.ProcessThread.Join()
            ProcessThread = Nothing
        End If

        For Each Detail As MonitorDetails In Details
            If Detail.FileList IsNot Nothing Then
                Detail.FileList.Clear()
                Detail.FileList = Nothing
            End If
        Next
    End Sub

    Private Sub MonitorDirectory()
        Dim DetailIndex As Integer = 0
        Dim CurrentDir As DirectoryInfo
        Dim CurrentDetail As MonitorDetails = Nothing
        Dim ts As TimeSpan = TimeSpan.FromSeconds(4)

        ' The loop also ends once every entry has been removed.
        Do While Me.IsRunning AndAlso Me.Details.Count > 0
            ' DetailIndex is always in range here because it wraps to 0 at the end of each pass.
            CurrentDetail = Me.Details.Item(DetailIndex)

            ' Rescanning only an emptied list means files found earlier are all processed first,
            ' and anything new waits until that batch drains.
            If CurrentDetail.FileList.Count = 0 Then
                Try
                    CurrentDir = New DirectoryInfo(CurrentDetail.DirectoryPath)

                    'get files in the top directory
                    Try
                        ' Only a missing directory is handled here; every other failure falls to
                        ' the outer catches, which keep the entry and retry it on a later pass.
                        GetFilesInDirectory(CurrentDir, CurrentDetail)
                    Catch ex As DirectoryNotFoundException
                        Dim Err As New LogWriter.ErrorDetails
                        Err.Type = LogWriter.ErrorType.Error
                        Err.Summary = "Monitored directory wasn't found"
                        Err.Description = "The directory to be monitored could not be found: """ & CurrentDetail.DirectoryPath & """"
                        Err.StackTrace = ex.Message & ex.StackTrace
                        Err.ComponentName = "Directory Monitor"
                        LogWriter.LogEvent(Err, False, True, Nothing)
                        'remove it from the list
                        Me.Details.RemoveAt(DetailIndex)
                        ' Stepping back makes the increment below land on the entry that shifted
                        ' into the removed slot. For example, removing index 2 of 4 gives 1, then
                        ' 2, which is the former index 3.
                        DetailIndex -= 1
                    End Try

                    CurrentDir = Nothing
                Catch ex As ArgumentNullException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "No directory to monitor"
                    Err.Description = "No directory path was provided to be monitored"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                Catch ex As ArgumentException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "Invalid directory to monitor"
                    Err.Description = "An invalid directory path was provided to be monitored: """ & CurrentDetail.DirectoryPath & """"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                Catch ex As PathTooLongException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "The directory path was too long"
                    Err.Description = "The directory path provided was too long: """ & CurrentDetail.DirectoryPath & """"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                Catch ex As UnauthorizedAccessException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "No permissions to access monitor directory"
                    Err.Description = "Permission denied to access monitor directory """ & CurrentDetail.DirectoryPath & """"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                Catch ex As IO.IOException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "General IO Exception"
                    Err.Description = ex.Message
                    Err.StackTrace = ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)

                    'wait 30 seconds before continuing - let the IO have some time to recover
                    Dim Ev As New LogWriter.EventDetails
                    Ev.Type = LogWriter.EventType.Info
                    Ev.Summary = "Pausing Thread"
                    Ev.Description = "Pausing thread for 30 seconds to allow IO some time to recover"
                    Ev.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Ev, False, True, Nothing)
                    ' The whole monitor thread pauses, and StopMonitoring waits through this pause
                    ' as well.
                    Thread.Sleep(30000)
                End Try
            End If

            'if after all that theres still no files in our list then there are no files in our directory so move on
            If CurrentDetail.FileList.Count > 0 Then
                'call our process and remove the file from the list
                Me.Process.Invoke(CurrentDetail.FileList(0).FullName, Me.ThreadID)
                ' An exception from Process is not caught here and escapes the thread procedure.
                CurrentDetail.FileList.RemoveAt(0)
            End If

            'check to see if we should process a file immediately or wait for 4 seconds
            If CurrentDetail.FileList.Count > 0 Then
                ' With 3 files left, the next entry's turn comes after 100 ms; once this list is
                ' empty, the wait is 4 seconds.
                ts = TimeSpan.FromMilliseconds(100)
            Else
                ts = TimeSpan.FromSeconds(4)
            End If

            'move on to the next set of monitor details
            CurrentDetail = Nothing
            DetailIndex += 1

            ' After a removal, Count may be 0. The index then resets to 0 and the loop condition
            ' ends the thread.
            If DetailIndex >= Me.Details.Count Then DetailIndex = 0

            'and wait until the next pass
            Me.ResetEvent.WaitOne(ts, False)
        Loop

        ' Needed when the loop ended because Details became empty, so IsMonitorRunning reports it.
        Me.IsRunning = False
        Me.EndEvent.Set()
    End Sub

    ''' <summary>
    ''' Recurses depth first, adding files from all subdirectories before this directory's own
    ''' files. Exceptions from this directory itself propagate to MonitorDirectory.
    ''' </summary>
    Private Sub GetFilesInDirectory(ByVal Directory As DirectoryInfo, ByRef CurrentDetail As MonitorDetails)
        Dim Files() As System.IO.FileInfo = Nothing
        If CurrentDetail.SearchSubDirectories Then
            'get directories
            Dim SubDirs() As System.IO.DirectoryInfo
            SubDirs = Directory.GetDirectories
            For Each SubDir As DirectoryInfo In SubDirs
                Try
                    'make sure that the current directory doesn't need to be excluded
                    If ExcludeDirectories Is Nothing OrElse Not ExcludeDirectories.Contains(SubDir.Name.ToLower) Then
                        'get files in this directory
                        GetFilesInDirectory(SubDir, CurrentDetail)
                    End If
                Catch ex As DirectoryNotFoundException
                    ' Failures are handled per subdirectory, so one unreadable folder does not
                    ' stop its siblings from being scanned.
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "Monitored directory wasn't found"
                    Err.Description = "The directory to be monitored could not be found: """ & SubDir.FullName & """"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                Catch ex As UnauthorizedAccessException
                    Dim Err As New LogWriter.ErrorDetails
                    Err.Type = LogWriter.ErrorType.Error
                    Err.Summary = "No permissions to access monitor directory"
                    Err.Description = "Permission denied to access monitor directory """ & SubDir.FullName & """"
                    Err.StackTrace = ex.Message & ex.StackTrace
                    Err.ComponentName = "Directory Monitor"
                    LogWriter.LogEvent(Err, False, True, Nothing)
                End Try
            Next

        End If

        Files = Nothing

        For Each Extension As String In CurrentDetail.FileExtensions
            'get files in the root directory
            Files = Directory.GetFiles(Extension)
            CurrentDetail.FileList.AddRange(Files)
            ' The whole list is re-sorted after each addition, so the final order spans all
            ' scanned directories.
            CurrentDetail.FileList.Sort(New General.FileInfoNameComparer)
            Files = Nothing
        Next
    End Sub

End Class
