#Region " Imports "

Imports System.Configuration
Imports SyveNex.DatabaseLibrary
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Messaging
Imports System.Web
Imports System.Web.HttpContext
Imports System.Math
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports System.Text
Imports System.IO
Imports System.Collections.Generic
Imports System.Net

#End Region
	
Public Class General

#Region " Configuration Settings "
	Public Shared Function GetConfigurationSetting(ByVal ParamArray Keys As String()) As String
		'' Iterates an array of keys until an associted value is found and returned.
		'' Supports VELLENO legacy big-ender implementation.

		Dim Result As String = Nothing

		If Not Keys Is Nothing Then
			For Each Key As String In Keys
				Result = ConfigurationManager.AppSettings.Item(Key)
				If Not Result Is Nothing Then Exit For
			Next
		End If

		Return Result
	End Function

	Public Shared Function GetConnectionString(ByVal ParamArray Keys As String()) As String
		'' Iterates an array of keys until an associted value is found and returned.
		'' Supports VELLENO legacy big-ender implementation.

		Dim Result As String = Nothing

		If Not Keys Is Nothing Then
			For Each Key As String In Keys
				If Not ConfigurationManager.ConnectionStrings(Key) Is Nothing Then
					Result = ConfigurationManager.ConnectionStrings(Key).ConnectionString
					If Not Result Is Nothing Then Exit For
				End If
			Next
		End If

		Return Result
	End Function




#End Region

#Region " Web Functions "
	Public Shared Function GetLocalIPAddress() As String
		'' Find and return the Local and Client IP addresses
		Dim IPResult As String = Nothing
		Dim Host As System.Net.IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())

		IPResult = Host.AddressList(0).ToString()

		Return IPResult
	End Function

	Public Shared Function HarmoniseProductID(ByVal PID As String) As Object
		' ProductID Harmonisation

		Dim ReturnPID As String = PID
		Try

			If PID.Length <> 8 Then
				Select Case PID.Substring(0, 2)
					Case "12"   '' Case Replaces PIDs beginning "12" with PIDs beginning with "11"
						ReturnPID = "11" & PID.Substring(2, 4)
					Case "21"   '' Case Replaces PIDs beginning "21" with PIDs beginning with "26"
						ReturnPID = "26" & PID.Substring(2, 4)
				End Select

			End If
		Catch ex As Exception
			ReturnPID = PID
		End Try

		HarmoniseProductID = ReturnPID
	End Function


#Region "Base64 Encode/Decode"

	Public Shared Function Base64Decode(ByVal EncodedString As String) As String
		Dim decodedString As String = Nothing
		Try
			decodedString = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(EncodedString))
		Catch ex As ArgumentNullException
			decodedString = Nothing
		Catch ex As FormatException
			decodedString = Nothing
		Catch ex As System.Text.DecoderFallbackException
			decodedString = Nothing
		End Try
		Return decodedString
	End Function

	Public Shared Function Base64Encode(ByVal UnEncodedString As String) As String
		Dim encodedString As String = Nothing
		Try
			encodedString = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(UnEncodedString))
		Catch ex As ArgumentNullException
			encodedString = Nothing
		Catch ex As System.Text.EncoderFallbackException
			encodedString = Nothing
		End Try
		Return encodedString
	End Function

