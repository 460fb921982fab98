''' <summary>
''' Delegate type for any function taking a FilePath and MonitorID string and returning a Boolean.
''' </summary>
Public Delegate Function ProcessFunction(ByVal FilePath As String, ByVal MonitorID As String) As Boolean
