Imports System.Web

''' <summary>
''' Wraps one named cookie. Values set through this object are also held in TempCookieValues, so
''' reads later in the same request see them before the browser returns the cookie. Reading a key
''' while the request carries the cookie pushes its expiry forward and re-sends it.
''' </summary>
Public Class Cookies

    'Handle Storage of Expiration Interval and Length of Cookie
    Private ExpireInterval As DateInterval = DateInterval.Minute
    Private ExpireLength As Integer = 20

    'Handle Storage of Cookie Name Identifier
    Private CookieName As String = ""

    'Handle Storage of Actual Cookie Object
    Private _MyCookie As HttpCookie = Nothing
    ''' <summary>
    ''' Bound on first use to the incoming cookie if present, otherwise to a new empty one with this
    ''' name. Needs HttpContext.Current.
    ''' </summary>
    Private Property MyCookie() As HttpCookie
        Get
            'Check if Cookie is Nothing
            If _MyCookie Is Nothing Then

                'If Not, Assign It
                If HttpContext.Current.Request.Cookies(CookieName) IsNot Nothing Then
                    _MyCookie = HttpContext.Current.Request.Cookies(CookieName)
                Else
                    _MyCookie = New HttpCookie(CookieName)
                End If
            End If

            'Return the Cookie Object
            Return _MyCookie
        End Get
        Set(ByVal value As HttpCookie)
            _MyCookie = value
        End Set
    End Property

    'Create Temp Cookie Values in Runtime
    Private TempCookieValues As New Dictionary(Of String, String)

    'Handle Passing Name to Cookie Object
    Public Sub New(ByVal Name As String)
        Me.CookieName = Name
    End Sub

    'Handle Passing Expiration Settings to Object
    Public Sub New(ByVal Name As String, ByVal Interval As DateInterval, ByVal Length As Integer)
        ' Length counts in units of Interval, e.g. Minute and 20 sets expiry 20 minutes after each
        ' access, which is also the default.
        Me.ExpireInterval = Interval
        Me.ExpireLength = Length
        Me.CookieName = Name
    End Sub

    'Handle Checking if Cookie is Set Always
    Public ReadOnly Property Exists() As Boolean
        Get
            ' Looks only at the incoming request, so a cookie first set during this request
            ' reports False until the next request.
            Return HttpContext.Current.Request.Cookies(CookieName) IsNot Nothing
        End Get
    End Property

    'Handle Setter/Getter of Cookie Object/Value
    Default Public Property Item(ByVal key As String) As String
        Get
            'Now Check if Cookie Exists or not
            If HttpContext.Current.Request.Cookies(CookieName) Is Nothing Then
                'If Not, Check if User Has Temp Cookie Values
                If TempCookieValues.ContainsKey(key) = True Then
                    'If So, Then Send Temp Cookie Value
                    Return TempCookieValues.Item(key)
                Else
                    'If Not, Then Return Blank Value Always
                    Return ""
                End If
            Else
                'If So, Then Then Increment the Expiration of the Cookie Now
                MyCookie.Expires = DateAdd(ExpireInterval, ExpireLength, Now)
                'Now, Save the Cookie Before Transmission
                HttpContext.Current.Response.Cookies.Set(MyCookie)
                'Now see if the Temp Cookie Values Contain the Key or not
                If TempCookieValues.ContainsKey(key) = True Then
                    'If So, Then Send Temp Cookie Value
                    Return TempCookieValues.Item(key)
                Else
                    'If Not, Then Perform Normal Operations
                    Return MyCookie.Item(key)
                End If
            End If
        End Get
        Set(ByVal value As String)
            'Increment the Expiration of the Cookie Now
            MyCookie.Expires = DateAdd(ExpireInterval, ExpireLength, Now)

            'Set the Temp Cookie Values Now
            If TempCookieValues.ContainsKey(key) = True Then
                ' A value set here overrides the cookie's value for later reads through this
                ' object.
                TempCookieValues.Item(key) = value
            Else
                TempCookieValues.Add(key, value)
            End If

            'Now Assign Cookie Values Here
            Dim TempKey As String
            ' Copies every held value, not just this key, so the cookie carries all values set
            ' through this object.
            For Each TempKey In TempCookieValues.Keys
                If MyCookie.Values.AllKeys.Contains(TempKey) = True Then
                    MyCookie.Item(TempKey) = TempCookieValues.Item(TempKey)
                Else
                    MyCookie.Values.Add(TempKey, TempCookieValues.Item(TempKey))
                End If
            Next

            'Save the Cookie Now in the Framework
            If HttpContext.Current.Response.Cookies.Item(CookieName) Is Nothing Then
                ' Add is used only when no response cookie of this name exists yet, so the
                ' response holds a single entry for this name.
                HttpContext.Current.Response.Cookies.Add(MyCookie)
            Else
                HttpContext.Current.Response.Cookies.Set(MyCookie)
            End If

        End Set
    End Property


End Class
