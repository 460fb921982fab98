Imports System.IO
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip
Imports Xunit
Imports SyveNex

Public Class FileLibraryTests
    ''' <summary>
    ''' Each test gets its own GUID-named temp folder, so its files can't mix with another run's.
    ''' Nothing deletes the folder afterwards.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    <Fact>
    Public Sub SendSMSWritesTheRequestFile()
        Dim Folder As String = NewFolder()
        ' The fixed date gives a predictable file name: 2024-02-29 13:45:30 becomes
        ' 20240229134530, followed by the campaign ID 42. Only that prefix is checked; the rest of
        ' the name is not.
        SMSLibrary.SendSMS(42, Folder, New List(Of String) From {"447700900001", "447700900002"}, "Hello", "Vendor", New DateTime(2024, 2, 29, 13, 45, 30))

        Dim Files As String() = Directory.GetFiles(Folder)
        ' Both numbers must go into a single request file, not one file per number.
        Assert.Single(Files)
        Assert.StartsWith("s_IMSUK_20240229134530_42_", Path.GetFileName(Files(0)))
        Dim Document As New XmlDocument()
        Document.Load(Files(0))
        Dim Root As XmlElement = Document.DocumentElement
        Assert.Equal("MessageDetails", Root.Name)
        Assert.Equal("http://www.w3.org/2001/XMLSchema", Root.GetAttribute("xmlns:xsd"))
        ' Each number becomes its own MSISDNDetails element, kept in list order.
        Assert.Equal("447700900001,447700900002", String.Join(",", Root.SelectNodes("MSISDNList/MSISDNDetails/MSISDN").Cast(Of XmlNode).Select(Function(N) N.InnerText)))
        Assert.Equal("Hello", Root.SelectSingleNode("SMSMessage").InnerText)
        Assert.Equal("Vendor", Root.SelectSingleNode("VendorName").InnerText)
        Assert.Equal("42", Root.SelectSingleNode("CampaignID").InnerText)
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("secret")>
    Public Sub InsertIntoZipFileStoresEachFile(ByVal Password As String)
        Dim Folder As String = NewFolder()
        Dim Inputs As New List(Of String)
        For Each Name As String In {"one.txt", "two.txt"}
            File.WriteAllText(Path.Combine(Folder, Name), "text of " & Name)
            Inputs.Add(Path.Combine(Folder, Name))
        Next

        ' The folder is passed with a trailing "/" and the archive name without an extension. The
        ' test then expects out.zip inside that folder.
        Assert.True(ZipLibrary.InsertIntoZipFile(Inputs, Folder & "/", "out", Password))

        Using Archive As New ZipFile(Path.Combine(Folder, "out.zip"))
            ' The theory runs with both "" and "secret". An empty password must leave every entry
            ' unencrypted, which IsCrypted checks per entry.
            If Password <> "" Then Archive.Password = Password
            Assert.Equal(2, Archive.Count)
            For Each Name As String In {"one.txt", "two.txt"}
                ' Entries are looked up by bare file name, so the archive must not store the
                ' source folder path.
                Dim Entry As ZipEntry = Archive.GetEntry(Name)
                Assert.Equal(Password <> "", Entry.IsCrypted)
                Using Reader As New StreamReader(Archive.GetInputStream(Entry))
                    Assert.Equal("text of " & Name, Reader.ReadToEnd())
                End Using
            Next
        End Using
    End Sub
End Class
