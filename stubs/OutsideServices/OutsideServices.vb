' Stand-in for the outside web services that namecheck calls and that cannot be reached here:
' the card BIN lookup, OpenCorporates' company search, Bing web and news search, Bing translator
' and the Face API. One HTTP listener on 127.0.0.1 answers only the requests and fields that the
' service reads, computed from each request and from the data file given as second argument.
' Usage: OutsideServices <port> <data.json>
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions

Module OutsideServices
    Private donnees As JsonNode

    Sub Main(args As String())
        donnees = JsonNode.Parse(IO.File.ReadAllText(args(1)))
        Dim ecoute As New HttpListener
        ecoute.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        ecoute.Start()
        While True
            Dim contexte As HttpListenerContext = ecoute.GetContext()
            Try
                repondre(contexte)
            Catch ex As Exception
                contexte.Response.StatusCode = 500
            End Try
            contexte.Response.Close()
        End While
    End Sub

    Private Sub repondre(contexte As HttpListenerContext)
        Dim requete As HttpListenerRequest = contexte.Request
        Dim chemin As String = requete.Url.AbsolutePath
        Dim corps As New IO.MemoryStream
        requete.InputStream.CopyTo(corps)
        Dim reponse As JsonNode = Nothing
        If chemin.StartsWith("/bin/") Then
            reponse = carte(chemin.Substring(5))
        ElseIf chemin = "/companies/search" Then
            reponse = societes(requete.QueryString("q"), requete.QueryString("jurisdiction_code"))
        ElseIf chemin = "/news/search" Then
            reponse = New JsonObject From {{"value", pages(requete.QueryString("q"), "news")}}
        ElseIf chemin = "/search" Then
            reponse = New JsonObject From {{"webPages", New JsonObject From {{"value", pages(requete.QueryString("q"), "web")}}}}
        ElseIf chemin = "/translate" Then
            reponse = traduire(JsonNode.Parse(corps.ToArray())(0)("Text").GetValue(Of String)())
        ElseIf chemin.EndsWith("/detect") Then
            reponse = detecter(corps.ToArray())
        ElseIf chemin.EndsWith("/verify") Then
            reponse = verifier(Encoding.UTF8.GetString(corps.ToArray()))
        End If
        If reponse Is Nothing Then
            contexte.Response.StatusCode = 404
        Else
            Dim octets As Byte() = Encoding.UTF8.GetBytes(reponse.ToJsonString())
            contexte.Response.ContentType = "application/json"
            contexte.Response.OutputStream.Write(octets, 0, octets.Length)
        End If
    End Sub

    ' The card whose BIN prefix the number starts with; Nothing (404) for an unknown BIN.
    Private Function carte(numero As String) As JsonNode
        For Each plage As JsonNode In donnees("cards").AsArray()
            If numero.StartsWith(plage("prefix").GetValue(Of String)()) Then Return plage("answer").DeepClone()
        Next
        Return Nothing
    End Function

    ' Companies of the jurisdiction whose name holds every word of the query.
    Private Function societes(q As String, juridiction As String) As JsonNode
        Dim trouvees As New JsonArray
        Dim mots As String() = q.ToUpper().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        For Each societe As JsonNode In donnees("companies").AsArray()
            Dim nom As String = societe("name").GetValue(Of String)().ToUpper()
            If societe("jurisdiction_code").GetValue(Of String)() = juridiction AndAlso mots.All(Function(m) nom.Contains(m)) Then
                trouvees.Add(New JsonObject From {{"company", societe.DeepClone()}})
            End If
        Next
        Return New JsonObject From {{"results", New JsonObject From {{"companies", trouvees}}}}
    End Function

    ' Pages of a kind that hold the quoted name, one of the other quoted words when there are
    ' any, and every unquoted word, as in "JEAN DUPONT" AND ("fraud" OR "crime") AND (Bank).
    Private Function pages(q As String, genre As String) As JsonArray
        Dim citations As List(Of String) = Regex.Matches(q, """([^""]*)""").Select(Function(m) m.Groups(1).Value.ToUpper()).ToList()
        Dim reste As String() = Regex.Replace(Regex.Replace(q, """[^""]*""", " "), "\b(AND|OR)\b|[()]", " ").ToUpper().Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim resultat As New JsonArray
        For Each page As JsonNode In donnees("pages").AsArray()
            Dim texte As String = (page("name").GetValue(Of String)() & " " & If(page("description"), page("snippet")).GetValue(Of String)()).ToUpper()
            If page("kind").GetValue(Of String)() = genre AndAlso texte.Contains(citations(0)) _
                AndAlso (citations.Count = 1 OrElse citations.Skip(1).Any(Function(c) texte.Contains(c))) _
                AndAlso reste.All(Function(m) texte.Contains(m)) Then
                Dim copie As JsonObject = page.DeepClone().AsObject()
                copie.Remove("kind")
                resultat.Add(copie)
            End If
        Next
        Return resultat
    End Function

    ' Cyrillic letters are written in Latin ones; the language is Russian when the text has any.
    Private Function traduire(texte As String) As JsonNode
        Dim cyrillique As String = "АБВГДЕЁЖЗИЙКЛМНОПРСТУФХЦЧШЩЪЫЬЭЮЯ"
        Dim latin As String() = {"A", "B", "V", "G", "D", "E", "E", "ZH", "Z", "I", "Y", "K", "L", "M", "N", "O", "P", "R", "S", "T", "U", "F", "KH", "TS", "CH", "SH", "SHCH", "", "Y", "", "E", "YU", "YA"}
        Dim sortie As New StringBuilder
        Dim lettres, lettresCyrilliques As Integer
        For Each c As Char In texte
            Dim position As Integer = cyrillique.IndexOf(Char.ToUpper(c))
            If Char.IsLetter(c) Then lettres += 1
            If position >= 0 Then
                lettresCyrilliques += 1
                sortie.Append(If(Char.IsUpper(c), latin(position), latin(position).ToLower()))
            Else
                sortie.Append(c)
            End If
        Next
        Dim langue As String = If(lettresCyrilliques > 0, "ru", "en")
        Dim score As Double = If(lettresCyrilliques > 0, lettresCyrilliques / lettres, 1.0)
        Return New JsonArray(New JsonObject From {
            {"detectedLanguage", New JsonObject From {{"language", langue}, {"score", score}}},
            {"translations", New JsonArray(New JsonObject From {{"text", sortie.ToString()}, {"to", "en"}})}})
    End Function

    ' One face per non-empty picture, identified and described by the picture's MD5: the same
    ' picture gives the same face.
    Private Function detecter(image As Byte()) As JsonNode
        If image.Length = 0 Then Return New JsonArray
        Dim h As Byte() = MD5.HashData(image)
        Return New JsonArray(New JsonObject From {
            {"faceId", New Guid(h).ToString()},
            {"faceAttributes", New JsonObject From {
                {"gender", If(h(0) Mod 2 = 0, "male", "female")},
                {"age", 18 + h(1) Mod 60},
                {"emotion", New JsonObject From {{"fear", h(2) / 255}}},
                {"noise", New JsonObject From {{"value", h(3) / 255}}}}}})
    End Function

    ' Identical when both face ids are the same; the confidence is the share of equal characters.
    Private Function verifier(corps As String) As JsonNode
        Dim id1 As String = Regex.Match(corps, "faceId1'\s*:\s*'([^']*)'").Groups(1).Value
        Dim id2 As String = Regex.Match(corps, "faceId2'\s*:\s*'([^']*)'").Groups(1).Value
        Dim egaux As Integer = Enumerable.Range(0, Math.Min(id1.Length, id2.Length)).Count(Function(i) id1(i) = id2(i))
        Return New JsonObject From {{"isIdentical", id1 = id2}, {"confidence", egaux / Math.Max(1, Math.Max(id1.Length, id2.Length))}}
    End Function
End Module
