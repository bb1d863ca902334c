Imports System.ServiceModel
Imports ClosedXML.Excel
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Web.Script.Serialization
Imports System.Web
Imports Jaro2
Imports System.Security.Cryptography
Imports Fastenshtein
Imports System.Runtime.Caching
Imports NLog
Imports System.Configuration
Imports System.Web.Hosting

Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text

Partial Public Class Namecheck


    ' The global.asax.vb will initialise both of the PEP/Sanction list and Interpol at Application_Start in the ConnGlobalPep and ConnGlobal variables/connectionstrings

#Region "New ==> OFFERED Methods"

    ''' <summary>
    ''' Score given to every hit fetched directly by its list number: such a lookup is an exact
    ''' match, not a fuzzy one.
    ''' </summary>
    Const ScoreExact As Integer = 100


    'Moved from Global_asax. Note: keep in Global_asax ApplicationStart: for error reporting
    Public Function CreatingNameCheckExcelReport(ByVal nom As String, ByVal prenom As String, ByVal isPerson As Boolean, ByVal isFullName As Boolean, ByVal probabilite As Double,
                                                 ByVal dteBegin As DateTime, ByVal language As String,
                                                 ByVal checkSanctions As String, ByVal checkPeps As String, ByVal checkInterpol As String,
                                                 ByVal code As String) As Byte()

        ' The setting text is converted to Boolean. It decides whether the access code is checked
        ' against the key database.
        Dim IsProduction As Boolean = ConfigurationManager.AppSettings.Item("IsProduction")

        Dim isAuthorised As Boolean
        ' Outside production every request is authorised without a database call. In production,
        ' checkCode decides, and it returns True on its own when IsInternalWebservice is set.
        If IsProduction Then isAuthorised = checkCode(code) Else isAuthorised = True

        ' If this fails, the method ends by throwing "Invalid Code" below, so a caller gets an
        ' exception rather than an empty workbook.
        If isAuthorised = True OrElse IsProduction = False Then

            ' A fresh GUID names the working copy of the template, so concurrent requests each
            ' write to their own file in App_Data.
            Dim id As String = Guid.NewGuid().ToString()

            ' These names match the table names read back from the GetNames result. The empty
            ' tables are replaced once that result arrives.
            Dim sanctionlist As New DataTable("SanctionsList")
            Dim peplist As New DataTable("PEPsList")
            Dim interpol As New DataTable("InterpolList")


            'Modified to create an Excel file, not a pdfreport: 20150509
            ' <returns> ResulatsDataSet containing 3 rows into 3 datatables: (1 Sanction, 1 Pep list and 1 Interpol list)</returns>
            Dim resultats As New DataSet

            ' Both branches make the same call. The one probabilite value is passed in all three
            ' threshold positions, with "*" for both filter arguments.
            If probabilite > 98 And isPerson = True Then
                resultats = GetNames(nom, prenom, isPerson, isFullName, probabilite, probabilite, probabilite, "*", "*", dteBegin, checkSanctions, checkPeps, checkInterpol)
            Else
                resultats = GetNames(nom, prenom, isPerson, isFullName, probabilite, probabilite, probabilite, "*", "*", dteBegin, checkSanctions, checkPeps, checkInterpol)
            End If

            Dim wb As XLWorkbook

            ' Persons and companies use different templates and sheet layouts. The template file
            ' name is the configured base name plus the language plus ".xlsx", e.g. base
            ' "PersonReport" and language "FR" give "PersonReportFR.xlsx".
            If isPerson = True Then
                My.Computer.FileSystem.CopyFile(HostingEnvironment.MapPath("App_Data/") & ConfigurationManager.AppSettings.Item("PersonExcelReport") & language.ToString & ".xlsx",
                                         HostingEnvironment.MapPath("App_Data/") & id & ".xlsx")

                ' DataSet.Tables returns Nothing for a missing name, so GetNames must supply all
                ' three tables or the Rows.Count calls below throw.
                sanctionlist = resultats.Tables("SanctionsList")
                peplist = resultats.Tables("PEPsList")
                interpol = resultats.Tables("InterpolList")


                ' getBingMarkets yields exactly one market: FR and DE map to their own market and
                ' everything else to en-US.
                Dim markets As List(Of String) = getBingMarkets(language)

                Dim negativeArticles As New List(Of Article)
                ' For the internal web service no search calls are made and both lists stay empty.
                ' Otherwise a failed Bing call throws "Service unavailable", which leaves this
                ' method.
                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then
                    ' Web articles are fetched with negativeOnly True, so the query is the name
                    ' AND any of the market's negative words. Every article gets the NEGATIVE tag.
                    negativeArticles = collectArticles(nom, prenom, True, markets, "")
                End If

                Dim mediaNews As New List(Of News)
                ' News is fetched with negativeOnly False: the query is only the quoted name, and
                ' every item is tagged ALL NEWS.
                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then mediaNews = collectNews(nom, prenom, False, markets)

                ' The workbook is opened from the per-request copy, so the template in App_Data is
                ' never modified.
                wb = New XLWorkbook(HostingEnvironment.MapPath("App_Data/") & id & ".xlsx")

                ' InputData cells sit at fixed positions the person template expects. The company
                ' branch uses different rows because its sheet has no forename row.
                Dim wsData As IXLWorksheet = wb.Worksheet("InputData")
                wsData.Cell(9, 2).Value = nom
                wsData.Cell(10, 2).Value = prenom
                wsData.Cell(14, 2).Value = dteBegin
                wsData.Cell(15, 2).Value = Date.Today
                wsData.Cell(18, 2).Value = sanctionlist.Rows.Count
                wsData.Cell(19, 2).Value = peplist.Rows.Count
                wsData.Cell(20, 2).Value = interpol.Rows.Count

                Dim ws1 As IXLWorksheet
                ws1 = wb.Worksheet("Sanction")

                ' The row counter starts at 1 and is incremented before each write, so data begins
                ' on row 2 and row 1 keeps the template headers. Each list sheet below follows the
                ' same pattern.
                Dim currentCell As Integer = 1
                For Each row As DataRow In sanctionlist.Rows

                    currentCell += 1
                    ws1.Cell(currentCell, 1).Value = row("UID")
                    ' Null name parts and nationality are shown as "UNKNOWN" rather than left
                    ' blank.
                    ws1.Cell(currentCell, 2).Value = If(row("Nom") Is DBNull.Value, "UNKNOWN", row("Nom").ToString)
                    ws1.Cell(currentCell, 3).Value = If(row("Prenom") Is DBNull.Value, "UNKNOWN", row("Prenom").ToString)
                    ' Columns are written out of order, but each cell is independent, so the order
                    ' of the statements does not matter.
                    ws1.Cell(currentCell, 5).Value = row("Source")
                    ws1.Cell(currentCell, 4).Value = If(row("Nationalite") Is DBNull.Value, "UNKNOWN", row("Nationalite").ToString)
                    ws1.Cell(currentCell, 6).Value = If(row("Reason") Is DBNull.Value, "UNKNOWN", row("Reason").ToString) ' SubSource2-6 for Peps, Office for Interpol
                    ws1.Cell(currentCell, 7).Value = row("scoreRelatif")
                    ' A null LastUpdate is replaced by a fixed placeholder date literal, the same
                    ' one the Hit lookups use.
                    ws1.Cell(currentCell, 8).Value = If(row("LastUpdate") Is DBNull.Value, #01/01/1901#, row("LastUpdate"))
                    ' Sanction rows are always marked active in column 9.
                    ws1.Cell(currentCell, 9).Value = True ' False for Inactive sanction

                Next

                Dim ws2 As IXLWorksheet
                ws2 = wb.Worksheet("Pep")

                currentCell = 1
                For Each row As DataRow In peplist.Rows

                    currentCell += 1
                    ws2.Cell(currentCell, 1).Value = row("ID")
                    ws2.Cell(currentCell, 2).Value = If(row("Nom") Is DBNull.Value, "UNKNOWN", row("Nom").ToString)
                    ws2.Cell(currentCell, 3).Value = If(row("Prenom") Is DBNull.Value, "UNKNOWN", row("Prenom").ToString)
                    ws2.Cell(currentCell, 4).Value = If(row("Nationality") Is DBNull.Value, "UNKNOWN", row("Nationality").ToString)
                    ws2.Cell(currentCell, 5).Value = If(row("Office") Is DBNull.Value, "UNKNOWN", row("Office"))
                    ws2.Cell(currentCell, 6).Value = row("scoreRelatif")
                    ws2.Cell(currentCell, 7).Value = If(row("DteLastUpdate") Is DBNull.Value, #01/01/1901#, row("DteLastUpdate"))
                    ' True means still listed, because DteRemoved is null. A removal date gives
                    ' False.
                    ws2.Cell(currentCell, 8).Value = If(row("DteRemoved") Is DBNull.Value, True, False) 'Bool = False if TRUE (date when NO LONGER Pep
                Next

                Dim ws3 As IXLWorksheet
                ws3 = wb.Worksheet("Interpol")

                currentCell = 1
                For Each row As DataRow In interpol.Rows

                    currentCell += 1
                    ' Interpol rows are laid out exactly like PEP rows: ID, names, nationality,
                    ' office, score, last update and active flag.
                    ws3.Cell(currentCell, 1).Value = row("ID")
                    ws3.Cell(currentCell, 2).Value = If(row("Nom") Is DBNull.Value, "UNKNOWN", row("Nom").ToString)
                    ws3.Cell(currentCell, 3).Value = If(row("Prenom") Is DBNull.Value, "UNKNOWN", row("Prenom").ToString)
                    ws3.Cell(currentCell, 4).Value = If(row("Nationality") Is DBNull.Value, "UNKNOWN", row("Nationality").ToString)
                    ws3.Cell(currentCell, 5).Value = If(row("Office") Is DBNull.Value, "UNKNOWN", row("Office"))
                    ws3.Cell(currentCell, 6).Value = row("scoreRelatif")
                    ws3.Cell(currentCell, 7).Value = If(row("DteLastUpdate") Is DBNull.Value, #01/01/1901#, row("DteLastUpdate"))
                    ws3.Cell(currentCell, 8).Value = If(row("DteRemoved") Is DBNull.Value, True, False) 'Bool = False if TRUE (date when NO LONGER wanted
                Next


                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then
                    Dim mediaNewsSheet As IXLWorksheet = wb.Worksheet("News")
                    currentCell = 1

                    For Each Title As News In mediaNews
                        currentCell += 1
                        mediaNewsSheet.Cell(currentCell, 1).Value = Title.Title
                        ' The title cell doubles as a link to the item's address.
                        mediaNewsSheet.Cell(currentCell, 1).Hyperlink = New XLHyperlink(Title.Address)
                        mediaNewsSheet.Cell(currentCell, 2).Value = Title.Extract
                        mediaNewsSheet.Cell(currentCell, 3).Value = Title.Publisher
                        mediaNewsSheet.Cell(currentCell, 4).Value = Title.PublishDate
                    Next

                    ' After the loop the counter is one past the last written row, so currentCell
                    ' - 1 is the number of news items. For example, 3 items leave currentCell at 4
                    ' and write 3. Only news is counted here, not articles.
                    wsData.Cell(24, 2).Value = currentCell - 1

                    Dim negativeArticlesSheet As IXLWorksheet = wb.Worksheet("NegativeArticles")
                    currentCell = 1

                    ' Articles carry no publisher or date, so only the title with its link and the
                    ' extract are written.
                    For Each Title As Article In negativeArticles
                        currentCell += 1
                        negativeArticlesSheet.Cell(currentCell, 1).Value = Title.Title
                        negativeArticlesSheet.Cell(currentCell, 1).Hyperlink = New XLHyperlink(Title.Address)
                        negativeArticlesSheet.Cell(currentCell, 2).Value = Title.Extract
                    Next
                End If

            Else
                ' Company report: built from the company template with the same App_Data
                ' copy-and-edit steps.
                My.Computer.FileSystem.CopyFile(HostingEnvironment.MapPath("App_Data/") & ConfigurationManager.AppSettings.Item("CompanyExcelReport") & language.ToString & ".xlsx",
                                         HostingEnvironment.MapPath("App_Data/") & id & ".xlsx")

                ' Only the sanctions table is used for companies. Any PEP or Interpol results in
                ' the DataSet are not written.
                sanctionlist = resultats.Tables("SanctionsList")

                Dim markets As List(Of String) = getBingMarkets(language)

                Dim negativeArticles As New List(Of Article)
                ' An empty forename makes collectArticles and collectNews quote the company name
                ' alone.
                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then negativeArticles = collectArticles(nom, String.Empty, True, markets, "")

                Dim mediaNews As New List(Of News)
                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then mediaNews = collectNews(nom, String.Empty, False, markets)

                wb = New XLWorkbook(HostingEnvironment.MapPath("App_Data/") & id & ".xlsx")

                ' The company template has no forename row, so the dates and the sanction count
                ' sit one row higher than in the person template.
                Dim wsData As IXLWorksheet = wb.Worksheet("InputData")
                wsData.Cell(9, 2).Value = nom
                wsData.Cell(13, 2).Value = dteBegin
                wsData.Cell(14, 2).Value = Date.Today
                wsData.Cell(17, 2).Value = sanctionlist.Rows.Count

                Dim ws1 As IXLWorksheet
                ws1 = wb.Worksheet("Sanction")

                Dim currentCell As Integer = 1
                For Each row As DataRow In sanctionlist.Rows

                    currentCell += 1
                    ' With no forename column, every column after the name is one to the left of
                    ' the person Sanction sheet.
                    ws1.Cell(currentCell, 1).Value = row("UID")
                    ws1.Cell(currentCell, 2).Value = If(row("Nom") Is DBNull.Value, "UNKNOWN", row("Nom").ToString)
                    ws1.Cell(currentCell, 4).Value = row("Source")
                    ws1.Cell(currentCell, 3).Value = If(row("Nationalite") Is DBNull.Value, "UNKNOWN", row("Nationalite").ToString)
                    ws1.Cell(currentCell, 5).Value = If(row("Reason") Is DBNull.Value, "UNKNOWN", row("Reason").ToString) ' SubSource2-6 for Peps, Office for Interpol
                    ws1.Cell(currentCell, 6).Value = row("scoreRelatif")
                    ws1.Cell(currentCell, 7).Value = If(row("LastUpdate") Is DBNull.Value, #01/01/1901#, row("LastUpdate"))
                    ws1.Cell(currentCell, 8).Value = True ' False for Inactive sanction

                Next

                'Changed Company Template
                If Not ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then
                    Dim mediaNewsSheet As IXLWorksheet = wb.Worksheet("News")
                    currentCell = 1

                    For Each Title As News In mediaNews
                        currentCell += 1
                        mediaNewsSheet.Cell(currentCell, 1).Value = Title.Title
                        mediaNewsSheet.Cell(currentCell, 1).Hyperlink = New XLHyperlink(Title.Address)
                        mediaNewsSheet.Cell(currentCell, 2).Value = Title.Extract
                        mediaNewsSheet.Cell(currentCell, 3).Value = Title.Publisher
                        mediaNewsSheet.Cell(currentCell, 4).Value = Title.PublishDate
                    Next

                    ' The news count goes to the same InputData cell as in the person branch.
                    wsData.Cell(24, 2).Value = currentCell - 1

                    Dim negativeArticlesSheet As IXLWorksheet = wb.Worksheet("NegativeArticles")
                    currentCell = 1

                    For Each Title As Article In negativeArticles
                        currentCell += 1
                        negativeArticlesSheet.Cell(currentCell, 1).Value = Title.Title
                        negativeArticlesSheet.Cell(currentCell, 1).Hyperlink = New XLHyperlink(Title.Address)
                        negativeArticlesSheet.Cell(currentCell, 2).Value = Title.Extract
                    Next
                End If

            End If

            ' The workbook is saved to memory, not to disk, so the bytes can be returned and the
            ' working copy removed.
            Dim memStream As New MemoryStream
            wb.SaveAs(memStream)
            wb.Dispose()
            ' Deleting the per-request copy keeps App_Data from filling with one file per report.
            File.Delete(HostingEnvironment.MapPath("App_Data/") & id & ".xlsx")
            memStream.Flush()
            ' MemoryStream.ToArray still returns the contents after Close, so closing first is
            ' harmless.
            memStream.Close()

            'Return the xlsx file: then convert into pdf file (on the javascript)
            Return memStream.ToArray

        Else
            'raise error in the function CreatingNameCheckExcelReport to make try-catch work on JS side see: MainRoutine
            'Stop the function
            'Release 1.7.2: Enable validation webservice
            Throw New ApplicationException("Invalid Code")
        End If

    End Function

    ''' <summary>
    ''' The row is looked up by UID, with Source matched as a prefix because "%" is appended. For
    ''' example, Liste "UN" matches any source beginning with "UN". Only the first matching row is
    ''' used.
    ''' </summary>
    Private Function getPersonFromSanctionsList(ByVal numero As Long, Liste As String) As Hit

        Dim sanctions As New DataTable
        Dim hit As New Hit

        Dim cmd1 As New SQLite.SQLiteCommand
        cmd1.Connection = Global_asax.connGlobalSanction
        cmd1.CommandText = "SELECT * from Sanctions Where UID=@NoSanction AND Source like @Liste"
        cmd1.Parameters.AddWithValue("@NoSanction", numero)
        cmd1.Parameters.AddWithValue("@Liste", Liste & "%")
        Dim da1 As New SQLite.SQLiteDataAdapter
        da1.SelectCommand = cmd1
        da1.Fill(sanctions)

        If sanctions.Rows.Count > 0 Then
            Dim unRow As DataRow = sanctions.Rows(0)

            ' The fields are copied from the row into the Hit, with null text replaced by
            ' "UNKNOWN" and a null LastUpdate by the placeholder date.
            hit.ListNumber = unRow("UID")
            hit.Name = unRow("Nom").ToString
            hit.Forename = If(unRow("Prenom") Is DBNull.Value, "UNKNOWN", unRow("Prenom").ToString)
            hit.IsPerson = unRow("IsPerson")
            hit.Reason = If(unRow("Reason") Is DBNull.Value, "UNKNOWN", unRow("Reason").ToString)
            hit.ListName = unRow("Source")
            ' A direct lookup by number counts as an exact match, so it gets the full score.
            hit.Score = ScoreExact
            hit.LastUpdateDate = If(unRow("LastUpdate") Is DBNull.Value, #01/01/1901#, unRow("LastUpdate"))
            hit.HitType = "Sanction"
            hit.IsActive = True

            If Not unRow("Nationalite") Is DBNull.Value Then hit.Nationality = unRow("Nationalite").ToString Else hit.Nationality = "UNKNOWN"
        Else
            ' When nothing matches, a placeholder Hit is returned instead of Nothing: ListNumber
            ' -1 and score 0 mark it as not found.
            hit.ListNumber = -1
            hit.Name = "UNKNOWN"
            hit.Forename = "UNKNOWN"
            hit.IsPerson = True
            hit.Reason = "UNKNOWN"
            hit.ListName = "UNKNOWN"
            hit.Score = 0
            hit.LastUpdateDate = #01/01/1901#
            hit.HitType = "Sanction"
            hit.IsActive = True

            hit.Nationality = "UNKNOWN"
        End If


        Return hit
    End Function

    ''' <summary>
    ''' The ID column is also selected as NoPep, which the ListNumber read below relies on.
    ''' </summary>
    Private Function getPersonFromPepList(ByVal numero As Long) As Hit


        Dim Peps As New DataTable
        Dim hit As New Hit

        'GETtING Pep list
        Dim cmd1 As New SQLite.SQLiteCommand
        cmd1.Connection = Global_asax.connGlobalPep
        cmd1.CommandText = "SELECT *, ID as NoPep from peps Where NoPep=@NoPep"
        cmd1.Parameters.AddWithValue("@NoPep", numero)

        Dim da1 As New SQLite.SQLiteDataAdapter
        da1.SelectCommand = cmd1
        da1.Fill(Peps)

        ' Exactly one row is required. Otherwise the Hit keeps the values a new Hit has, unlike
        ' the sanctions lookup, which fills in placeholders.
        If Peps.Rows.Count = 1 Then
            Dim unRow As DataRow = Peps.Rows(0)

            hit.ListNumber = unRow("NoPep")
            hit.Name = unRow("Nom").ToString
            hit.Forename = If(unRow("Prenom") Is DBNull.Value, "UNKNOWN", unRow("Prenom").ToString)
            hit.IsPerson = True
            hit.Reason = If(unRow("Office") Is DBNull.Value, "UNKNOWN", unRow("Office"))
            hit.ListName = "Peps"
            hit.Score = ScoreExact
            hit.LastUpdateDate = If(unRow("DteLastUpdate") Is DBNull.Value, #01/01/1901#, unRow("DteLastUpdate"))
            hit.HitType = "Peps"
            ' A PEP hit is active only while its removal date is null.
            hit.IsActive = If(unRow("DteRemoved") Is DBNull.Value, True, False) 'If date removed = NULL =True = NON empty data HIT

            If Not unRow("Nationality") Is DBNull.Value Then hit.Nationality = unRow("Nationality").ToString Else hit.Nationality = "UNKNOWN"

        End If


        Return hit
    End Function


    ''' <summary>
    ''' Works like the PEP lookup against the Interpol connection. The nationality is taken from
    ''' CountryCode.
    ''' </summary>
    Private Function getPersonFromInterpolList(ByVal numero As Long) As Hit

        Dim Interpol As New DataTable
        Dim hit As New Hit

        'Getting Interpol list
        Dim cmd1 As New SQLite.SQLiteCommand
        cmd1.Connection = Global_asax.connGlobalInterpol
        cmd1.CommandText = "SELECT * from Interpol Where NoInterpol=@NoInterpol"
        cmd1.Parameters.AddWithValue("@NoInterpol", numero)

        Dim da1 As New SQLite.SQLiteDataAdapter
        da1.SelectCommand = cmd1
        da1.Fill(Interpol)

        If Interpol.Rows.Count = 1 Then
            Dim unRow As DataRow = Interpol.Rows(0)

            hit.ListNumber = unRow("NoInterpol")
            hit.Name = unRow("Nom").ToString
            hit.Forename = If(unRow("Prenom") Is DBNull.Value, "UNKNOWN", unRow("Prenom").ToString)
            hit.IsPerson = True
            hit.Reason = If(unRow("Office") Is DBNull.Value, "UNKNOWN", unRow("Office"))
            hit.ListName = "Interpol"
            hit.Score = ScoreExact
            hit.LastUpdateDate = If(unRow("DteLastUpdate") Is DBNull.Value, #01/01/1901#, unRow("DteLastUpdate"))
            hit.HitType = "Interpol"
            hit.IsActive = If(unRow("DteRemoved") Is DBNull.Value, True, False) 'If date removed = NULL =True = NON empty data HIT

            If Not unRow("CountryCode") Is DBNull.Value Then hit.Nationality = unRow("CountryCode").ToString Else hit.Nationality = "UNKNOWN"
        End If

        Return hit

    End Function

    ''' <summary>
    ''' The name is sent to the configured translator endpoint, and the detected language, its
    ''' confidence and the English text are read back into a Translation.
    ''' </summary>
    Public Function TransliterateName(ByVal name As String) As Translation


        Dim result As New Translation

        result.InputName = name

        Dim endPoint As String = ConfigurationManager.AppSettings.Item("BingTranslatorAddress")
        Dim route As String = "&to=en"
        Dim subscriptionKey As String = ConfigurationManager.AppSettings.Item("BingTranslatorKey")

        ' The body is a JSON array with one object, [{"Text": name}], as the translator expects.
        Dim requestBody = JsonConvert.SerializeObject(New Object() {New With {Key .Text = name}})

        Using client = New HttpClient(),
              request = New HttpRequestMessage()
            request.Method = HttpMethod.Post
            ' "&to=en" is appended directly, so the configured address must already contain a
            ' query string.
            request.RequestUri = New Uri(endPoint & route)
            request.Content = New StringContent(requestBody, Encoding.UTF8, "application/json")
            request.Headers.Add("Ocp-Apim-Subscription-Key", subscriptionKey)

            ' The asynchronous calls are waited on with Result, so the request thread blocks until
            ' the reply arrives. A non-success status throws at EnsureSuccessStatusCode.
            Dim response As HttpResponseMessage = client.SendAsync(request).Result
            response.EnsureSuccessStatusCode()
            Dim jsonResponse As String = response.Content.ReadAsStringAsync().Result

            Dim json As Object = JsonConvert.DeserializeObject(jsonResponse)
            ' The reply is an array with one entry per text sent, and only one is sent, so element
            ' 0 holds the result.
            Dim jobj1 As JObject = json(0)

            result.DetectedLanguage = jobj1("detectedLanguage").Item("language").ToString
            ' The confidence from 0 to 1 becomes a percentage, e.g. 0.92 gives 92.
            result.DetectionScore = CInt(CDbl(jobj1("detectedLanguage").Item("score")) * 100)

            Dim items As JToken = jobj1("translations")
            ' Only the first translation is used, since a single target language is requested.
            result.OutputName = items(0).Item("text").ToString

        End Using

        Return result

    End Function

    ''' <summary>
    ''' Returns the X-Forwarded-For header as sent when present, which can be a comma-separated
    ''' chain, and otherwise the direct client address.
    ''' </summary>
    Private Function getIpAddress() As String

        Dim pRequest As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
        Dim pCollection As System.Collections.Specialized.NameValueCollection = pRequest.Headers

        If pCollection("X-Forwarded-For") Is Nothing Then
            Return pRequest.UserHostAddress.ToString()
        Else : Return pCollection("X-Forwarded-For")
        End If

    End Function


    Private Function getConnectionString() As String
        ' The key database connection string is read from appSettings "Conn", not from the
        ' connectionStrings section.
        Return ConfigurationManager.AppSettings.Item("Conn")
    End Function

    ''' <summary>
    ''' Validates an access code against the cles table in SQL Server. The internal web service is
    ''' always authorised.
    ''' </summary>
    Private Function checkCode(ByVal code As String) As Boolean

        'Release 17.2: add webservice test
        If ConfigurationManager.AppSettings.Item("IsInternalWebservice") = True Then
            Return True
        Else
            Dim connection As New SqlClient.SqlConnection(getConnectionString)
            Dim cmd As New SqlClient.SqlCommand("Select count (NoCle) from cles where NoCle=@cle AND valide=1 ", connection)
            Dim TestValidateCode As Guid
            ' A code that does not parse as a GUID is refused without touching the database.
            If Guid.TryParse(code, TestValidateCode) Then
                cmd.Parameters.AddWithValue("@cle", TestValidateCode)

                Try
                    connection.Open()
                    Dim value As Long = cmd.ExecuteScalar

                    ' Any count above zero authorises, so a duplicate valid key still passes.
                    If value > 0 Then Return True Else Return False
                Catch sqlex As SqlClient.SqlException
                    ' A database error is logged and no value is returned, so the function yields
                    ' the Boolean default, False, and the report is refused.
                    mylog.Error("Error occured during Code check {0}", sqlex.Message)

                    ' SqlException number -2 is a client timeout, which is logged separately.
                    If sqlex.Number = -2 Then
                        mylog.Error("Error is timeout and authorisation is refused", sqlex.Message)
                    End If

                Catch ex As Exception
                    mylog.Error("Error occured during Code check {0}", ex.Message)
                Finally
                    ' Finally closes the connection on every path, including the Return inside
                    ' Try.
                    connection.Close()
                End Try
            Else
                Return False
            End If
        End If

    End Function

#End Region

#Region "Name check 3_4_2017 version using 2=3 gram "
#End Region

End Class
