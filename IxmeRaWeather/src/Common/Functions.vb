' Fetches weather forecasts and location searches from a remote XML weather service, caches
' forecast documents, and rewrites English text in them with localized strings. GetWeatherDocument
' builds the request address through BuildRequestURL and loads the response into an XmlDocument.
' It passes that document to TranslateXML unless its root is an error element, then caches the
' result for thirty minutes. TranslateXML works on the current-conditions node and each forecast
' day, handing nodes to the Translate helpers, which look up resource keys through
' Localization.GetString and overwrite node text in place. Separately, BuildQuerystringUrl toggles
' an identifier in the page's "weather" query value, using BuildNewURL to add the right separator.
Imports System.Configuration
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Web.Caching
Imports System.Xml
Imports IxmeRa.Controls.Helpers
Imports IxmeRa.Controls.Helpers.Web

Namespace Common
	Public Class Functions
		''' <summary>
		''' Separates identifiers inside the single "weather" query value. Split and Replace are
		''' case-sensitive, so only an upper-case O splits items, and an identifier that itself
		''' holds an upper-case O would be broken into pieces.
		''' </summary>
		Const QueryDelimiter As Char = "O"c

#Region " Querystring URL "

		''' <summary>
		''' Appends NewQuery after the separator chosen by the one-argument overload, so
		''' "/w.aspx?x=1" with "weather=7" becomes "/w.aspx?x=1&amp;weather=7".
		''' </summary>
		Private Shared Function BuildNewURL(ByVal PathAndQuery As String, ByVal NewQuery As String) As String
			Return BuildNewURL(PathAndQuery) & NewQuery
		End Function

		''' <summary>
		''' Makes sure a query pair can be appended directly. It adds "?" when the address has no
		''' query and adds "&amp;" when a query exists but doesn't end in a separator. It leaves the
		''' address alone when it already ends in "?" or "&amp;". So "/w.aspx" becomes "/w.aspx?",
		''' and "/w.aspx?a=1" becomes "/w.aspx?a=1&amp;".
		''' </summary>
		Private Shared Function BuildNewURL(ByVal PathAndQuery As String) As String
			If PathAndQuery.IndexOf("?") = -1 Then
				Return PathAndQuery & "?"
			ElseIf PathAndQuery.EndsWith("?") Then
				Return PathAndQuery
			ElseIf Not PathAndQuery.EndsWith("&") Then
				Return PathAndQuery & "&"
			Else
				Return PathAndQuery
			End If
		End Function

		''' <summary>
		''' Returns the current page address with UniqueIdentifier toggled in the "weather" query
		''' value: an identifier already listed is removed, and any other is appended. The old
		''' "weather=..." text is cut out of PathAndQuery and a rebuilt pair is appended at the end,
		''' so the pair moves to the end of the query. Removing the only item leaves no pair, only a
		''' trailing separator.
		''' </summary>
		Public Shared Function BuildQuerystringUrl(ByVal Request As HttpRequest, ByVal UniqueIdentifier As String) As String
			Const KEY As String = "weather"
			Const FORMAT_STRING As String = KEY & "={0}"

			If Not Request.QueryString.Item(KEY) Is Nothing Then
				' Identifier is found in querystring
				Dim items As String = Request.QueryString.Item(KEY)
				Dim newQueryItem As String
				' A value with no delimiter holds exactly one identifier. With "7" listed and
				' UniqueIdentifier "7", "/w.aspx?weather=7" becomes "/w.aspx?"; with "9" instead
				' it becomes "/w.aspx?weather=7O9".
				If items.IndexOf(QueryDelimiter) = -1 Then
					' No additional items
					If UniqueIdentifier = items Then
						' querystring already contains UniqueIdentifier - take it out!
						Return BuildNewURL(Request.Url.PathAndQuery.Replace(String.Format(FORMAT_STRING, UniqueIdentifier), String.Empty))
					Else
						' UniqueIdentifier needs to be added to querystring
						Return BuildNewURL(Request.Url.PathAndQuery.Replace(String.Format(FORMAT_STRING, items), String.Empty), String.Format(FORMAT_STRING, items & QueryDelimiter & UniqueIdentifier))
					End If
				Else
					' Additional items in list
					Dim itemsTrimmed As String = items.Trim()
					Dim aryItems As Array = itemsTrimmed.Split(QueryDelimiter)
					newQueryItem = String.Empty
					' The loop stops at the first match. Until then, each non-empty item leaves
					' newQueryItem set to the full list plus the new identifier, so a list without
					' a match ends with UniqueIdentifier appended, as "aOb" with "c" gives
					' "aObOc". Empty items from doubled or edge delimiters are skipped.
					For Each workItem As String In aryItems
						If workItem.Length > 0 Then
							' UniqueIdentifier already exists in querystring - take it out! Only the whole
							' item goes, so removing 1 from "1O11" leaves "11".
							If UniqueIdentifier = workItem Then
								' Wrapping the list in delimiters lets the first and last items
								' match the same delimiter-bounded pattern as the middle ones.
								newQueryItem = (QueryDelimiter & items & QueryDelimiter).Replace(QueryDelimiter & workItem & QueryDelimiter, QueryDelimiter.ToString)
								Exit For
							Else
								newQueryItem = items & QueryDelimiter & UniqueIdentifier
							End If
						End If
					Next
					' Removing an item leaves an edge delimiter, and the list may hold a doubled one,
					' which is collapsed. Removing b from "aObOc" gives "OaOcO", which is trimmed to
					' "aOc".
					Dim criteria As String = QueryDelimiter & QueryDelimiter
					newQueryItem = newQueryItem.Trim(QueryDelimiter).Replace(criteria, QueryDelimiter.ToString)
					' The old pair is cut out by its raw text, using the untrimmed list, and the
					' rebuilt pair is appended after the separator BuildNewURL picks.
					Return BuildNewURL(Request.Url.PathAndQuery.Replace(String.Format(FORMAT_STRING, items), String.Empty), String.Format(FORMAT_STRING, newQueryItem))
				End If
			Else
				' Add identifier to current page querystring
				Return BuildNewURL(Request.Url.PathAndQuery, String.Format(FORMAT_STRING, UniqueIdentifier))
			End If
		End Function

