' Helper members of Namecheck. They record usage and read per-key settings from a SQL Server
' database, transliterate Cyrillic names into Latin letters under three tables, and query Bing
' news and web search for each market. The JSON replies become deduplicated News and Article
' lists. Other members compute a weighted check digit and build a SQL condition with matching
' numbered parameters for a SQLite name search. collectNews and collectArticles both take their
' negative search terms per market from getNegativeWords. createSqlCondition and
' createCmdParameters must be given the same list so that their numbered placeholders line up.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Text
Imports NLog
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft
Imports System.Data.SQLite
Imports Jaro2


Partial Public Class Namecheck
    Private Const ScoreDistanceLow As Integer = 35

    ''' <summary>
    ''' Writes one row to Utilisations per call with the key, usage code, count, machine name and
    ''' the site path of the current request. It returns True on success. Any failure, including an
    ''' absent HttpContext outside a request, is logged and returned as False rather than thrown.
    ''' </summary>
    Private Function logUsage(ByVal code As String, ByVal raison As String, ByVal nombre As Integer) As Boolean
        Dim newConnection As New SqlClient.SqlConnection(getConnectionString())
        Try
            newConnection.Open()
            Dim insertUse As SqlClient.SqlCommand = New SqlClient.SqlCommand("INSERT INTO Utilisations (NoCle, CodeUse, ServerName, SiteName, Nombre) VALUES (@Cle, @CodeUse, @ServerName, @SiteName, @Nombre) ", newConnection)
            insertUse.Parameters.AddWithValue("@cle", code)
            insertUse.Parameters.AddWithValue("@CodeUse", raison)
            insertUse.Parameters.AddWithValue("@ServerName", Environment.MachineName)
            ' SiteName joins host and application path: SERVER_NAME "srv01" and ApplicationPath
            ' "/check" give "srv01/check".
            insertUse.Parameters.AddWithValue("@SiteName", HttpContext.Current.Request.ServerVariables("SERVER_NAME") + HttpContext.Current.Request.ApplicationPath)
            insertUse.Parameters.AddWithValue("@Nombre", nombre)
            insertUse.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            mylog.Error("Error occured during Code check {0}", ex.Message)
            Return False
        Finally
            ' Runs on every path, so the connection is released whether the insert succeeded or
            ' failed.
            newConnection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the OtherSanctions value stored for a key in the cles table, with fallbacks. It
    ''' returns "*" when the service is configured as internal, when the code is not a GUID, when no
    ''' row or an empty value is found, or when the query fails. It returns "-" when the stored
    ''' value is NONE, and otherwise the stored text unchanged.
    ''' </summary>
    Private Function GetOtherSanctionsFromCode(ByVal code As String) As String
        If ConfigurationManager.AppSettings("IsInternalWebservice") Then
            Return "*"
        End If
        Dim newConnection As New SqlClient.SqlConnection(getConnectionString())
        Dim cmdGetOtherSanctionsFromCode As SqlClient.SqlCommand = New SqlClient.SqlCommand("Select OtherSanctions from cles where NoCle=@cle", newConnection)
        Dim mycode As Guid
        ' The key is bound as a Guid, so a code that does not parse is answered with "*" without
        ' querying the database.
        If System.Guid.TryParse(code, mycode) Then
            cmdGetOtherSanctionsFromCode.Parameters.AddWithValue("@cle", mycode)
            Dim ret As String
            Try
                newConnection.Open()
                ret = cmdGetOtherSanctionsFromCode.ExecuteScalar
                ' ExecuteScalar gives Nothing when no row matches; that case and blank values both
                ' fall back to "*".
                If ret Is Nothing Or ret Is System.DBNull.Value Or ret = String.Empty Then Return "*"
                ' A stored NONE reaches callers as "-", which keeps it distinct from the "*"
                ' fallback.
                If ret = "NONE" Then ret = "-"
            Catch ex As Exception
                mylog.Error("Unable to retrieve OtherSanctionsList conditions {0}", ex.Message.ToString)
                ret = "*"
            Finally
                newConnection.Close()
            End Try
            Return ret
        Else
            mylog.Warn("Key {0} not found during GetOtherSanctionsDrom Code ", code)
            Return "*"
        End If
    End Function


    ''' <summary>
    ''' Uppercases the input, then replaces each character found in the table from getTransliterator
    ''' with its Latin string. Characters not in the table, such as spaces, digits or Latin letters,
    ''' are copied through. An unknown algo gives an empty table, so the uppercased input comes back
    ''' unchanged. An empty input returns Nothing because ret is never assigned.
    ''' </summary>
    Public Function getRomanFromCyrillic(ByVal input As String, ByVal algo As String) As String
        Dim transliterator As New Dictionary(Of Char, String)
        transliterator = getTransliterator(algo)
        input = input.ToUpper
        Dim previousChar As String = String.Empty
        Dim ret As String
        For Each c As Char In input.ToCharArray()
            If transliterator.ContainsKey(c) Then
                ' Only for PASSPORT1997, Е and Ё get a Y prefix at the start of the input or after
                ' a vowel, Й, Ъ or Ь. Example: "ЕЛЕНА" gives YE, L, E, N, A = "YELENA", while the
                ' second Е, after Л, stays plain "E".
                If algo = "PASSPORT1997" Then
                    If c = "Е" Or c = "Ё" Then
                        If (previousChar = String.Empty Or previousChar = "Й" Or previousChar = "Ъ" Or previousChar = "Ь" Or previousChar = "А" Or previousChar = "Э" Or previousChar = "Ы" Or previousChar = "У" Or previousChar = "О" Or previousChar = "Я" Or previousChar = "И" Or previousChar = "Ю" Or previousChar = "Е") Or previousChar = "Ё" Then
                            ret &= "Y"
                        End If
                    End If
                End If
                ret &= transliterator(c)
            Else
                ret &= c
            End If

            ' previousChar holds the source character rather than the emitted Latin text, so the
            ' prefix rule above tests Cyrillic letters.
            previousChar = c
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Builds a fresh Cyrillic-to-Latin table for PASSPORT2010, PASSPORT1997 or ISO1995; any other
    ''' name, including a different casing, returns an empty dictionary. Only uppercase keys are
    ''' stored, which is why getRomanFromCyrillic uppercases its input first. Outputs can be several
    ''' letters (Щ gives SHCH in both passport tables) or empty (Ь in PASSPORT1997), so a result can
    ''' be longer or shorter than its input.
    ''' </summary>
    Public Function getTransliterator(ByVal input As String) As Dictionary(Of Char, String)
        Dim ret As New Dictionary(Of Char, String)
        If input = "PASSPORT2010" Then 'pays DNI 30 ou passeport 50 
            ret.Add("А", "A")
            ret.Add("Б", "B")
            ret.Add("В", "V")
            ret.Add("Г", "G")
            ret.Add("Д", "D")
            ret.Add("Е", "E")
            ret.Add("Ё", "E")
            ret.Add("Ж", "ZH")
            ret.Add("З", "Z")
            ret.Add("И", "I")
            ret.Add("Й", "I")
            ret.Add("К", "K")
            ret.Add("Л", "L")
            ret.Add("М", "M")
            ret.Add("Н", "N")
            ret.Add("О", "O")
            ret.Add("П", "P")
            ret.Add("Р", "R")
            ret.Add("С", "S")
            ret.Add("Т", "T")
            ret.Add("У", "U")
            ret.Add("Ф", "F")
            ret.Add("Х", "KH")
            ret.Add("Ц", "TC")
            ret.Add("Ч", "CH")
            ret.Add("Ш", "SH")
            ret.Add("Щ", "SHCH")
            ret.Add("Ъ", "–")
            ret.Add("Ы", "Y")
            ret.Add("Ь", "-")
            ret.Add("Э", "E")
            ret.Add("Ю", "IU")
            ret.Add("Я", "IA")
        ElseIf input = "PASSPORT1997" Then 'pays DNI 10 ou passeport 20 et 40
            ret.Add("А", "A")
            ret.Add("Б", "B")
            ret.Add("В", "V")
            ret.Add("Г", "G")
            ret.Add("Д", "D")
            ret.Add("Е", "E")
            ret.Add("Ё", "Ë")
            ret.Add("Ж", "ZH")
            ret.Add("З", "Z")
            ret.Add("И", "I")
            ret.Add("Й", "Y")
            ret.Add("К", "K")
            ret.Add("Л", "L")
            ret.Add("М", "M")
            ret.Add("Н", "N")
            ret.Add("О", "O")
            ret.Add("П", "P")
            ret.Add("Р", "R")
            ret.Add("С", "S")
            ret.Add("Т", "T")
            ret.Add("У", "U")
            ret.Add("Ф", "F")
            ret.Add("Х", "KH")
            ret.Add("Ц", "TS")
            ret.Add("Ч", "CH")
            ret.Add("Ш", "SH")
            ret.Add("Щ", "SHCH")
            ret.Add("Ъ", "ʺ")
            ret.Add("Ы", "Y")
            ret.Add("Ь", "")
            ret.Add("Э", "E")
            ret.Add("Ю", "YU")
            ret.Add("Я", "YA")
        ElseIf input = "ISO1995" Then
            ret.Add("А", "A")
            ret.Add("Б", "B")
            ret.Add("В", "V")
            ret.Add("Г", "G")
            ret.Add("Ґ", "G̀")
            ret.Add("Д", "D")
            ret.Add("Е", "E")
            ret.Add("Ё", "Ë")
            ret.Add("Є", "Ê")
            ret.Add("Ж", "Ž")
            ret.Add("З", "Z")
            ret.Add("И", "I")
            ret.Add("І", "Ì")
            ret.Add("Ї", "Ï")
            ret.Add("Й", "J")
            ret.Add("К", "K")
            ret.Add("Л", "L")
            ret.Add("М", "M")
            ret.Add("Н", "N")
            ret.Add("О", "O")
            ret.Add("П", "P")
            ret.Add("Р", "R")
            ret.Add("С", "S")
            ret.Add("Т", "T")
            ret.Add("У", "U")
            ret.Add("Ф", "F")
            ret.Add("Х", "H")
            ret.Add("Ц", "C")
            ret.Add("Ч", "Č")
            ret.Add("Ш", "Š")
            ret.Add("Щ", "Ŝ")
            ret.Add("Ъ", """")
            ret.Add("Ы", "Y")
            ret.Add("Ь", "'")
            ret.Add("Э", "È")
            ret.Add("Ю", "Û")
            ret.Add("Я", "Â")
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Returns True when the uppercased input contains at least one listed letter. The list leaves
    ''' out Cyrillic capitals that look like Latin ones, such as А, Е, О, С and Р, so a word written
    ''' only with those, like "СОК", returns False.
    ''' </summary>
    Public Function isCyrillic(ByVal input As String) As Boolean
        Dim cyrillicChars() As Char = {"Б", "Г", "Д", "Ж", "З", "И", "Й", "Л", "П", "У", "Ф", "Ц", "Ч", "Ш", "Щ", "Ы", "Ъ", "Ь", "Э", "Ю", "Я"}
        If input.ToUpper.IndexOfAny(cyrillicChars) <> -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Queries the Bing News endpoint once per market and gathers up to 50 items per market into
    ''' one list. The name is quoted as an exact phrase, forename first when given. When
    ''' negativeOnly is set, the phrase is ANDed with an OR group of that market's negative words.
    ''' Items whose URL is already in the list, or that match an excluded site, are dropped, so
    ''' duplicates across markets keep their first occurrence.
    ''' </summary>
    Private Function collectNews(ByVal nom As String, ByVal prenom As String, ByVal negativeOnly As Boolean, ByVal marches As List(Of String)) As List(Of News)
        Dim ret As New List(Of News)
        ' nom has & turned into + and single quotes doubled before it enters the query; prenom is
        ' used as given.
        nom = nom.Replace("&", "+")
        nom = nom.Replace("'", "''")
        ' Exclusion is a case-insensitive substring test on the whole address, so "linkedin" drops
        ' any URL containing that word in host or path.
        Dim NewsSiteExcluded() As String = "facebook.com;wikipedia.org;linkedin;google.com;people.com;youtube.com".Split(";")

        Dim s_bing_news_address As String = System.Configuration.ConfigurationManager.AppSettings("BingNewsAddress")

        ' The subscription key is kept reversed in configuration and is restored with StrReverse
        ' before being sent in the Ocp-Apim-Subscription-Key header.
        Dim BingId As String = StrReverse(System.Configuration.ConfigurationManager.AppSettings("BingId"))

        Dim searchClient As New System.Net.WebClient
        searchClient.Encoding = System.Text.Encoding.UTF8
        searchClient.Headers.Add("Ocp-Apim-Subscription-Key", BingId)

        'REM Choose between positive or negative news
        Dim TagForNews As String
        If negativeOnly Then
            TagForNews = "NEGATIVE NEWS"
        Else
            TagForNews = "ALL NEWS"
        End If
        ' Each market gets its own request, and the query is rebuilt per market because the
        ' negative words differ by language.
        For Each market As String In marches
            Dim Negativewords As List(Of String) = getNegativeWords(market)
            Dim negativestring As String
            Dim first As Boolean
            For Each word As String In Negativewords
                If first Then negativestring &= " OR "
                negativestring &= """" & word & """"
                first = True

            Next

            'loop purposes
            Dim s_query As String
            ' count 50 with offset 0 asks for a single page; no further pages are fetched.
            Dim s_count As String = "50"
            Dim s_offset As String = "0"
            Dim s_parameters As String
            Dim s_address As String

            'REM Choose positive or negative news: either user input only the name or he goes for negative only
            If prenom <> String.Empty Then
                s_query = ("""" & prenom & " " & nom & """").TrimEnd
            Else
                s_query = ("""" & nom & """").TrimEnd
            End If

            If negativeOnly Then
                ' Example: forename Jean, name Dupont, market en-US gives "Jean Dupont" AND
                ' ("crime" OR "fraud" OR ... OR "terrorist") before URL encoding.
                s_query &= " AND (" & negativestring & ")"
            End If

            'REM Prepare the generic queries for WEB, IMAGE and NEWS

            s_query = System.Web.HttpUtility.UrlEncode(s_query) 'UrlEncode is used to replace characters that are not valid in a URL with the percent-encoding (%) character.
            Dim s_mkt As String = System.Web.HttpUtility.UrlEncode(market)
            s_parameters = ("q=" & s_query & "&mkt=" & s_mkt & "&count=" & s_count + "&offset=" & s_offset)
            s_address = s_bing_news_address & s_parameters
            'REM Launch the NEWS query
            'and check the results
            Try

                ' A failed request or parse is logged and the caller gets "Service unavailable".
                Dim sResult As String = searchClient.DownloadString(s_address)
                ' The reply must be a JSON object or the cast throws; a reply without a value
                ' array adds nothing for this market.
                Dim jsonObject As Newtonsoft.Json.Linq.JObject = CType(JsonConvert.DeserializeObject(sResult), Newtonsoft.Json.Linq.JObject)

                If jsonObject("value") IsNot Nothing Then
                    Dim jsonArray As Newtonsoft.Json.Linq.JArray = CType(jsonObject("value"), Newtonsoft.Json.Linq.JArray)
                    For Each itemNews As Newtonsoft.Json.Linq.JToken In jsonArray
                        Dim myAddress As String
                        Dim myTitle As String
                        Dim myExtract As String
                        Dim myPublishDate As Date

                        myTitle = (itemNews("name").ToString)
                        myExtract = (itemNews("description").ToString)

                        ' Passing the URL through Uri puts it in canonical form, so duplicate
                        ' checks compare normalized addresses; a URL that Uri rejects throws and
                        ' ends the whole call.
                        Dim itemUri As New Uri(itemNews("url").ToString)
                        myAddress = itemUri.ToString
                        ' Every item must carry a provider array. A missing one throws, and the
                        ' catch reports the service as unavailable.
                        Dim publisher As String = itemNews("provider")(0)("name").ToString
                        ' datePublished is converted from text by VB's implicit Date conversion;
                        ' text it cannot parse throws and aborts all markets.
                        myPublishDate = (itemNews("datePublished").ToString)
                        Dim dejaPresente As Boolean = False
                        ' The duplicate scan is linear over everything collected so far, including
                        ' results from earlier markets.
                        For Each n As News In ret
                            If n.Address = myAddress Then dejaPresente = True
                        Next
                        For Each site As String In NewsSiteExcluded
                            If myAddress.ToUpper.Contains(site.ToUpper) Then
                                dejaPresente = True
                            End If
                        Next
                        If dejaPresente = False Then
                            Dim e As New News
                            e.Title = myTitle
                            e.Extract = myExtract
                            e.PublishDate = myPublishDate
                            e.Address = myAddress
                            e.Publisher = publisher
                            e.Tag = TagForNews
                            ret.Add(e)
                        End If
                    Next
                End If
            Catch ex As Exception
                mylog.Error("Could not call Bing News Webservice {0}", ex.Message.ToString)
                ' The caught exception's message is only logged, and items gathered for earlier
                ' markets are lost because the exception leaves the method.
                Throw New Exception("Service unavailable")
            End Try
        Next
        Return ret
    End Function


    ''' <summary>
    ''' Follows the same flow as collectNews against the web search endpoint read from BingAddress,
    ''' reading webPages.value and keeping title, snippet and address without date or publisher. All
    ''' Articles from one call share one tag. It is NEGATIVE when negativeOnly is set, otherwise
    ''' JobRelated when AdditionalString is given, otherwise Neutral. negativeOnly therefore wins
    ''' even if AdditionalString is also passed.
    ''' </summary>
    Private Function collectArticles(ByVal nom As String, ByVal prenom As String, ByVal negativeOnly As Boolean, ByVal marches As List(Of String), Optional ByVal AdditionalString As String = "") As List(Of Article)
        Dim ret As New List(Of Article)
        nom = nom.Replace("&", "+")
        nom = nom.Replace("'", "''")
        Dim WebSiteExcluded() As String = "facebook.com;wikipedia.org;linkedin;google.com;people.com;youtube.com".Split(";")

        Dim TagForWeb As String
        If negativeOnly Then
            TagForWeb = "NEGATIVE"
        Else
            If AdditionalString <> String.Empty Then
                TagForWeb = "JobRelated"
            Else
                TagForWeb = "Neutral"
            End If

        End If
        Dim s_bing_web_address As String = System.Configuration.ConfigurationManager.AppSettings("BingAddress")

        Dim BingId As String = StrReverse(System.Configuration.ConfigurationManager.AppSettings("BingId"))

        Dim searchClient As New System.Net.WebClient
        searchClient.Encoding = System.Text.Encoding.UTF8
        searchClient.Headers.Add("Ocp-Apim-Subscription-Key", BingId)

        'REM Choose between positive or negative news
        For Each market As String In marches
            Dim Negativewords As List(Of String) = getNegativeWords(market)
            Dim negativestring As String
            Dim first As Boolean
            For Each word As String In Negativewords
                If first Then negativestring &= " OR "
                negativestring &= """" & word & """"
                first = True

            Next

            'loop purposes
            Dim s_query As String
            Dim s_count As String = "50"
            Dim s_offset As String = "0"
            Dim s_parameters As String
            Dim s_address As String

            'REM Choose positive or negative news: either user input only the name or he goes for negative only
            If prenom <> String.Empty Then
                s_query = ("""" & prenom & " " & nom & """").TrimEnd
            Else
                s_query = ("""" & nom & """").TrimEnd
            End If

            If negativeOnly Then
                s_query &= " AND (" & negativestring & ")"
            End If
            If AdditionalString <> "" Then
                ' AdditionalString is appended with no separator, so the caller must supply its
                ' own leading space or operator, e.g. " AND (director OR manager)".
                s_query &= AdditionalString
            End If

            'REM Prepare the generic queries for WEB, IMAGE and NEWS

            s_query = System.Web.HttpUtility.UrlEncode(s_query) 'UrlEncode is used to replace characters that are not valid in a URL with the percent-encoding (%) character.
            Dim s_mkt As String = System.Web.HttpUtility.UrlEncode(market)
            s_parameters = ("q=" & s_query & "&mkt=" & s_mkt & "&count=" & s_count + "&offset=" & s_offset)
            s_address = s_bing_web_address & s_parameters
            'REM NOW LAUNCH THE WEB QUERY
            'and check the results
            Try

                Dim sResult As String = searchClient.DownloadString(s_address)
                Dim jsonObject As Newtonsoft.Json.Linq.JObject = CType(JsonConvert.DeserializeObject(sResult), Newtonsoft.Json.Linq.JObject)
                ' A reply without webPages, or without its value array, adds nothing for that
                ' market instead of failing.
                If jsonObject("webPages") IsNot Nothing AndAlso jsonObject("webPages")("value") IsNot Nothing Then
                    Dim jsonArray As Newtonsoft.Json.Linq.JArray = CType(jsonObject("webPages")("value"), Newtonsoft.Json.Linq.JArray)
                    For Each itemweb As Newtonsoft.Json.Linq.JToken In jsonArray
                        Dim myAddress As String
                        Dim myTitle As String
                        Dim myExtract As String

                        myTitle = (itemweb("name").ToString)
                        myExtract = (itemweb("snippet").ToString)

                        Dim itemUri As New Uri(itemweb("url").ToString)
                        myAddress = itemUri.ToString
                        Dim dejaPresente As Boolean = False
                        For Each n As Article In ret
                            If n.Address = myAddress Then dejaPresente = True
                        Next
                        For Each site As String In WebSiteExcluded
                            If myAddress.ToUpper.Contains(site.ToUpper) Then
                                dejaPresente = True
                            End If
                        Next
                        If dejaPresente = False Then
                            Dim e As New Article
                            e.Title = myTitle
                            e.Extract = myExtract
                            e.Address = myAddress
                            e.Tag = TagForWeb
                            ret.Add(e)
                        End If
                    Next
                End If
            Catch ex As Exception
                mylog.Error("Could not call Bing Webservice {0}", ex.Message.ToString)
                Throw New Exception("Service unavailable")
            End Try
        Next
        Return ret
    End Function


#Region "Calcul Checksum"
    ''' <summary>
    ''' Computes a single check digit. Each character gets a value from the table and is weighted 7,
    ''' 3, 1 in turn, and the last decimal digit of the sum is returned. Any character outside the
    ''' table, such as a space, hyphen or accented letter, makes the result -1, though the loop
    ''' still runs to the end. Empty input returns 0.
    ''' </summary>
    Public Function calculateCheckSum(input As String) As Integer
        Dim valeurs As New Dictionary(Of String, Integer)
        ' '<' and '?' count as 0, like the digit 0. Digits keep their face value and A to Z run
        ' from 10 to 35.
        valeurs.Add("<", 0)
        valeurs.Add("?", 0)
        valeurs.Add("0", 0)
        valeurs.Add("1", 1)
        valeurs.Add("2", 2)
        valeurs.Add("3", 3)
        valeurs.Add("4", 4)
        valeurs.Add("5", 5)
        valeurs.Add("6", 6)
        valeurs.Add("7", 7)
        valeurs.Add("8", 8)
        valeurs.Add("9", 9)
        valeurs.Add("A", 10)
        valeurs.Add("B", 11)
        valeurs.Add("C", 12)
        valeurs.Add("D", 13)
        valeurs.Add("E", 14)
        valeurs.Add("F", 15)
        valeurs.Add("G", 16)
        valeurs.Add("H", 17)
        valeurs.Add("I", 18)
        valeurs.Add("J", 19)
        valeurs.Add("K", 20)
        valeurs.Add("L", 21)
        valeurs.Add("M", 22)
        valeurs.Add("N", 23)
        valeurs.Add("O", 24)
        valeurs.Add("P", 25)
        valeurs.Add("Q", 26)
        valeurs.Add("R", 27)
        valeurs.Add("S", 28)
        valeurs.Add("T", 29)
        valeurs.Add("U", 30)
        valeurs.Add("V", 31)
        valeurs.Add("W", 32)
        valeurs.Add("X", 33)
        valeurs.Add("Y", 34)
        valeurs.Add("Z", 35)
        input = input.ToUpper
        Dim hasError As Boolean
        Dim checksum As Integer
        ' weight is incremented before use, so the first character has weight 3 (multiplier 7),
        ' the second 4 (multiplier 3), the third 5 (multiplier 1), and the cycle repeats. Example:
        ' "AB1" gives 10×7 + 11×3 + 1×1 = 104, so the digit is 4.
        Dim weight As Integer = 2
        For Each c As Char In input.ToCharArray()
            weight += 1
            If valeurs.ContainsKey(c.ToString) Then
                Dim valeur As Integer = valeurs(c.ToString)
                If weight Mod 3 = 0 Then
                    valeur *= 7
                ElseIf weight Mod 3 = 1 Then
                    valeur *= 3
                Else
                    valeur *= 1
                End If
                checksum += valeur
            Else
                hasError = True
            End If
        Next
        Dim checksString As String = checksum.ToString
        ' Taking the last character of the decimal sum is the same as the sum modulo 10; every
        ' table value is non-negative, so the sum never has a minus sign and this character is
        ' always a digit.
        Dim ret As Integer = CInt(Mid(checksString, checksString.Length, 1))
        If hasError Then
            ret = -1
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Concatenates the Depart column of every row in dtCharacteresRemplaces into one character
    ''' array. A multi-character Depart value contributes each of its characters, and repeats are
    ''' kept.
    ''' </summary>
    Private Function getCharacteresRemplaces() As Char()
        Dim ret As String
        For Each r As DataRow In dtCharacteresRemplaces.Rows
            ret &= r("Depart").ToString
        Next
        Return ret.ToCharArray
    End Function

    ''' <summary>
    ''' Maps a language code, compared case-insensitively, to a one-element market list: FR gives
    ''' fr-FR, DE gives de-DE, and anything else, including an empty string, gives en-US.
    ''' </summary>
    Public Function getBingMarkets(ByVal langue As String) As List(Of String)
        Dim resultat As New List(Of String)
        If langue.ToUpper = "FR" Then
            resultat.Add("fr-FR")
        ElseIf langue.ToUpper = "DE" Then
            resultat.Add("de-DE")
        Else
            resultat.Add("en-US")
        End If
        Return resultat
    End Function
    ''' <summary>
    ''' Chooses terms by substring on the uppercased market, so "fr-CA" gets the French list and
    ''' "en-GB" the English one. A market matching none of EN-, FR- or DE- returns an empty list.
    ''' The English and French lists hold ten words each and the German list eight; multi-word terms
    ''' are quoted as phrases by the callers.
    ''' </summary>
    Public Function getNegativeWords(ByVal market As String) As List(Of String)
        Dim ret As New List(Of String)
        If market.ToUpper.Contains("EN-") Then
            ret.Add("crime")
            ret.Add("fraud")
            ret.Add("money laundering")
            ret.Add("bribery")
            ret.Add("narcotics")
            ret.Add("corruption")
            ret.Add("convicted")
            ret.Add("jailed")
            ret.Add("embezzelment")
            ret.Add("terrorist")
        End If
        If market.ToUpper.Contains("FR-") Then
            ret.Add("fraude")
            ret.Add("blanchiment argent")
            ret.Add("corruption")
            ret.Add("condamné")
            ret.Add("garde à vue")
            ret.Add("emprisonné")
            ret.Add("escroquerie")
            ret.Add("crime")
            ret.Add("trafic drogue")
            ret.Add("terroriste")
        End If

        If market.ToUpper.Contains("DE-") Then
            ret.Add("Geldwäsch")
            ret.Add("Betrug")
            ret.Add("Korruption")
            ret.Add("verurteilt")
            ret.Add("Schwindel")
            ret.Add("Gefängnis")
            ret.Add("Drogenhandel")
            ret.Add("terrorist")
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns defaultReturnValue when input is Nothing, DBNull or a Json.NET JValue holding null,
    ''' so database fields and parsed JSON tokens can be read the same way; anything else is
    ''' returned as is. The type test is exact, so a subclass of JValue holding null is returned
    ''' rather than replaced.
    ''' </summary>
    Public Function estNull(input As Object, defaultReturnValue As Object) As Object
        If input IsNot Nothing AndAlso input IsNot System.DBNull.Value Then
            If input.GetType Is GetType(Newtonsoft.Json.Linq.JValue) AndAlso CType(input, Newtonsoft.Json.Linq.JValue).Value Is Nothing Then
                Return defaultReturnValue
            End If
            Return input
        End If
        Return defaultReturnValue
    End Function


    Private Function createSqlCondition(ByVal noms As List(Of Num), ByVal limite As Double) As String
        Dim i As Integer
        Dim hashParameters, scoreConditions As String
        Dim op As String
        For Each n As Num In noms
            i += 1
            If i > 1 Then op = "," Else op = ""
            hashParameters &= op & "@Hash" & i
            ' The limit is formatted with the invariant culture so the decimal separator is a dot
            ' whatever the server culture; a comma there would break the SQL.
            scoreConditions &= " OR FastensteinCorrectedScore(@Nom" & i & ",Nom)>" & limite.ToString(Globalization.CultureInfo.InvariantCulture)

        Next
        Return " NomHash1 in (" & hashParameters & ")" & scoreConditions
    End Function

    Private Sub createCmdParameters(ByVal noms As List(Of Num), ByRef cmdinput As SQLite.SQLiteCommand)
        Dim i As Integer
        For Each n As Num In noms
            i += 1
            cmdinput.Parameters.AddWithValue("@Nom" & i, n.Nom)
            cmdinput.Parameters.AddWithValue("@Hash" & i, If(n.HashPrincipal, String.Empty))
        Next
    End Sub
#End Region

End Class

#Region "Classes for result"
''' <summary>
''' Personne, Societe and FullName are plain field holders that pair Num values with integer
''' HitValue fields and a HitValueTotal.
''' </summary>
Public Class Personne
    Public Nom As Num
    Public HitValueNom As Integer
    Public NomsIntermediaires As List(Of Num)
    Public HitValueNomsIntermediaires As Integer
    Public Prenom As Num
    Public HitValuePrenom As Integer
    Public PrenomsIntermediaires As List(Of Num)
    Public HitValuePrenomsIntermediaires As Integer
    Public HitValueTotal As Integer

End Class
Public Class Societe
    Public Nom As Num
    Public HitValueNom As Integer
    Public NomsIntermediaires As List(Of Num)
    Public HitValueNomsIntermediaires As Integer
    Public HitValueTotal As Integer

End Class
Public Class FullName
    Public Nom As Num
    Public HitValueNom As Integer
    Public NomsIntermediaires As List(Of Num)
    Public HitValueNomsIntermediaires As Integer
    Public HitValueTotal As Integer

End Class
Public Class Num
    Public Nom As String
    Public NomSaisi As String
    Public HashPrincipal As String
    Public HasHashSecondaire As Boolean
    Public HashSecondaire As String

End Class

''' <summary>
''' collectNews sets Tag to NEGATIVE NEWS or ALL NEWS, and every field is filled from one Bing news
''' item.
''' </summary>
Public Class News
    Public Title As String
    Public PublishDate As Date
    Public Address As String
    Public Publisher As String
    Public Extract As String
    Public Tag As String 'allow to qualify the type of news added by user
End Class

''' <summary>
''' collectArticles sets Tag to NEGATIVE, JobRelated or Neutral.
''' </summary>
Public Class Article
    Public Title As String
    Public Extract As String
    Public Address As String
    Public Tag As String 'allow to qualify the type of news added by user
End Class
Public Class RiskElement
    Public RiskName As String
    Public Explanation As String
End Class

''' <summary>
''' RiskElements starts as an empty list, so callers can add to it at once, while HitsOnLists stays
''' Nothing until assigned; PersonRiskScore and CompanyRiskScore follow the same pattern.
''' </summary>
Public Class CardRiskScore
    Public HolderName As String
    Public HolderForeName As String
    Public Cardnumber As String
    Public CardType As String
    Public IsPrepaid As String
    Public IssuerName As String
    Public IssuerIndustry As String
    Public CardHolderHasHits As Boolean
    Public CardCountry As String
    Public ScoreIssuerIndustry As Integer
    Public ScoreIsPrepaid As Integer
    Public ScoreCardCountry As String
    Public ScoreAml As Integer
    Public RiskAml As String
    Public RiskElements As New List(Of RiskElement)
    Public HitsOnLists As List(Of Hit)

End Class



Public Class PersonRiskScore
    Public Name As String
    Public Forename As String
    Public Residence As String
    Public NeutralCountry As String
    Public PersonHasHits As Boolean
    Public ScoreAml As Integer
    Public RiskAml As String
    Public RiskElements As New List(Of RiskElement)
    Public HitsOnLists As List(Of Hit)
End Class

''' <summary>
''' Extends PersonRiskScore with article and news lists typed like the results of collectArticles
''' and collectNews; all three lists start as Nothing.
''' </summary>
Public Class PersonExtendedRiskScore
    Inherits PersonRiskScore
    Public JobArticles As List(Of Article)
    Public NegativeArticles As List(Of Article)
    Public NegativeNews As List(Of News)
End Class
Public Class Job
    Public Position As String
    Public Company As String
End Class
Public Class CompanyRiskScore
    Public Name As String
    Public Residence As String
    Public NeutralCountry As String
    Public CompanyHasHits As Boolean
    Public ScoreAml As Integer
    Public RiskAml As String
    Public RiskElements As New List(Of RiskElement)
    Public HitsOnLists As List(Of Hit)
    Public CompaniesFound As List(Of CompanyInformation)
End Class
#End Region
