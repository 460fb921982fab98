Imports Xunit
Imports SyveNex

Public Class GeneralTests
    <Fact>
    Public Sub SettingsTakeTheFirstKeyFound()
        ' Keys are tried in order and the first one present wins. NoSuchKey is absent, so
        ' CurrentVAT's 17.5 comes back, and with no key present the result is Nothing.
        Assert.Equal("17.5", General.GetConfigurationSetting("NoSuchKey", "CurrentVAT"))
        Assert.Null(General.GetConfigurationSetting("NoSuchKey"))
        Assert.Contains("Initial Catalog=Systems", General.GetConnectionString("NoSuchName", "Systems"))
        Assert.Null(General.GetConnectionString("NoSuchName"))
    End Sub

    <Fact>
    Public Sub LocalIPAddressParses()
        ' Only the form is checked: the result must parse as an IPv4 or IPv6 address.
        Assert.True(Net.IPAddress.TryParse(General.GetLocalIPAddress(), Nothing))
    End Sub

    <Fact>
    Public Sub HarmoniseProductID()
        ' For six-character IDs only the second digit changes: 123456 becomes 113456 and 213456
        ' becomes 263456. The eight- and two-character IDs come back unchanged.
        Assert.Equal("113456", General.HarmoniseProductID("123456"))
        Assert.Equal("263456", General.HarmoniseProductID("213456"))
        Assert.Equal("12345678", General.HarmoniseProductID("12345678"))
        Assert.Equal("12", General.HarmoniseProductID("12"))
    End Sub

    <Fact>
    Public Sub Base64RoundTripAndBadInput()
        Assert.Equal("aGVsbG8=", General.Base64Encode("hello"))
        Assert.Equal("hello", General.Base64Decode("aGVsbG8="))
        ' Invalid Base64 gives Nothing instead of an exception. The "café" round trip shows
        ' non-ASCII characters survive the text encoding used.
        Assert.Null(General.Base64Decode("not base64!"))
        Assert.Equal("café", General.Base64Decode(General.Base64Encode("café")))
    End Sub

    <Fact>
    Public Sub MSISDNReadsBackAndTamperingGivesZero()
        Dim Obscured As String = General.EncryptMSISDN("447700900123")
        Assert.NotEqual("447700900123", Obscured)
        Assert.Equal("447700900123", General.DecryptMX(Obscured))
        ' Raising the sixth character by one code point must be detected, giving "0" rather than
        ' altered digits. Empty input gives "0" too.
        Dim Tampered As String = Obscured.Substring(0, 5) & ChrW(AscW(Obscured(5)) + 1) & Obscured.Substring(6)
        Assert.Equal("0", General.DecryptMX(Tampered))
        Assert.Equal("0", General.DecryptMX(""))
    End Sub

    <Fact>
    Public Sub CheckIPAccessAgainstTheList()
        Dim Systems As String = General.GetConnectionString("Systems")
        ' The expected answers depend on entries for these documentation-range addresses in the
        ' Systems database's list.
        Assert.True(General.CheckIPAccess("192.0.2.10", General.IPAccessTypes.InAppBilling, False, Systems))
        Assert.False(General.CheckIPAccess("192.0.2.20", General.IPAccessTypes.InAppBilling, True, Systems))
        Assert.True(General.CheckIPAccess("192.0.2.30", General.IPAccessTypes.InAppBilling, True, Systems))
        ' Nothing listens on port 1, so the list can't be read.
        Assert.True(General.CheckIPAccess("192.0.2.10", General.IPAccessTypes.InAppBilling, True, "Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=2"))
        Assert.False(General.CheckIPAccess("192.0.2.10", General.IPAccessTypes.InAppBilling, False, "Data Source=127.0.0.1,1;User ID=sa;Password=x;Connect Timeout=2"))
    End Sub

    <Fact>
    Public Sub VATRateForADateElseCurrentVAT()
        ' The 2009 and 2012 dates each fall in a listed rate period. The 2000 date falls in none,
        ' so the rate falls back to CurrentVAT's 17.5.
        Assert.Equal(15D, General.GetVATRate(New DateTime(2009, 6, 1)))
        Assert.Equal(20D, General.GetVATRate(New DateTime(2012, 1, 1)))
        Assert.Equal(17.5D, General.GetVATRate(New DateTime(2000, 1, 1)))
    End Sub

    <Fact>
    Public Sub DelimitedDictionariesAsOneString()
        Dim Plain As New General.DelimitedDictionary(Of String, Integer)
        Plain.Add("b", 2)
        Plain.Add("a", 1)
        ' DelimitedDictionary keeps insertion order (b before a) and puts no delimiter after the
        ' last pair. The sorted copy orders by key, and an empty dictionary gives "".
        Assert.Equal("b=2;a=1", Plain.ToString("=", ";"))
        Dim Sorted As New General.SortedDelimitedDictionary(Of String, Integer)(Plain)
        Assert.Equal("a:1" & vbTab & "b:2", Sorted.ToString(":", vbTab))
        Assert.Equal("", New General.DelimitedDictionary(Of String, String)().ToString("=", ";"))
    End Sub
End Class