#End Region

		''' <summary>
		''' Builds the forecast request address for a location. dayf is one more than
		''' iLengthToDisplay, so 4 asks for 5 forecast days, and cc=y asks for current conditions as
		''' well.
		''' </summary>
		Private Shared Function BuildRequestURL(ByVal sLocationToBind As String, ByVal iLengthToDisplay As Integer, ByVal DisplayUnit As Enums.Unit) As String
			Dim sbURL As New StringBuilder("http://xoap.weather.com/weather/local/")
			sbURL.Append(String.Format("{0}?prod=xoap&cc=y&dayf={1}", sLocationToBind, iLengthToDisplay + 1))

			' Both app settings must be present to be used; with either missing, the literal
			' values in the Else branch are sent instead. "And" evaluates both lookups either way.
			If (Not ConfigurationSettings.AppSettings.Item("Weather.PartnerId") Is Nothing) And (Not ConfigurationSettings.AppSettings.Item("Weather.LicenseKey") Is Nothing) Then
				sbURL.Append(String.Format("&par={0}&key={1}", ConfigurationSettings.AppSettings.Item("Weather.PartnerId").ToString, ConfigurationSettings.AppSettings.Item("Weather.LicenseKey").ToString))
			Else
				sbURL.Append(String.Format("&par={0}&key={1}", "YOUR_PARTNER_ID", "YOUR_LICENSE_KEY"))
			End If

			' Only Celsius adds a unit parameter; every other Unit value leaves it out.
			If DisplayUnit = Enums.Unit.Celsius Then
				sbURL.Append("&unit=m")
			End If
			Return sbURL.ToString()
		End Function

		''' <summary>
		''' Runs a location search and returns the XML answer as a DataSet, whose tables ReadXml
		''' infers from the elements. Location is URL-encoded, so spaces and commas reach the
		''' service intact. It returns Nothing when MakeRequest.Create gives no request. An error
		''' from GetResponse reaches the caller directly, and an error from ReadXml does too, after
		''' the Finally block closes what was opened.
		''' </summary>
		Public Shared Function SearchForLocation(ByVal Location As String) As DataSet
			Dim sbURL As New StringBuilder(String.Format("http://xoap.weather.com/search/search?where={0}", HttpUtility.UrlEncode(Location)))
			Dim mrRequest As New MakeRequest
			Dim myHttpWebRequest As HttpWebRequest = mrRequest.Create(sbURL.ToString)
			If Not myHttpWebRequest Is Nothing Then
				Dim myHttpWebResponse As HttpWebResponse = myHttpWebRequest.GetResponse()
				Dim ResponseStream As Stream = myHttpWebResponse.GetResponseStream()
				Dim reader As New XmlTextReader(ResponseStream)
				' Clearing XmlResolver stops the reader from fetching external DTDs or entities
				' named in the response.
				reader.XmlResolver = Nothing
				Dim ds As New DataSet
				Try
					ds.ReadXml(reader)
				Finally
					reader.Close()
					ResponseStream.Close()
					myHttpWebResponse.Close()
				End Try
				Return ds
			Else
				Return Nothing
			End If
		End Function

		''' <summary>
		''' Returns the forecast XmlDocument for a location, day count and unit, taken from the
		''' ASP.NET cache when present and otherwise requested from the service. Language picks the
		''' localized strings, and the proxy values go to MakeRequest.Create. It requires
		''' HttpContext.Current. The result is Nothing when Create gives no request, since xDocument
		''' is never assigned on that path.
		''' </summary>
		Public Shared Function GetWeatherDocument(ByVal sLocationToBind As String, ByVal iLengthToDisplay As Integer, ByVal DisplayUnit As Enums.Unit, ByVal Language As String, ByVal ProxyServer As String, ByVal ProxyPort As Integer, ByVal ProxyUsername As String, ByVal ProxyPassword As String) As XmlDocument
			' The key joins location, day count, unit name and current UI culture, so location
			' "L", 4 days and Celsius under en-US give "w:L:4:Celsius:en-US".
			Dim sCacheName As String = String.Format("w:{0}:{1}:{2}:{3}", sLocationToBind, iLengthToDisplay, DisplayUnit, CultureInfo.CurrentUICulture.Name)
			Dim xDocument As XmlDocument

			If HttpContext.Current.Cache.Item(sCacheName) Is Nothing Then
				' Document isn't cached - request
				Dim mrRequest As New MakeRequest
				Dim myHttpWebRequest As HttpWebRequest = mrRequest.Create(BuildRequestURL(sLocationToBind, iLengthToDisplay, DisplayUnit), ProxyServer, ProxyPort, ProxyUsername, ProxyPassword)
				If Not myHttpWebRequest Is Nothing Then
					' GetResponse sits outside the Try, so a failed request throws before anything
					' is cached, and the next call tries again.
					Dim myHttpWebResponse As HttpWebResponse = myHttpWebRequest.GetResponse()
					Dim ResponseStream As Stream = myHttpWebResponse.GetResponseStream()

					Dim reader As New XmlTextReader(ResponseStream)
					reader.XmlResolver = Nothing

					xDocument = New XmlDocument
					Try
						' A response that isn't well-formed XML makes Load throw. The Finally
						' block still closes the reader, stream and response, and nothing is
						' cached.
						xDocument.Load(reader)
					Finally
						reader.Close()
						ResponseStream.Close()
						myHttpWebResponse.Close()
					End Try

					' The XPath "error", evaluated from the document node, matches only a root
					' element named error. Such a document skips translation but is still cached
					' for the same thirty minutes, so repeat calls in that time get the error back
					' without a new request.
					Dim oError As XmlNode = xDocument.SelectSingleNode("error")
					If oError Is Nothing Then
						TranslateXML(xDocument, Language)
					End If

					' The entry has an absolute expiry thirty minutes from now, and TimeSpan.Zero
					' means no sliding expiry, so reads don't extend its life. Cache.Add leaves an
					' existing entry in place if another request stored the same key first.
					HttpContext.Current.Cache.Add(sCacheName, xDocument, Nothing, Now.AddMinutes(30), TimeSpan.Zero, CacheItemPriority.AboveNormal, Nothing)
				End If
			Else
				' Document is already cached
				xDocument = HttpContext.Current.Cache.Item(sCacheName)
			End If

			Return xDocument
		End Function

		''' <summary>
		''' Localizes a forecast document in place. It first handles the current-conditions node: it
		''' shortens the lsup timestamp, then runs the conditions, barometer, visibility, wind and
		''' UV helpers. After that it walks dayf. Both the cc and dayf nodes must exist, since they
		''' are used without a null check.
		''' </summary>
		Private Shared Sub TranslateXML(ByRef xDocument As XmlDocument, ByVal Language As String)
			Dim oError As XmlNode = xDocument.SelectSingleNode("error")
			' Because the parameter is ByRef, the caller's variable also becomes Nothing here.
			If Not oError Is Nothing Then
				xDocument = Nothing
				Exit Sub
			End If


#Region " cc "
			Dim oNewNode As XmlNode
			Dim sDate As String
			Const DateTimeFormat As String = "M'/'d'/'yy"

			oNewNode = xDocument.SelectSingleNode("weather//cc")

			' lsup - change date
			If Not oNewNode.Item("lsup") Is Nothing Then
				' The lsup value holds a date followed by a time. When the date is today or
				' yesterday in "M/d/yy" form, only the text after it is kept. An older date stays as
				' sent, and a value with no date gets today's date put in front. The "/" is quoted
				' in the format, so every culture writes it as the service does.
				sDate = oNewNode.Item("lsup").InnerText
				' The trailing space in the Replace removes the separator too, so "<today> 10:15
				' AM" leaves "10:15 AM".
				If sDate.StartsWith(Now.ToString(DateTimeFormat)) Then
					oNewNode.Item("lsup").InnerText = sDate.Replace(Now.ToString(DateTimeFormat) & " ", String.Empty)
				ElseIf sDate.StartsWith(Now.AddDays(-1).ToString(DateTimeFormat)) Then
					oNewNode.Item("lsup").InnerText = sDate.Replace(Now.AddDays(-1).ToString(DateTimeFormat) & " ", String.Empty)
				ElseIf Not sDate Like "*/*/*" Then
					oNewNode.Item("lsup").InnerText = Now.ToString(DateTimeFormat) & " " & sDate
				End If
			End If

			' All five helpers change children of oNewNode in place. Each touches different
			' children, so their order does not change the result.
			TranslateConditionsText(oNewNode, Language)
			TranslateBarText(oNewNode, Language)
			TranslateVisibilityText(oNewNode, Language)
			TranslateConditionsWind(oNewNode, Language)
			TranslateConditionsUV(oNewNode, Language)

#End Region
			Dim x, y As Integer

			' dayf must be present. With no children the loop is skipped, and only the current
			' conditions are translated.
			oNewNode = xDocument.SelectSingleNode("weather//dayf")
			If oNewNode.HasChildNodes Then
				For x = 0 To oNewNode.ChildNodes.Count - 1
					' Each day element gets its weekday name translated, then every part child
					' gets its conditions text from its icon code. Other children of a day, and
					' non-day children of dayf, are left as sent.
					If oNewNode.ChildNodes.Item(x).Name = "day" Then
						TranslateWeekDayText(oNewNode.ChildNodes.Item(x), Language)

						If oNewNode.ChildNodes.Item(x).HasChildNodes Then
							For y = 0 To oNewNode.ChildNodes.Item(x).ChildNodes.Count - 1
								If oNewNode.ChildNodes.Item(x).ChildNodes.Item(y).Name = "part" Then
									TranslateConditionsText(oNewNode.ChildNodes.Item(x).ChildNodes.Item(y), Language)
								End If
							Next
						End If
					End If
				Next
			End If
		End Sub

		''' <summary>
		''' Replaces the English weekday in a day's t attribute with the resource for Language.
		''' Matching is on lower-cased text, so "Monday" and "MONDAY" both match, and unmatched text
		''' stays. The node must carry a t attribute.
		''' </summary>
		Private Shared Sub TranslateWeekDayText(ByRef xNewNode As XmlNode, ByVal Language As String)
			' Replace weekday string - t attribute
			Dim invariantText As String = xNewNode.Attributes("t").InnerText.ToLower
			' Sunday
			If invariantText = "sunday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Sunday", Language)
				' Monday
			ElseIf invariantText = "monday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Monday", Language)
				' Tuesday
			ElseIf invariantText = "tuesday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Tuesday", Language)
				' Wednesday
			ElseIf invariantText = "wednesday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Wednesday", Language)
				' Thursday
			ElseIf invariantText = "thursday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Thursday", Language)
				' Friday
			ElseIf invariantText = "friday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Friday", Language)
				' Saturday
			ElseIf invariantText = "saturday" Then
				xNewNode.Attributes("t").InnerText = Localization.GetString("xml.Day.Saturday", Language)
			End If
		End Sub