#End Region


	Public Shared Function EncryptMSISDN(ByVal MSISDN As String) As String

		Randomize()
		Dim MSISDNAsc As Integer
		Dim MSISDNEncrypted As String = ""
		Dim Answer As Integer
		Dim EncryptMX As Integer
		Dim MX As Integer
		Dim CharacterIndex As Integer
		Dim FirstCharacterAsc As Integer
		Dim MSISDNResult As String

		FirstCharacterAsc = 30 + Rnd() * 3 Mod 10
		MX = 1 + Rnd() * 7 Mod 10
		MSISDNResult = ""

        For CharacterIndex = 1 To Len(MSISDN) Step 1
            If CharacterIndex = MX Then
                MSISDNResult = MSISDNResult + Chr(FirstCharacterAsc + 35)
            End If


            MSISDNAsc = Asc(Mid(MSISDN, CharacterIndex, 1))
            Answer = MSISDNAsc + FirstCharacterAsc

            MSISDNResult = MSISDNResult + Chr(Answer - 1)
        Next


        MSISDNResult = Chr(MX + 65) + MSISDNResult

        EncryptMX = 0

        For CharacterIndex = 1 To Len(MSISDNResult) Step 1
            EncryptMX = EncryptMX + Asc(Mid(MSISDNResult, CharacterIndex, 1))
        Next

        EncryptMX = EncryptMX * 3

        For CharacterIndex = 1 To Len(EncryptMX) Step 1
            MSISDNEncrypted = MSISDNEncrypted + Chr(CInt(Mid(EncryptMX.ToString, CharacterIndex, 1)) + 65)
        Next

        EncryptMSISDN = MSISDNResult + MSISDNEncrypted

    End Function

	Public Shared Function DecryptMX(ByVal mx As String) As String
		Dim strMXOriginal As String
		Dim intMXCalc As Integer
		Dim strResult As String = ""
		Dim j As Integer
		Dim MSISDN As String
		Dim i As Integer
		Dim Answer As Integer
		Dim intMXPos As Integer
		Dim MSISDNFirstCharacter As Integer

		Try
			If mx.Length = 0 Then
				Return "0"
			End If

			strMXOriginal = Mid(mx, Len(mx) - 3, 4)
			intMXPos = Asc(Left(mx, 1)) - 65 + 1
			MSISDNFirstCharacter = Asc(Mid(mx, intMXPos, 1)) - 35
			MSISDN = ""

			For j = 1 To Len(mx) - 4
				intMXCalc = intMXCalc + Asc(Mid(mx, j, 1))
			Next

			intMXCalc = intMXCalc * 3

			For j = 1 To Len(intMXCalc)
				strResult = strResult + Chr(CInt(Mid(intMXCalc.ToString, j, 1)) + 65)
			Next

			If strMXOriginal = strResult Then
				For j = 2 To Len(mx) - 4
					If Not j = intMXPos Then
						i = Asc(Mid(mx, j, 1))
						Answer = i - MSISDNFirstCharacter
						MSISDN = MSISDN & Chr(Answer + 1)
					End If
				Next

				Return MSISDN
			Else
				Return "0"
			End If
		Catch ex As Exception
			Return "0"
		End Try
	End Function

#End Region

#Region " User Agent Functions "

	Public Shared Function GetUserAgent() As String
		'' Shortening of UA String

		Dim UAFull As String = If(HttpContext.Current.Request.ServerVariables("http_user_agent"), "")
		Dim DBUA As String = ""
		Dim oSProc As StoredProc
		Dim dtRes As DataTable

		'' First check if it is in the database, and if so, use DB value
		oSProc = CreateStoredProcedure("dbo.DSiteHandsetAttributesUAFULL", ConfigurationManager.ConnectionStrings("BelreraDB1").ConnectionString, 30)
		oSProc.AddParameter("UAFull", UAFull, False, False, ParameterDirection.Input)
		dtRes = oSProc.GetDataTable(0)

		If dtRes.Rows.Count > 0 Then
			If Not dtRes.Rows(0).Item("UAShort") Is DBNull.Value Then
				If dtRes.Rows(0).Item("UAShort").ToString.ToUpper <> "MOZILLA" Then
					DBUA = dtRes.Rows(0).Item("UAShort").ToString
				Else
					DBUA = FindUAShort(UAFull)
					'' There has also been a case where before defaulting to mozilla, we should check for iPhone
				End If
			Else
				DBUA = FindUAShort(UAFull)
			End If
		Else
			DBUA = FindUAShort(UAFull)
		End If

		Return DBUA
	End Function

	Public Shared Function FindUAShort(ByVal FullUA As String) As String
		Dim ShortUA As String = ""
		Dim SearchTerm As String
		Dim MatchSearchTerm As String = ""
		Dim ptn_RegEx As Match
		Dim UASearchTerms As String

		FullUA = FullUA.ToUpper

		UASearchTerms = ConfigurationManager.AppSettings("UA_SEARCH_TERM_LIST")

		MatchSearchTerm = ""

		For Each SearchTerm In UASearchTerms.Split(",")
			If FullUA.IndexOf(SearchTerm) > -1 Then
				MatchSearchTerm = SearchTerm
				Exit For
			End If
		Next

		If MatchSearchTerm = "" Then
			'' to stop blanks being used as a search term
			ShortUA = "Mozilla"
		ElseIf MatchSearchTerm = "IPHONE" Then
			ShortUA = "iPhone"
		Else
			FullUA = FullUA & "/"
			FullUA = FullUA.Substring(FullUA.IndexOf(MatchSearchTerm), FullUA.Length - FullUA.IndexOf(MatchSearchTerm))
			ptn_RegEx = Regex.Match(FullUA, "[\;\:\/\(\)\[\]\\]")
			ShortUA = FullUA.Substring(0, FullUA.IndexOf(ptn_RegEx.Value))
		End If

		ShortUA = ShortUA.Trim(".", ",")
		ShortUA = ShortUA.Replace(" ", "")
		Return ShortUA
	End Function

	Public Shared Function getKeyValueFromURL(ByVal Key As String) As String
		Dim i As Integer = 0
		Dim V As String()
		Dim RetrieveValue As String = ""

		Dim strQueryString As String = HttpContext.Current.Request.Url.AbsoluteUri
		strQueryString = strQueryString.Substring(strQueryString.LastIndexOf("?") + 1)
		Key = Key.ToUpper()

		V = strQueryString.Split(New [Char]() {"&"c})

		For i = 0 To V.Length - 1
			If V(i).IndexOf("=") > -1 AndAlso V(i).ToUpper.Substring(0, V(i).ToUpper.IndexOf("=")) = Key Then
				RetrieveValue = HttpUtility.UrlDecode(V(i).Substring(V(i).IndexOf("=") + 1))
			End If
		Next

		Return RetrieveValue
	End Function

