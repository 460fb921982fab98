Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Xunit
Imports SyveNex

''' <summary>
''' Runs inside a real ASP.NET application domain; each call makes one request, with the given
''' query string and headers, the current HttpContext and runs a job in it.
''' </summary>
Public Class WebHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Supplies the User-Agent and Cookie headers for a request to default.aspx. Response output
    ''' goes into a StringWriter that nothing reads.
    ''' </summary>
    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly UserAgent As String
        Private ReadOnly Cookie As String

        Public Sub New(ByVal Query As String, ByVal UserAgent As String, ByVal Cookie As String)
            MyBase.New("default.aspx", Query, New StringWriter())
            Me.UserAgent = UserAgent
            Me.Cookie = Cookie
        End Sub

        Public Overrides Function GetKnownRequestHeader(ByVal Index As Integer) As String
            ' Cookie may be Nothing, which gives the request no Cookie header. Every other header
            ' comes from the base class.
            If Index = HeaderUserAgent Then Return UserAgent
            If Index = HeaderCookie Then Return Cookie
            Return MyBase.GetKnownRequestHeader(Index)
        End Function
    End Class

    Private Shared Sub BeginRequest(ByVal Query As String, ByVal UserAgent As String, ByVal Cookie As String)
        ' Setting HttpContext.Current is what lets General and Cookies see this request. Each call
        ' replaces the previous context, so one call's request and response cookies don't carry
        ' into the next.
        HttpContext.Current = New HttpContext(New Request(Query, UserAgent, Cookie))
    End Sub

    Public Function UserAgentOf(ByVal UserAgent As String) As String
        BeginRequest("", UserAgent, Nothing)
        Return General.GetUserAgent()
    End Function

    Public Function KeyValue(ByVal Query As String, ByVal Key As String) As String
        BeginRequest(Query, "", Nothing)
        Return General.getKeyValueFromURL(Key)
    End Function

    ''' <summary>
    ''' Reads "lang", sets "theme" and reads it back through a Cookies object for "prefs"; returns
    ''' Exists, both reads, whether the response's cookie expires later than now, and its values.
    ''' </summary>
    Public Function CookieRequest(ByVal CookieHeader As String) As String()
        ' Cookies reads the request's "prefs" cookie and writes changes to the response cookie of
        ' the same name, which is then inspected below.
        BeginRequest("", "", CookieHeader)
        Dim Prefs As New Cookies("prefs")
        Dim Exists As Boolean = Prefs.Exists
        Dim Lang As String = Prefs("lang")
        Prefs("theme") = "light"
        Dim Sent As HttpCookie = HttpContext.Current.Response.Cookies("prefs")
        ' The expiry is compared with a 19-minute margin rather than an exact time, because a
        ' little time passes between setting the cookie and checking it.
        Return {Exists.ToString(), Lang, Prefs("theme"), (Sent.Expires > Now.AddMinutes(19)).ToString(), Sent.Value}
    End Function
End Class

Public Class WebTests
    ''' <summary>
    ''' One ASP.NET application domain is built on first use and shared by every test in the class.
    ''' WebHost calls reach it through a proxy, since the class is a MarshalByRefObject.
    ''' </summary>
    Private Shared ReadOnly Host As New Lazy(Of WebHost)(AddressOf CreateHost)

    ''' <summary>
    ''' The application's folder holds the test's assemblies in bin/ and its config as web.config.
    ''' </summary>
    Private Shared Function CreateHost() As WebHost
        ' CreateApplicationHost loads WebHost from the application's bin folder, so the test's
        ' DLLs must be copied there first. The copied config lets code in that domain read the
        ' same settings and connection strings.
        Dim Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(Folder, "bin"))
        For Each Assembly As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            File.Copy(Assembly, Path.Combine(Folder, "bin", Path.GetFileName(Assembly)))
        Next
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(Folder, "web.config"))
        Return CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", Folder), WebHost)
    End Function

    <Fact>
    Public Sub CookieValuesWithSlidingExpiry()
        ' With a cookie, setting theme replaces dark while keeping lang. Without one, Exists is
        ' False, lang reads as "" and the response holds only theme.
        Assert.Equal({"True", "en", "light", "True", "lang=en&theme=light"}, Host.Value.CookieRequest("prefs=lang=en&theme=dark"))
        Assert.Equal({"False", "", "light", "True", "theme=light"}, Host.Value.CookieRequest(Nothing))
    End Sub

    <Fact>
    Public Sub UserAgentFromTheDatabaseElseSearchTerms()
        ' The first result keeps its mixed case. The others come back upper-cased with spaces
        ' dropped ("Android 10" becomes "ANDROID10"), while hyphens are kept.
        Assert.Equal("Nokia6300", Host.Value.UserAgentOf("Nokia6300/2.0 (05.00) Profile/MIDP-2.0 Configuration/CLDC-1.1"))
        Assert.Equal("ANDROID10", Host.Value.UserAgentOf("Mozilla/5.0 (Linux; Android 10; SM-G973F) AppleWebKit/537.36"))
        Assert.Equal("SONYERICSSONK800I", Host.Value.UserAgentOf("SonyEricssonK800i/R1KG Browser/NetFront/3.3 Profile/MIDP-2.0"))
        Assert.Equal("SAMSUNG-SGH-E250", Host.Value.UserAgentOf("SAMSUNG-SGH-E250/1.0 Profile/MIDP-2.0"))
    End Sub

    <Fact>
    Public Sub FindUAShortBySearchTerm()
        ' FindUAShort takes the string directly, so it runs outside the hosted domain. An
        ' unmatched agent such as Opera falls back to "Mozilla".
        Assert.Equal("NOKIAN95", General.FindUAShort("Mozilla/5.0 (SymbianOS/9.2; Series60/3.1 Nokia N95/11.0.026)"))
        Assert.Equal("iPhone", General.FindUAShort("Mozilla/5.0 (iPhone; CPU iPhone OS 17_0 like Mac OS X)"))
        Assert.Equal("Mozilla", General.FindUAShort("Opera/9.80 (Windows NT 6.1)"))
    End Sub

    <Fact>
    Public Sub KeyValueFromTheQueryString()
        ' The key is matched regardless of case and the value is URL-decoded (%20 becomes a
        ' space). A missing key gives "", not Nothing.
        Assert.Equal("42", Host.Value.KeyValue("page=2&CampaignID=42", "campaignid"))
        Assert.Equal("", Host.Value.KeyValue("page=2", "campaignid"))
        Assert.Equal("Mixed Case", Host.Value.KeyValue("name=Mixed%20Case", "Name"))
    End Sub
End Class