#Region " cc "

		''' <summary>
		''' Only the word unlimited is translated; any other visibility text is left as sent.
		''' </summary>
		Private Shared Sub TranslateVisibilityText(ByRef xNewNode As XmlNode, ByVal Language As String)
			If Not xNewNode.Item("vis") Is Nothing Then
				Dim invariantText As String = xNewNode.Item("vis").InnerText.ToLower
				' "Unlimited
				If invariantText = "unlimited" Then
					xNewNode.Item("vis").InnerText = Localization.GetString("xml.Conditions.Visibility.Unlimited", Language)
				End If
			End If
		End Sub

		''' <summary>
		''' Requires a d child whenever bar exists. The three listed trends are replaced, and other
		''' text stays.
		''' </summary>
		Private Shared Sub TranslateBarText(ByRef xNewNode As XmlNode, ByVal Language As String)
			If Not xNewNode.Item("bar") Is Nothing Then
				Dim invariantText As String = xNewNode.Item("bar").Item("d").InnerText.ToLower
				' Steady
				If invariantText = "steady" Then
					xNewNode.Item("bar").Item("d").InnerText = Localization.GetString("xml.Conditions.Bar.Steady", Language)
				ElseIf invariantText = "rising" Then
					xNewNode.Item("bar").Item("d").InnerText = Localization.GetString("xml.Conditions.Bar.Rising", Language)
				ElseIf invariantText = "falling" Then
					xNewNode.Item("bar").Item("d").InnerText = Localization.GetString("xml.Conditions.Bar.Falling", Language)
				End If
			End If
		End Sub

		''' <summary>
		''' Chooses the conditions text from the numeric icon code, not from the English text in t.
		''' Codes 0 through 47 map to resource keys, and several codes share one: 0, 3, 17 and 35
		''' all give Thunderstorms, and 12, 39 and 40 give HeavyRain. IsNumeric guards CInt, but a
		''' decimal such as "3.6" passes and CInt rounds it to 4. A missing, non-numeric or
		''' out-of-range code leaves t untouched; an in-range code needs a t child.
		''' </summary>
		Private Shared Sub TranslateConditionsText(ByRef xNewNode As XmlNode, ByVal Language As String)
			If Not xNewNode.Item("icon") Is Nothing AndAlso IsNumeric(xNewNode.Item("icon").InnerText) Then
				Select Case CInt(xNewNode.Item("icon").InnerText)
					Case 0
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Thunderstorms", Language)
					Case 1
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.WindyRain", Language)
					Case 2
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.WindyRain", Language)
					Case 3
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Thunderstorms", Language)
					Case 4
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavyThunderstorm", Language)
					Case 5
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.SnowRainMix", Language)
					Case 6
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Hail", Language)
					Case 7
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.SnowRainIcyMix", Language)
					Case 8
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.LightRainIcy", Language)
					Case 9
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.LightRain", Language)
					Case 10
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavyRainIcy", Language)
					Case 11
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Rain", Language)
					Case 12
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavyRain", Language)
					Case 13
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.LightSnow", Language)
					Case 14
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Snow", Language)
					Case 15
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Snowflakes", Language)
					Case 16
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavySnow", Language)
					Case 17
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Thunderstorms", Language)
					Case 18
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Hail", Language)
					Case 19
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Dust", Language)
					Case 20
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Fog", Language)
					Case 21
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Haze", Language)
					Case 22
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Smoke", Language)
					Case 23
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Windy", Language)
					Case 24
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Windy", Language)
					Case 25
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Frigid", Language)
					Case 26
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Cloudy", Language)
					Case 27
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.MostlyCloudyNight", Language)
					Case 28
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.MostlyCloudyDay", Language)
					Case 29
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.PartlyCloudyNight", Language)
					Case 30
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.PartlyCloudyDay", Language)
					Case 31
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.ClearNight", Language)
					Case 32
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.SunnyDay", Language)
					Case 33
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.FairNight", Language)
					Case 34
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.LightPartlyCloudyDay", Language)
					Case 35
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Thunderstorms", Language)
					Case 36
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HotSunnyDay", Language)
					Case 37
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.IsolatedThunderstorms", Language)
					Case 38
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.Lightening", Language)
					Case 39
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavyRain", Language)
					Case 40
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavyRain", Language)
					Case 41
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavySnow", Language)
					Case 42
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.HeavySnow", Language)
					Case 43
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.WindySnowy", Language)
					Case 44
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.PartlyCloudyDay", Language)
					Case 45
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.RainyNight", Language)
					Case 46
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.SnowyNight", Language)
					Case 47
						xNewNode.Item("t").InnerText = Localization.GetString("xml.Conditions.ThunderstormsNight", Language)
				End Select
			End If
		End Sub

		''' <summary>
		''' Translates up to three optional children of wind (s, gust and t), each matched on
		''' lower-cased text. In all three, "n/a" and "none" share the None key, and in s and t,
		''' "var" and "variable" share Variable.
		''' </summary>
		Private Shared Sub TranslateConditionsWind(ByRef xNewNode As XmlNode, ByVal Language As String)
			If Not xNewNode.Item("wind") Is Nothing Then
				If Not xNewNode.Item("wind").Item("s") Is Nothing Then
					Dim invariantText As String = xNewNode.Item("wind").Item("s").InnerText.ToLower
					' "Calm"
					If invariantText = "calm" Then
						xNewNode.Item("wind").Item("s").InnerText = Localization.GetString("xml.Conditions.Wind.Calm", Language)
					ElseIf invariantText = "breezy" Then
						xNewNode.Item("wind").Item("s").InnerText = Localization.GetString("xml.Conditions.Wind.Breezy", Language)
					ElseIf invariantText = "none" OrElse invariantText = "n/a" Then
						xNewNode.Item("wind").Item("s").InnerText = Localization.GetString("xml.Conditions.Wind.None", Language)
					ElseIf invariantText = "var" OrElse invariantText = "variable" Then
						xNewNode.Item("wind").Item("s").InnerText = Localization.GetString("xml.Conditions.Wind.Variable", Language)
					End If
				End If
				' gust is matched only against named strengths from light air to hurricane, plus
				' none, so any other text such as a number matches nothing and stays.
				If Not xNewNode.Item("wind").Item("gust") Is Nothing Then
					Dim invariantText As String = xNewNode.Item("wind").Item("gust").InnerText.ToLower
					' Wind -> Gust "Light Air"
					If invariantText = "light air" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.LightAir", Language)
					ElseIf invariantText = "slight breeze" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.SlightBreeze", Language)
					ElseIf invariantText = "gentle breeze" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.GentleBreeze", Language)
					ElseIf invariantText = "moderate breeze" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.ModerateBreeze", Language)
					ElseIf invariantText = "fresh breeze" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.FreshBreeze", Language)
					ElseIf invariantText = "strong breeze" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.StrongBreeze", Language)
					ElseIf invariantText = "high wind" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.HighWind", Language)
					ElseIf invariantText = "gale" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.Gale", Language)
					ElseIf invariantText = "strong gale" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.StrongGale", Language)
					ElseIf invariantText = "storm" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.Storm", Language)
					ElseIf invariantText = "violent storm" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.ViolentStorm", Language)
					ElseIf invariantText = "hurricane" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.Hurricane", Language)
					ElseIf invariantText = "n/a" OrElse invariantText = "none" Then
						xNewNode.Item("wind").Item("gust").InnerText = Localization.GetString("xml.Conditions.Wind.None", Language)
					End If
				End If

				' The t child accepts calm, breezy, the sixteen compass points from n to wsw,
				' variable or none; any other text stays as sent.
				If Not xNewNode.Item("wind").Item("t") Is Nothing Then
					Dim invariantText As String = xNewNode.Item("wind").Item("t").InnerText.ToLower
					If invariantText = "calm" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.Calm", Language)
					ElseIf invariantText = "breezy" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.Breezy", Language)
						' Cardinal Directions
					ElseIf invariantText = "n" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.N", Language)
					ElseIf invariantText = "s" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.S", Language)
					ElseIf invariantText = "e" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.E", Language)
					ElseIf invariantText = "w" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.W", Language)
					ElseIf invariantText = "nw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.NW", Language)
					ElseIf invariantText = "sw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.SW", Language)
					ElseIf invariantText = "ne" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.NE", Language)
					ElseIf invariantText = "se" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.SE", Language)
					ElseIf invariantText = "nne" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.NNE", Language)
					ElseIf invariantText = "sse" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.SSE", Language)
					ElseIf invariantText = "nnw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.NNW", Language)
					ElseIf invariantText = "ssw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.SSW", Language)
					ElseIf invariantText = "ene" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.ENE", Language)
					ElseIf invariantText = "ese" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.ESE", Language)
					ElseIf invariantText = "wnw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.WNW", Language)
					ElseIf invariantText = "wsw" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.WSW", Language)
					ElseIf invariantText = "var" OrElse invariantText = "variable" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.Variable", Language)
					ElseIf invariantText = "n/a" OrElse invariantText = "none" Then
						xNewNode.Item("wind").Item("t").InnerText = Localization.GetString("xml.Conditions.Wind.None", Language)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Only the t child under uv is read or changed. Six lower-cased descriptions map to five
		''' keys, with none and n/a sharing None, and unmatched text stays.
		''' </summary>
		Private Shared Sub TranslateConditionsUV(ByRef xNewNode As XmlNode, ByVal Language As String)
			If Not xNewNode.Item("uv") Is Nothing Then
				If Not xNewNode.Item("uv").Item("t") Is Nothing Then
					Dim invariantText As String = xNewNode.Item("uv").Item("t").InnerText.ToLower
					If invariantText = "none" OrElse invariantText = "n/a" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.None", Language)
					ElseIf invariantText = "low" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.Low", Language)
					ElseIf invariantText = "moderate" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.Moderate", Language)
					ElseIf invariantText = "high" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.High", Language)
					ElseIf invariantText = "very high" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.VeryHigh", Language)
					ElseIf invariantText = "extreme" Then
						xNewNode.Item("uv").Item("t").InnerText = Localization.GetString("xml.Conditions.UV.Extreme", Language)
					End If
				End If
			End If
		End Sub

#End Region
	End Class
End Namespace