#End Region

#Region "IP Address Access List"

	''' <summary>
	''' Checks that the specified IP address has access to system A/B/C. Operates in conjunction
	''' with Membership/IPAccessList stored in database/SharedVariables
	''' <example>
	''' CheckIPAccess("127.0.0.1", IPAccessTypes.InAppBilling, False, ConfigurationManager.ConnectionStrings("SHAREDVARIABLES").ConnectionString)
	''' </example>
	''' </summary>
	''' <param name="IPAddress">Ipaddress to check access for</param>
	''' <param name="IPAccessTypeID">ID used to check access list: 1 - InAppBilling</param>
	''' <param name="DefaultValue">Value returned if the access list cannot be read or has no entry</param>
	''' <param name="ConnectionString">Sharedvariables connection string</param>
	''' <returns>Boolean True if has access, False if not</returns>
	''' <remarks></remarks>
	Public Shared Function CheckIPAccess(ByVal IPAddress As String, ByVal IPAccessTypeID As IPAccessTypes, _
										 ByVal DefaultValue As Boolean, ByVal ConnectionString As String) As Boolean
		Try
			Dim oSProc As StoredProc
			oSProc = CreateStoredProcedure("IPAccessList_CheckIP", ConnectionString, 30)
			oSProc.AddParameter("IPAddress", IPAddress, False, False, ParameterDirection.Input)
			oSProc.AddParameter("IPAccessTypeID", CInt(IPAccessTypeID), ParameterDirection.Input)
			Dim dt As DataTable = oSProc.GetDataTable(0)
			If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return DefaultValue
			Return CBool(dt.Rows(0)("Allowed"))
		Catch
			Return DefaultValue
		End Try
	End Function

	''' <summary>
	''' Types of IP Access can be defined here
	''' </summary>
	''' <remarks></remarks>
	Public Enum IPAccessTypes
		InAppBilling = 1
	End Enum

#End Region

#Region "VAT Functions"

	''' <summary>
	''' Find a VAT Rate relative to the input date. If rate cannot be retrieved, or does not exist for the date, find rate from CurrentVAT Config setting.
	''' </summary>
	''' <param name="VATDate">Date to use to seek VAT Rate from database</param>
	''' <returns>Decimal VAT Rate (if exists, else use default)</returns>
	''' <remarks></remarks>

	Public Shared Function GetVATRate(ByVal VATDate As Date) As Decimal
		Dim Result As DataSet
		Dim oSProc As StoredProc
		Dim VATRate As Decimal

		oSProc = CreateStoredProcedure("VAT_GetRate", ConfigurationManager.ConnectionStrings("BELRERADB1").ConnectionString, 30)
		oSProc.AddParameter("Date", VATDate, ParameterDirection.Input)

		Result = oSProc.GetDataSet

		If Not Result Is Nothing AndAlso Result.Tables.Count > 0 AndAlso Result.Tables(0).Rows.Count > 0 Then
			Try
				VATRate = CDec(Result.Tables(0).Rows(0).Item(0))
			Catch
				VATRate = CDec(ConfigurationManager.AppSettings("CurrentVAT"))
			End Try
		Else
			Return CDec(ConfigurationManager.AppSettings("CurrentVAT"))
		End If

		Return VATRate

	End Function

#End Region

#Region "File Comparer"
	''' <summary>
	''' Compare two file infos via an overview of the Name property with a 
	''' Sort Logical function
	''' <example>
	''' FileInfo.Sort(New FileInfoNameComparer())
	''' </example>
	''' </summary>
	Public Class FileInfoNameComparer
		Implements IComparer(Of FileInfo)

		Public Function Compare(ByVal LeftFile As FileInfo, ByVal RightFile As FileInfo) As Integer Implements System.Collections.Generic.IComparer(Of System.IO.FileInfo).Compare
			Return StrLogicalComparer(LeftFile.Name, RightFile.Name)
		End Function

		Public Declare Unicode Function StrLogicalComparer Lib "shlwapi.dll" Alias "StrCmpLogicalW" _
		(ByVal str1 As String, ByVal str2 As String) As Integer
	End Class
