Imports System.IO
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip


Public Class ZipLibrary

    'Define the Add Stream Process Function to Call
    Public Shared Function InsertIntoZipFile(ByVal InputFiles As List(Of String), ByVal OutputFolder As String, ByVal ZipName As String, Optional ByVal Password As String = "") As Boolean

        ' OutputFolder is joined directly to ZipName, so it must end with a separator. An existing
        ' archive of the same name is overwritten.
        Dim OutputStream As FileStream = File.Create(OutputFolder & ZipName & ".zip")

        'Create the Zip Output Stream
        Dim TempOutput As New ZipOutputStream(OutputStream)

        'Insert Details to Zip File
        Try
            ' Level 3 on the 0 to 9 scale favours speed over ratio.
            TempOutput.SetLevel(3)

            'define the password if available
            If Password <> "" Then
                'Add a Certain Password Here
                TempOutput.Password = Password
            End If

            'Loop through the List now
            For Each Value As String In InputFiles
                'Store the Values Now
                Dim fi As FileInfo = New FileInfo(Value)
                Dim strEntryName As String = fi.Name
                ' Only the file name is kept, so folder structure is not stored in the archive.
                strEntryName = ZipEntry.CleanName(strEntryName)

                Dim newEntry As ZipEntry = New ZipEntry(strEntryName)
                newEntry.DateTime = fi.LastWriteTime
                newEntry.Size = fi.Length
                TempOutput.PutNextEntry(newEntry)

                Dim buffer As Byte() = New Byte(4096 - 1) {}
                Using streamReader As FileStream = File.OpenRead(Value)
                    StreamUtils.Copy(streamReader, TempOutput, buffer)
                End Using

                TempOutput.CloseEntry()

            Next

            ' With IsStreamOwner True, closing the zip stream also closes OutputStream; the
            ' following Close is a harmless repeat.
            TempOutput.IsStreamOwner = True
            TempOutput.Close()

            'Return the Value
            OutputStream.Close()
            Return True

        Catch Ex As Exception
            'Close the OutputStream
            OutputStream.Close()

            'Throw the Exception here
            Throw Ex
        End Try

    End Function

End Class
