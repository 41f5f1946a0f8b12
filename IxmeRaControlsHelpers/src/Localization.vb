' Looks up text by name in per-language XML files and keeps each parsed file in the ASP.NET cache.
' GetString with no language tries the current UI culture's full name, then its two-letter
' language, then en-US, and ends with a "'name' missing!" marker. The overload taking a code tries
' that code, then its part before the first hyphen, then falls back to the first overload. All
' file reading goes through LoadResources, which takes the folder from the cache entry
' "w:Lang:Path" when present. TranslateListControl replaces each list item's text with its lookup.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Globalization

Public Class Localization
	''' <summary>
	''' Shared, so every construction replaces the value for all callers.
	''' </summary>
	Private Shared _XmlDataPath As String = String.Empty

	Public Sub New(ByVal XmlDataPath As String)
		_XmlDataPath = XmlDataPath
	End Sub

	Private Shared ReadOnly Property XmlDataPath() As String
		Get
			Return _XmlDataPath
		End Get
	End Property


	Public Shared Function GetString(ByVal name As String) As String
        Dim FinalString As String = Nothing
        ' Loaded on every call, before the culture files; if en-US.xml is absent, LoadResources
        ' throws here and nothing in this method catches it.
        Dim EnResourcesCollection As Hashtable = LoadResources("en-US")

        ' For en-US the culture steps are skipped, because the en-US table already loaded answers.
        If System.Globalization.CultureInfo.CurrentUICulture.Name <> "en-US" Then
            ' iteration 1
            Dim ResourcesCollection As Hashtable = Nothing
            ' LoadResources throws instead of returning Nothing, so a missing culture file is
            ' caught here and the lookup falls back.
            Try
                ResourcesCollection = LoadResources(System.Globalization.CultureInfo.CurrentUICulture.Name)
                If Not ResourcesCollection Is Nothing And ResourcesCollection.ContainsKey(name) Then
                    FinalString = ResourcesCollection(name).ToString
                End If
            Catch ex As Exceptions.MissingFiles
            End Try

            ' iteration 2
            If FinalString Is Nothing Then
                Try
                    ' For fr-FR the two-letter name is "fr", so fr.xml is tried next.
                    ResourcesCollection = LoadResources(System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName)
                    If Not ResourcesCollection Is Nothing And ResourcesCollection.ContainsKey(name) Then
                        FinalString = ResourcesCollection(name).ToString
                    End If
                Catch ex As Exceptions.MissingFiles
                End Try
            End If
        End If

        If FinalString Is Nothing Then
            ' Indexing a Hashtable with an absent key gives Nothing, so names missing from en-US
            ' land in the Else branch.
            If Not EnResourcesCollection Is Nothing And Not EnResourcesCollection(name) Is Nothing Then
                FinalString = EnResourcesCollection(name).ToString
            Else
                ' Example: a name "Save" found in no file returns 'Save' missing!
                FinalString = "'" & name & "' missing!"
            End If
        End If

        Return FinalString
    End Function

    Public Shared Function GetString(ByVal name As String, ByVal languageCode As String) As String
            Dim FinalString As String = Nothing
            ' Nothing or an empty code defers wholly to the current-culture chain.
            If languageCode Is Nothing OrElse languageCode.Length = 0 Then
                FinalString = GetString(name)
            Else
                ' A missing file for the full code is skipped, as one for its neutral part is.
                Dim ResourcesCollection As Hashtable = Nothing
                Try
                    ResourcesCollection = LoadResources(languageCode)
                    If Not ResourcesCollection Is Nothing And ResourcesCollection.ContainsKey(name) Then
                        FinalString = ResourcesCollection(name).ToString
                    End If
                Catch ex As Exceptions.MissingFiles
                End Try

                If FinalString Is Nothing Then ' try at least for a similar language
                    Try
                        ' "pt-BR" gives "pt"; a code without a hyphen, such as "pt", skips this
                        ' step because it was already tried.
                        Dim strCulture() As String = languageCode.Split("-"c)
                        If strCulture.Length > 1 Then
                            ResourcesCollection = LoadResources(strCulture(0))
                            If Not ResourcesCollection Is Nothing And ResourcesCollection.ContainsKey(name) Then
                                FinalString = ResourcesCollection(name).ToString
                            End If
                        End If
                    Catch ex As Exception
                        ' no need to do anything in case of a failure of a "try for the similar", just keep the FinalString as null
                    End Try

                    If FinalString Is Nothing Then
                        ' Last resort: the current-culture chain, which ends in en-US or the
                        ' missing marker.
                        FinalString = GetString(name)
                    End If
                End If
            End If

            Return FinalString

    End Function

    Public Shared Function LoadResources(ByVal language As String) As Hashtable
        Dim Resources As Hashtable = Nothing
        ' One entry per language string, so "de" and "de-DE" are cached separately.
        Dim CacheKey As String = "w:Lang:" & language
        ' Relies on HttpContext.Current, so it needs a current web request.
        If HttpContext.Current.Cache(CacheKey) Is Nothing Then
            ' Relative path XmlData\<language>.xml, which Server.MapPath resolves against the
            ' current request, or under the "w:Lang:Path" folder when that is set.
            Dim partialFilePath As String = "XmlData\" & language & ".xml"
            Dim pathOnDisk As String
            If Not HttpContext.Current.Cache("w:Lang:Path") Is Nothing Then
                pathOnDisk = HttpContext.Current.Server.MapPath(System.IO.Path.Combine(HttpContext.Current.Cache("w:Lang:Path").ToString(), partialFilePath))
            Else
                pathOnDisk = HttpContext.Current.Server.MapPath(partialFilePath)
            End If
            If System.IO.File.Exists(pathOnDisk) Then
                Dim document As New System.Xml.XmlDocument
                ' With no resolver, external references in the file, such as DTDs, are not
                ' fetched.
                document.XmlResolver = Nothing
                document.Load(pathOnDisk)

                Resources = New Hashtable

                ' Each child of <root> that has content becomes an entry keyed by its name
                ' attribute and valued with the inner text of its first child; comment nodes are
                ' skipped.
                For Each currentNode As System.Xml.XmlNode In document("root")
                    If currentNode.NodeType <> System.Xml.XmlNodeType.Comment And currentNode.ChildNodes.Count > 0 Then
                        ' A repeated name overwrites the earlier value, so the last occurrence in
                        ' the file wins.
                        If Resources(currentNode.Attributes("name").Value) Is Nothing Then
                            Resources.Add(currentNode.Attributes("name").Value, currentNode.ChildNodes(0).InnerText)
                        Else
                            Resources(currentNode.Attributes("name").Value) = currentNode.ChildNodes(0).InnerText
                        End If
                    End If
                Next

                ' The cache dependency drops the entry when the file changes, so edits show on the
                ' next lookup. There is no absolute or sliding expiry.
                HttpContext.Current.Cache.Insert(CacheKey, Resources, New System.Web.Caching.CacheDependency(pathOnDisk), DateTime.MaxValue, TimeSpan.Zero)
            Else
                ' GetString catches this exception so that it can fall back to another language.
                Throw New Exceptions.MissingFiles(String.Format("The localization files '{0}' seem to be missing!", pathOnDisk))
            End If
        Else
            ' The cached Hashtable itself is returned, so every caller works on the same instance.
            Return DirectCast(HttpContext.Current.Cache(CacheKey), Hashtable)
        End If

        Return Resources
    End Function

    Public Shared Sub TranslateListControl(ByVal unTranslatedListControl As ListControl)
        For Each listItem As ListItem In unTranslatedListControl.Items
            ' The item's current text is the resource name; when no file has it, the text becomes
            ' the missing marker.
            Dim translation As String = GetString(listItem.Text)
            listItem.Text = translation
        Next
    End Sub

End Class