#End Region


#Region "Dictionary Types"
	''' <summary>
	''' Inherits from Generic Dictionary, adding a new ToString function which can take a splitter for each
	''' dictionary element, as well as custom delimeters and associators
	''' <example>
	''' Dim DelimArray As New SyveNex.General.DelimitedDictionary(Of String, String)
	''' DelimArray.Add("key1", "value1")
	''' DelimArray.Add("key2", "value2")
	''' DelimArray.ToString("=", vbTab)
	''' </example>
	''' </summary>
	Public Class DelimitedDictionary(Of K, V)
		Inherits Generic.Dictionary(Of K, V)

		Sub New()
			MyBase.New()
		End Sub

		Sub New(ByVal dictionary As Generic.IDictionary(Of K, V))
			MyBase.New(dictionary)
		End Sub

		''' <summary>
		''' Output entire dictionary to string with custome delimeters and associators
		''' </summary>
		''' <param name="Associator">Join for each key/value; default: "="</param>
		''' <param name="Delimeter">Delimeter for each element; default: vbTab</param>
		''' <returns>Dictionary values as a delimited string: key1=value1;key2=value2;</returns>
		''' <remarks></remarks>
		Public Overloads Function ToString(ByVal Associator As String, ByVal Delimeter As String) As String
			Dim ResultString As String = Nothing
			Dim stringBuilder As New StringBuilder

			For Each Entry In Me
				stringBuilder.Append((Entry.Key.ToString & Associator & Entry.Value.ToString & Delimeter))
			Next

			' Remove final Delimeter
			If stringBuilder.Length >= Delimeter.Length Then stringBuilder.Remove(stringBuilder.Length - Delimeter.Length, Delimeter.Length)

			' Pack up the string
			ResultString = stringBuilder.ToString

			Return ResultString
		End Function

	End Class

	''' <summary>
	''' Inherits from Generic Sorted Dictionary, adding a new ToString function which can take a splitter for each
	''' dictionary element, as well as custom delimeters and associators
	''' <example>
	''' Dim DelimArray As New SyveNex.General.SortedDelimitedDictionary(Of String, String)
	''' DelimArray.Add("key1", "value1")
	''' DelimArray.Add("key2", "value2")
	''' DelimArray.ToString("=", vbTab)
	''' </example>
	''' </summary>
	Public Class SortedDelimitedDictionary(Of K, V)
		Inherits Generic.SortedDictionary(Of K, V)

		Sub New()
			MyBase.New()
		End Sub

		Sub New(ByVal dictionary As Generic.IDictionary(Of K, V))
			MyBase.New(dictionary)
		End Sub

		''' <summary>
		''' Output entire dictionary to string with custome delimeters and associators
		''' </summary>
		''' <param name="Associator">Join for each key/value; default: "="</param>
		''' <param name="Delimeter">Delimeter for each element; default: vbTab</param>
		''' <returns>Dictionary values as a delimited string: key1=value1;key2=value2;</returns>
		''' <remarks></remarks>
		Public Overloads Function ToString(ByVal Associator As String, ByVal Delimeter As String) As String
			Dim ResultString As String = Nothing
			Dim stringBuilder As New StringBuilder

			For Each Entry In Me
				stringBuilder.Append((Entry.Key.ToString & Associator & Entry.Value.ToString & Delimeter))
			Next

			' Remove final Delimeter
			If stringBuilder.Length >= Delimeter.Length Then stringBuilder.Remove(stringBuilder.Length - Delimeter.Length, Delimeter.Length)

			' Pack up the string
			ResultString = stringBuilder.ToString

			Return ResultString
		End Function

	End Class
#End Region


End Class
