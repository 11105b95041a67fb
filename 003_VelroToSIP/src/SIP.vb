Imports System.Text.RegularExpressions

   ''' <summary>Class that parses SIP URIs (RFC 3261)</summary>
   ''' <remarks>This class should be registered with URI framework using .RegisterSipStyleUriParser method</remarks>
Public Class SIPStyleUriParser
	Inherits GenericUriParser

       ''' <summary>A simple class for the Dictionary to compare keys in the case-insensitive manner</summary>
	Private Class KeyComparer
		Implements IEqualityComparer(Of String)

		Public Sub New()
		End Sub

           ''' <summary>Compares two strings after unescaping</summary>
		Public Overloads Function Equals(ByVal x As String, ByVal y As String) As Boolean Implements IEqualityComparer(Of String).Equals
			' Names match after unescaping and ignoring case, so "Transport" and "transport"
			' are one key.
			Return Uri.UnescapeDataString(x).Equals(Uri.UnescapeDataString(y), StringComparison.InvariantCultureIgnoreCase)
		End Function

           ''' <summary>Returns a hash code for a given string</summary>
		Public Overloads Function GetHashCode(ByVal obj As String) As Integer Implements IEqualityComparer(Of String).GetHashCode
			Dim strObj As String = obj
			' Hashing the unescaped name with the comparison Equals uses makes names that differ
			' only in case or escaping hash alike, as Equals requires.
			Return StringComparer.InvariantCultureIgnoreCase.GetHashCode(Uri.UnescapeDataString(strObj))
		End Function
	End Class

       ''' <summary>
       ''' Named groups are numbered by position (Scheme 1, User1 2, User2 3, Host 4, Port 5).
       ''' GetComponents reads them by number, so adding or reordering groups shifts
       ''' every lookup.
       ''' </summary>
       Private Shared URIpattern As Regex = New Regex("(?<Scheme>\w+)\:(?:(?<User1>[\w-\+\.%\*]+)\:)?(?:(?<User2>[\w-\+\.%\*]+)@)?(?<Host>[\w-\+\.]+)(?:\:(?<Port>[\d]+))?")
       ''' <summary>
       ''' Numbered Scheme 1, Host 2, Port 3, and used only for addresses without "@".
       ''' </summary>
       Private Shared URIpatternI As Regex = New Regex("(?<Scheme>\w+)\:(?<Host>[\w-\+\.]+)(?:\:(?<Port>[\d]+))?")
       ''' <summary>
       ''' Only name=value pairs match, so a valueless parameter such as ";lr" never reaches Path
       ''' or the comparison. The trailing "*" lets the pattern match empty strings, which callers
       ''' skip.
       ''' </summary>
       Private Shared paramPattern As Regex = New Regex("(?<Parameters>(?<=;)[\w%]+\=[\wd.~%]+(?=[;\?\s]|$))*")
       Private Shared headerPattern As Regex = New Regex("(?<Headers>(?<=[\?&]).+?\=.+?(?=[&;\?\s]|$))")

	Private defPort As String = ""

	Public Sub New(ByVal options As GenericUriParserOptions)
		MyBase.New(options)
	End Sub

	Private Shared sipCofigured As Boolean = False

       ''' <summary>Registers sip and sips providers</summary>
	Public Shared Sub RegisterSIPUriParser()
		' UriParser.Register throws when a scheme is registered twice, so only the first call
		' registers.
		SyncLock GetType(SIPStyleUriParser)
		If Not sipCofigured Then
			Dim syntax As GenericUriParserOptions = GenericUriParserOptions.GenericAuthority
			' SIP addresses have no "//" authority, so an empty authority must be allowed.
			syntax = syntax Or GenericUriParserOptions.AllowEmptyAuthority
			syntax = syntax Or GenericUriParserOptions.NoFragment
			' These flags stop the framework rewriting the path, which is where the parameters
			' are read from.
			syntax = syntax Or GenericUriParserOptions.DontConvertPathBackslashes
			syntax = syntax Or GenericUriParserOptions.DontCompressPath
			syntax = syntax Or GenericUriParserOptions.DontUnescapePathDotsAndSlashes
			System.UriParser.Register(New SIPStyleUriParser(syntax), "sip", 5060)
			' Each scheme gets its own parser instance, as UriParser.Register rejects an
			' instance that is already registered.
			System.UriParser.Register(New SIPStyleUriParser(syntax), "sips", 5060)
			sipCofigured = True
		End If
		End SyncLock
	End Sub

       ''' <summary>Throws no exceptions</summary>
	Protected Overrides Sub InitializeAndValidate(ByVal uri As Uri, ByRef parsingError As UriFormatException)
		' Leaving parsingError Nothing makes every string with these schemes a valid Uri.
		' Malformed input shows up later as empty or shifted components.
		parsingError = Nothing
	End Sub

       ''' <summary>Does nothing</summary>
	Protected Overrides Sub OnRegister(ByVal schemeName As String, ByVal defaultPort As Integer)
	End Sub

       ''' <summary>Compares SIP uris for equality in a loose way</summary>
       ''' <param name="objA">First object to compare</param>
       ''' <param name="objB">Second object to cmpare</param>
       ''' <returns>True if they are equal</returns>
       ''' <remarks>This method takes into account special cases like user case insensitivity, see RFC 3261</remarks>
	Public Shared Function Equals(ByVal objA As Object, ByVal objB As Object) As Boolean
		' An argument that is not a Uri fails the cast, and Nothing fails at OriginalString.
		Dim sipUriA As Uri = CType(objA, Uri)
		Dim sipUriB As Uri = CType(objB, Uri)
		' Schemes are later compared with ordinal Equals, so "SIP" and "sip" differ.
		Dim matchA As Match = If(sipUriA.OriginalString.Contains("@"), URIpattern, URIpatternI).Match(sipUriA.OriginalString)
		Dim matchB As Match = If(sipUriB.OriginalString.Contains("@"), URIpattern, URIpatternI).Match(sipUriB.OriginalString)
		'Check scheme
		If Not matchA.Groups(1).Value.Equals(matchB.Groups(1).Value) Then
			Return False
		End If
		'Check users
		Dim userA As String = Uri.UnescapeDataString(matchA.Groups("User1").Value & matchA.Groups("User2").Value)
		Dim userB As String = Uri.UnescapeDataString(matchB.Groups("User1").Value & matchB.Groups("User2").Value)
		If Not userA.Equals(userB) Then
			Return False
		End If
		'Case insensitive comparison for remote host
		userA = Uri.UnescapeDataString(matchA.Groups("Host").Value & matchA.Groups("Port").Value)
		userB = Uri.UnescapeDataString(matchB.Groups("Host").Value & matchB.Groups("Port").Value)
		If Not userA.Equals(userB, StringComparison.InvariantCultureIgnoreCase) Then
			Return False
		End If
		'Check headers
		Dim dicA As Dictionary(Of String, String) = ParseHeaders(sipUriA.Query)
		Dim dicB As Dictionary(Of String, String) = ParseHeaders(sipUriB.Query)
		Dim paramA As String
		For Each paramA In dicA.Keys
			Dim unescapedParamNameA As String = Uri.UnescapeDataString(paramA)
			If dicB.ContainsKey(unescapedParamNameA) AndAlso dicB(unescapedParamNameA).Equals(dicA(unescapedParamNameA), StringComparison.InvariantCultureIgnoreCase) Then
				Continue For
			Else
				Return False
			End If
		Next
		Dim paramB As String
		' This second pass catches headers present only in B, which the first pass alone would
		' accept.
		For Each paramB In dicB.Keys
			Dim unescapedParamNameB As String = Uri.UnescapeDataString(paramB)
			If dicA.ContainsKey(unescapedParamNameB) AndAlso dicA(unescapedParamNameB).Equals(dicB(unescapedParamNameB), StringComparison.InvariantCultureIgnoreCase) Then
				Continue For
			Else
				Return False
			End If
		Next
		'Check parameters (treating "user", "ttl", "transpot" & "method" as absolutely significant & case insensitive)
		dicA = ParseParameters(sipUriA.AbsolutePath)
		dicB = ParseParameters(sipUriB.AbsolutePath)
		paramA = Nothing
		For Each paramA In dicA.Keys
			Dim unescapedParamNameA As String = Uri.UnescapeDataString(paramA)
			If dicB.ContainsKey(unescapedParamNameA) Then
				If dicB(paramA).Equals(dicA(paramA), StringComparison.InvariantCultureIgnoreCase) Then
					Continue For
				Else
					Return False
				End If
			Else 'If something is missing
					Select Case unescapedParamNameA.ToLowerInvariant()
					Case "user", "ttl", "method", "transport"
						Return False
					Case Else
						Continue For
					End Select
			End If
		Next
		paramB = Nothing
		For Each paramB In dicB.Keys
			Dim unescapedParamNameB As String = Uri.UnescapeDataString(paramB)
			If dicA.ContainsKey(unescapedParamNameB) Then
				If dicA(unescapedParamNameB).Equals(dicB(unescapedParamNameB), StringComparison.InvariantCultureIgnoreCase) Then
					Continue For
				Else
					Return False
				End If
			Else 'If something is missing
					Select Case unescapedParamNameB.ToLowerInvariant()
					Case "user", "ttl", "method", "transport"
						Return False
					Case Else
						Continue For
					End Select
			End If
		Next
		Return True
	End Function

       ''' <summary>Parses specific URI componetns</summary>
       ''' <param name="uri">Uri to be parsed</param>
       ''' <param name="components">The required component</param>
       ''' <param name="format">Not used actually though</param>
       ''' <returns>The respective component value or specified default port if it is not present</returns>
       ''' <remarks>Parsing of SIP URI assumes it's well-formedness thus may yield strange results in some cases</remarks>
	Protected Overrides Function GetComponents(ByVal uri As Uri, ByVal components As UriComponents, ByVal format As UriFormat) As String
		Dim uriString As String = uri.OriginalString
		Dim retString As String = ""
		' Each case matches one exact flag combination, and any other combination, such as
		' Scheme Or Host, returns "".
		Select Case components
			Case UriComponents.Host Or UriComponents.Port
				Dim strPort As String = GetComponents(uri, UriComponents.Port, format)
				If String.IsNullOrEmpty(strPort) Then
					Return GetComponents(uri, UriComponents.Host, format)
				Else
					Return GetComponents(uri, UriComponents.Host, format) & ":" & strPort
				End If
			Case UriComponents.AbsoluteUri
				Return GetComponents(uri, UriComponents.SerializationInfoString, format)
			Case UriComponents.Fragment 'SIP URI does not carry fragments
				Return ""
			Case UriComponents.Host
				' Without "@", URIpattern would read a port as the host:
				' "sip:example.com:5070" gives User1 "example.com" and Host "5070". The
				' pattern without user groups is used instead.
				If Not uriString.Contains("@") Then
					Return URIpatternI.Match(uriString).Groups(2).Value
				Else
					Return URIpattern.Match(uriString).Groups(4).Value
				End If
			Case UriComponents.HostAndPort
				Return GetComponents(uri, UriComponents.Host Or UriComponents.Port, format)
			Case UriComponents.HttpRequestUrl
				Return GetComponents(uri, UriComponents.SchemeAndServer, format) & GetComponents(uri, UriComponents.PathAndQuery, format)
			Case UriComponents.Path
				Dim dicMatches As MatchCollection = paramPattern.Matches(uriString)
				retString = ""
				If dicMatches.Count > 0 Then
					For Each dicMatch As Match In dicMatches
						' paramPattern yields empty matches between parameters, and skipping
						' them keeps ";;" out of the result.
						If Not (dicMatch.Value = "") Then
							retString = retString & dicMatch.Value & ";"
						End If
					Next
					If retString.Length > 0 Then
						' This drops the trailing ";" and unescapes. For
						' "sip:a@h;transport=udp;ttl=5" it gives "transport=udp;ttl=5".
						Return System.Uri.UnescapeDataString(retString.Remove(retString.Length - 1))
					End If
				End If
				Return ""
			Case UriComponents.Path Or UriComponents.KeepDelimiter
				retString = GetComponents(uri, UriComponents.Path, format)
				If retString = "" Then
					Return ""
				Else
					Return ";" & retString
				End If
			Case UriComponents.PathAndQuery
				Return GetComponents(uri, UriComponents.Path Or UriComponents.KeepDelimiter, format) & GetComponents(uri, UriComponents.Query Or UriComponents.KeepDelimiter, format)
			Case UriComponents.Port
				If Not uriString.Contains("@") Then
					retString = URIpatternI.Match(uriString).Groups(3).Value
					If retString = "" Then
						' defPort is only ever "" because OnRegister ignores the registered
						' port, so an absent port yields "" rather than 5060.
						Return defPort
					Else
						Return retString
					End If
				Else
					retString = URIpattern.Match(uriString).Groups(5).Value
					If retString = "" Then
						Return defPort
					Else
						Return retString
					End If
				End If
			Case UriComponents.Query
				retString = ""
				Dim hdMatches As MatchCollection = headerPattern.Matches(uriString)
				If hdMatches.Count > 0 Then
					For Each hdMatch As Match In hdMatches
						If Not (hdMatch.Value = "") Then
							retString = retString & hdMatch.Value & "&"
						End If
					Next
					If retString.Length > 0 Then
						Return retString.Remove(retString.Length - 1)
					End If
				End If
				Return ""
			Case UriComponents.Query Or UriComponents.KeepDelimiter
				retString = GetComponents(uri, UriComponents.Query, format)
				If retString = "" Then
					Return ""
				Else
					Return "?" & retString
				End If
			Case UriComponents.Scheme
				Return URIpattern.Match(uriString).Groups(1).Value
			Case UriComponents.SchemeAndServer
				Return GetComponents(uri, UriComponents.Scheme, format) & ":" & GetComponents(uri, UriComponents.HostAndPort, format)
			Case UriComponents.SerializationInfoString
				' This is rebuilt from parts. "sip:alice@h:5070;transport=tcp?subject=x" comes
				' back unchanged, while a ";lr" parameter would be dropped.
				Return GetComponents(uri, UriComponents.Scheme, format) & ":" & GetComponents(uri, UriComponents.UserInfo, format) & GetComponents(uri, UriComponents.HostAndPort, format) & GetComponents(uri, UriComponents.PathAndQuery, format)
			Case UriComponents.StrongAuthority
				Return GetComponents(uri, UriComponents.UserInfo, format) & GetComponents(uri, UriComponents.Host, format) & ":" & GetComponents(uri, UriComponents.StrongPort, format)
			Case UriComponents.StrongPort
				Return GetComponents(uri, UriComponents.Port, format)
			Case UriComponents.UserInfo
				If Not uriString.Contains("@") Then
					Return ""
				Else
					Dim strBool As String
					Dim matchUserInfo As Match = URIpattern.Match(uriString)
					' Without User1 only User2 is returned, and with it the form is
					' "User1:User2". "@" is appended only when something precedes it.
					If matchUserInfo.Groups(2).Value = "" Then
						strBool = matchUserInfo.Groups(3).Value
					Else
						strBool = matchUserInfo.Groups(2).Value & ":" & matchUserInfo.Groups(3).Value
					End If
					If Not (strBool = "") Then
						strBool = strBool & "@"
					End If
					Return strBool
				End If
			Case Else
				Return ""
		End Select
	End Function

       ''' <summary>Parses SIP URI header fields from a given string</summary>
       ''' <param name="query">The query part of the SIP URI</param>
       ''' <returns>Dictionary containing unescaped strings</returns>
       ''' <remarks>Parsing of SIP URI assumes it's well-formedness thus may yield strange results in some cases</remarks>
	Public Shared Function ParseHeaders(ByVal query As String) As Dictionary(Of String, String)
		If String.IsNullOrEmpty(query) Then
			' Empty input gives an empty dictionary with the default comparer.
			Return New Dictionary(Of String, String)
		End If
		If query(0) = "?"C Then
			query = query.Substring(1)
		End If
		Dim querySplit As String() = query.Split("&"C)
		Dim dicHeaders As New Dictionary(Of String, String)(New KeyComparer())
		For Each param In querySplit
			Dim nameValue As String() = param.Split("="C)
			' A header without "=" throws IndexOutOfRangeException, and text after a second
			' "=" is dropped. A repeated name throws ArgumentException. Empty entries, as from
			' a trailing "&", are kept and also lack a value.
			dicHeaders.Add(nameValue(0), Uri.UnescapeDataString(nameValue(1)))
		Next
		Return dicHeaders
	End Function

       ''' <summary>Parses SIP URI parameters from a given string</summary>
       ''' <param name="path">The path part of the SIP URI</param>
       ''' <returns>Dictionary containing unescaped strings</returns>
       ''' <remarks>Parsing of SIP URI assumes it's well-formedness thus may yield strange results in some cases</remarks>
	Public Shared Function ParseParameters(ByVal path As String) As Dictionary(Of String, String)
		If String.IsNullOrEmpty(path) Then
			Return New Dictionary(Of String, String)
		End If
		If path(0) = ";"C Then
			path = path.Substring(1)
		End If
		Dim paramsSplit As String() = path.Split(New Char() {";"C}, StringSplitOptions.RemoveEmptyEntries)
		Dim dicParams As New Dictionary(Of String, String)(New KeyComparer())
		For Each param In paramsSplit
			Dim nameValue As String() = param.Split("="C)
			' Empty segments were removed by the split, but a segment without "=" throws
			' IndexOutOfRangeException. A name repeated ignoring case throws
			' ArgumentException.
			dicParams.Add(nameValue(0), nameValue(1))
		Next
		Return dicParams
	End Function

End Class
