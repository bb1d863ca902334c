' Builds name-screening results and reports for a web service: one part matches a person's name
' against a local Interpol table in SQLite, and the other renders screening hits into localized
' PDF reports. The Interpol search runs a SQL query, filters it by country, re-scores each
' candidate row with the name comparison routines, and returns a view sorted by score. The report
' methods either gather hits through GetNames or take a prepared DataSet, then bind its
' SanctionsList, PEPsList and InterpolList tables to the named tables of a Telerik report and
' render it to PDF bytes. Access to the shared Interpol connection and result tables is serialized
' with lockInterpol, and the sanctions and PEP tables are read under their own locks.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.IO
Imports System.Web.Hosting
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Services
Imports System.Data.SQLite
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing
Imports ClosedXML.Excel
Imports Metaphone3
Imports Fastenshtein
Imports System.Net.Http
Imports System.Configuration
Imports System.Security.Cryptography


Partial Public Class Namecheck

#Region "PDF and Excel Reports for Namescanning"

    ''' <summary>
    ''' Lower bound for the similarity threshold passed to createSqlCondition in the Interpol query,
    ''' so a low requested probability never widens the SQL preselection below 0.7.
    ''' </summary>
    Private Const PoidsNomFamille As Double = 0.7

#End Region

#Region "Methods..."

#Region "Shared Methods"


#End Region

#End Region

#Region "Methods Not Accessible form WCF SVC"



#Region "Methods for database access"


#End Region


#Region "Methods for Interpol"


    ''' <summary>
    ''' Returns Interpol rows whose names score at least Probabilite against the input name, each
    ''' with ScoreRelatif set, restricted to DteLastCIA on or after dteBegin and sorted by
    ''' descending score. A SQL preselection narrows the candidates first, and the exact comparison
    ''' is then done in memory row by row.
    ''' </summary>
    Private Function GetInterpolListHitResultsForPerson(Nom As String, Prenom As String, isFullName As Boolean, Probabilite As Double, Countries As String, dteBegin As Date, nameIsCyrillic As Boolean) As DataView

        Dim dtRetour As New DataTable
        Dim dtHits As New DataTable
        Dim dvRetour As DataView
        Dim person As New Personne
        Dim fullname As New FullName
        Dim lNumerosInput As New List(Of Num)

        ' The parsed input name is built once and reused for every candidate. Its
        ' NomsIntermediaires list feeds both the SQL condition text and the matching command
        ' parameters, so both must come from the same list.
        If isFullName Then
            fullname = GetNomComposeComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
            lNumerosInput = fullname.NomsIntermediaires
        Else
            person = GetNomComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
            lNumerosInput = person.NomsIntermediaires
        End If

        Dim dvScores As DataView

        ' The whole query and fill run under lockInterpol because the connection is the shared
        ' Global_asax.connGlobalInterpol.
        SyncLock (lockInterpol)

            Dim requete As String = "select *, 0 as ScoreRelatif, Country as Nationalite, YearOfBirth as BirthDate from Interpol " &
                              "where NoInterpol in (select distinct NoInterpol from LienNomInterpol " &
                              "where NoNom in (SELECT NoNom from NUMM where "
            Dim fin As String = ")) AND DteLastUpdate>=@DteLastUpdate"

            ' Converts the percentage to a fraction, lowers it by 0.01 and floors it at
            ' PoidsNomFamille. For example, Probabilite 85 gives 0.84, while Probabilite 60 gives
            ' Max(0.59, 0.7) = 0.7.
            Dim sNumeroLines As String = createSqlCondition(lNumerosInput, Math.Max((Probabilite / 100) - 0.01, PoidsNomFamille))

            Dim requeteAExecuter As String = requete & sNumeroLines & fin

            Dim myAdapter As New SQLiteDataAdapter
            myAdapter.SelectCommand = New SQLiteCommand()
            myAdapter.SelectCommand.Connection = Global_asax.connGlobalInterpol
            myAdapter.SelectCommand.CommandText = requeteAExecuter
            myAdapter.SelectCommand.Parameters.Clear()
            myAdapter.SelectCommand.Parameters.AddWithValue("@DteLastUpdate", dteBegin)
            ' Adds the parameters that the generated condition text refers to, after
            ' @DteLastUpdate has been set.
            createCmdParameters(lNumerosInput, myAdapter.SelectCommand)

            myAdapter.Fill(dtHits)

            ' Clone copies only the schema, including the extra ScoreRelatif, Nationalite and
            ' BirthDate columns, so accepted rows can be imported into an empty table named
            ' InterpolList.
            dtRetour = dtHits.Clone()
            dtRetour.Clear()
            dtRetour.TableName = "InterpolList"

            ' The country filter is applied to a view over the fetched rows rather than in SQL, so
            ' the query returns every country and rows are dropped here.
            dvScores = New DataView(dtHits)

            'The filter is on the property ISO2 of the DB (2 characters ex: CH)
            If (Countries <> String.Empty) AndAlso (Countries <> "*") AndAlso (Countries.ToUpper <> "ALL") Then

                ' An empty value, "*" or "ALL" in any case skips filtering entirely. Otherwise
                ' entries are separated by semicolons, so "CH; fr" yields the codes CH and FR.
                Dim lpays As String() = Countries.Split(";"c)

                If lpays.Length > 0 Then
                    Dim scountriesFilter As String = ""
                    Dim countryPart1 As String = " CountryCode IN ( "
                    Dim countryPart2 As String = " 'ZZ') "

                    For Each pays As String In lpays
                        ' Each code is trimmed, upper-cased and has single quotes doubled so it
                        ' stays a valid literal in the RowFilter expression.
                        scountriesFilter += "'" + pays.Trim.ToUpper.Replace("'", "''") + "', "
                    Next

                    ' The fixed 'ZZ' item closes the list after the last trailing comma. For
                    ' "CH;FR" the filter becomes CountryCode IN ( 'CH', 'FR',  'ZZ') .
                    Dim countryFilter As String = countryPart1 + scountriesFilter + countryPart2

                    dvScores.RowFilter = countryFilter
                End If

            End If

        End SyncLock

        ' Each remaining candidate is re-scored with the same comparison routines used elsewhere.
        ' Only rows that reach Probabilite are copied into dtRetour.
        For Each dr As DataRowView In dvScores

            Dim person2 As New Personne
            Dim fullname2 As New FullName

            ' A failure on one row is logged and the row is skipped, so one bad record does not
            ' abort the whole search.
            Try
                Dim nom2 As String
                Dim prenom2 As String

                SyncLock (lockInterpol)

                    ' Candidates are compared by NomSimplifie, with the first name taken from
                    ' Prenom in full-name mode or from PrenomSimplifie otherwise. A DBNull first
                    ' name becomes an empty string.
                    nom2 = dr("NomSimplifie").ToString.ToUpper

                    If isFullName Then
                        prenom2 = estNull(dr("Prenom"), String.Empty).ToString.ToUpper
                    Else
                        prenom2 = estNull(dr("PrenomSimplifie"), String.Empty).ToString.ToUpper
                    End If
                End SyncLock

                ' Transliteration happens only when the input name is Cyrillic and the stored name
                ' or first name is also Cyrillic, so both sides are compared in Latin letters
                ' using the "PASSPORT1997" scheme. An empty first name is left untouched.
                If nameIsCyrillic Then
                    If isCyrillic(nom2) OrElse isCyrillic(prenom2) Then
                        nom2 = getRomanFromCyrillic(nom2, "PASSPORT1997")
                        If prenom2 <> String.Empty Then
                            prenom2 = getRomanFromCyrillic(prenom2, "PASSPORT1997")
                        End If
                    End If
                End If

                Dim score As Integer

                If isFullName Then
                    ' Candidate names are built with checkExcludedNames, while the input name was
                    ' built with True.
                    fullname2 = GetNomComposeComplet(nom2.ToUpper, prenom2.ToUpper, checkExcludedNames)
                    score = CompareFullNames(fullname, fullname2)
                Else
                    person2 = GetNomComplet(nom2.ToUpper, prenom2.ToUpper, checkExcludedNames)
                    score = ComparePersons(person, person2, Probabilite)
                End If

                ' The threshold is inclusive, so a score of exactly Probabilite is kept. The score
                ' is written into the source row before ImportRow copies it, so the copy carries
                ' ScoreRelatif.
                If score >= Probabilite Then
                    SyncLock (lockInterpol)
                        dr("ScoreRelatif") = score
                        dtRetour.ImportRow(dr.Row)

                    End SyncLock
                End If

            Catch ex As Exception
                mylog.Error("GetInterpolListHitResultsForPerson  has error for input Person {0}, {1} and output person {2}, {3} with error {4}", person.Nom.Nom, person.Prenom.Nom, person2.Nom.Nom, person2.Prenom.Nom, ex.Message.ToString)
            End Try

        Next

        dvRetour = New DataView

        SyncLock (lockInterpol)

            dvRetour = dtRetour.DefaultView
            ' The DataView expression takes date literals between # signs in month/day/year order.
            ' For example, month 3 and day 5 of year Y produce #3/5/Y#. The ScoreRelatif >=0 term
            ' keeps every imported row, since all of them passed the score test.
            dvRetour.RowFilter = "ScoreRelatif >=0 AND DteLastCIA>= #" & Month(dteBegin) & "/" & Microsoft.VisualBasic.DateAndTime.Day(dteBegin) & "/" & Year(dteBegin) & "#"
            dvRetour.Sort = "ScoreRelatif DESC"

        End SyncLock

        Return dvRetour

    End Function

#End Region


#End Region

#Region "Calcul de la comparaison de noms"

#End Region

#Region "Methods for Reporting"


    ''' <summary>
    ''' Creating Name Check Report
    ''' </summary>
    ''' <param name="nom">Nom</param>
    ''' <param name="prenom">Prenom</param>
    ''' <param name="probabilite">Probability</param>
    ''' <param name="language">Language</param>
    ''' <returns>Array of byte</returns>
    <OperationContract()>
    <WebGet(UriTemplate:="CreateNameCheckReportInPDF?nom={nom}&prenom={prenom}&passport={passport}&isPerson={isPerson}&probabilite={probabilite}&datefrom={dateFrom}&language={language}&code={code}")> _
    Public Function CreateNameCheckReportInPDF(
                                ByVal nom As String,
                                ByVal prenom As String,
                                ByVal passport As String,
                                ByVal isPerson As Boolean,
                                ByVal probabilite As Double,
                                ByVal dateFrom As DateTime,
                                ByVal language As String, code As String) As Byte()

        Dim retour As Byte()

        ' The set of sanctions to check is derived from the client code and passed on as the
        ' checkSanctions argument. PEPs and Interpol are always requested with "*".
        Dim otherSanctions = GetOtherSanctionsFromCode(code)

        retour = CreatingNameCheckReport(nom, prenom, passport, isPerson, False, probabilite, dateFrom, language, otherSanctions, "*", "*", code)

        ' Usage is logged only after the report is built, so a rejected code (which throws) is not
        ' charged. The cost depends on dateFrom relative to dteExtraction.
        logUsage(code, "CreateNameCheckReportInPDF", calculateCostByDate(dateFrom, dteExtraction, CoutBase, CoutCheckName))

        Return retour

    End Function

    ''' <summary>
    ''' Creating Name Check Report
    ''' </summary>
    ''' <param name="nom">Nom</param>
    ''' <param name="prenom">Prenom</param>
    ''' <param name="probabilite">Probability</param>
    ''' <param name="language">Language</param>
    ''' <returns>Array of byte</returns>
    <OperationContract()>
    <WebGet(UriTemplate:="CreateNameCheckReportInExcel?nom={nom}&prenom={prenom}&isPerson={isPerson}&probabilite={probabilite}&datefrom={dateFrom}&language={language}&code={code}")> _
    Public Function CreateNameCheckReportInExcel(
                                ByVal nom As String,
                                ByVal prenom As String,
                                ByVal isPerson As Boolean,
                                ByVal probabilite As Double,
                                ByVal dateFrom As DateTime,
                                ByVal language As String, code As String) As Byte()

        Dim retour As Byte()

        ' This follows the same flow as the PDF endpoint but produces an Excel workbook through
        ' CreatingNameCheckExcelReport, and it takes no passport argument.
        Dim otherSanctions = GetOtherSanctionsFromCode(code)

        retour = CreatingNameCheckExcelReport(nom, prenom, isPerson, False, probabilite, dateFrom, language, otherSanctions, "*", "*", code)

        logUsage(code, "CreateNameCheckReportInExcel", calculateCostByDate(dateFrom, dteExtraction, CoutBase, CoutCheckName))

        Return retour

    End Function

    ''' <summary>
    ''' Creating Name Check Report
    ''' </summary>
    ''' <param name="nom">Nom</param>
    ''' <param name="prenom">Prenom</param>
    ''' <param name="probabilite">Probability</param>
    ''' <param name="language">Language</param>
    ''' <returns>Array of byte</returns>

    Public Function CreatingNameCheckReport(
                                ByVal nom As String,
                                ByVal prenom As String,
                                ByVal passport As String,
                                ByVal isPerson As Boolean,
                                ByVal isFullName As Boolean,
                                ByVal probabilite As Double,
                                ByVal dteBegin As Date,
                                ByVal language As String,
                                ByVal checkSanctions As String,
                                ByVal checkPeps As String,
                                ByVal checkInterpol As String,
                                ByVal code As String) As Byte()


        ' FR, EN and DE select a localized report class regardless of case. Any other value keeps
        ' the plain Report, which the parameter assignments below then address.
        Dim rp As New Telerik.Reporting.Report

        If language.ToUpper = "FR" Then
            rp = New rpNamecheck_FR
        End If

        If language.ToUpper = "EN" Then
            rp = New rpNamecheck_EN
        End If

        If language.ToUpper = "DE" Then
            rp = New rpNamecheck_DE
        End If

        ' The IsProduction setting is converted to Boolean. Outside production every code is
        ' accepted, and in production checkCode decides.
        Dim production As Boolean = ConfigurationManager.AppSettings("IsProduction")

        Dim codeActive As Boolean

        If production Then
            codeActive = checkCode(code)
        Else
            codeActive = True
        End If

        ' An inactive code in production reaches the Else branch and throws
        ' ApplicationException("Invalid Code") before any query runs.
        If codeActive OrElse (Not production) Then

            rp.ReportParameters("Nom").Value = nom
            rp.ReportParameters("Prenom").Value = prenom
            rp.ReportParameters("NumeroPassport").Value = passport
            rp.ReportParameters("Probabilite").Value = CStr(probabilite)
            rp.ReportParameters("DteFrom").Value = dteBegin
            ' The logo parameter is set only when GetLogoFilePath finds a matching image.
            ' Otherwise the report keeps its default value.
            Dim logoPath As String = GetLogoFilePath(code.ToString)
            If logoPath IsNot Nothing Then
                rp.ReportParameters("NomFichierLogo").Value = logoPath
            End If

            ' get the current time in UTC
            Dim utcTime As DateTime = System.TimeZoneInfo.ConvertTimeToUtc(DateTime.Now, System.TimeZoneInfo.Local)

            ' Converting Time from UTC to Central European Time
            Dim cetZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Central Europe Standard Time")
            ' The current time is converted once to UTC and then shown in six zones.
            ' FindSystemTimeZoneById uses Windows zone IDs and throws TimeZoneNotFoundException if
            ' the host lacks one of them.
            Dim cetTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, cetZone)
            rp.ReportParameters("CentralEuropeanTime").Value = cetTime

            ' Converting Time from UTC to Eastern European Time
            Dim eetZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("E. Europe Standard Time")
            Dim eetTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, eetZone)
            rp.ReportParameters("EasternEuropeanTime").Value = eetTime


            ' Converting Time from UTC to Singapore Time
            Dim singaporeZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
            Dim singaporeTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, singaporeZone)
            rp.ReportParameters("SingaporeTime").Value = singaporeTime

            ' Converting Time from UTC to China Time
            Dim chineseZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
            Dim chineseTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, chineseZone)
            rp.ReportParameters("ChineseTime").Value = chineseTime

            ' Converting Time from UTC to US Eastern Time
            Dim etZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
            Dim etTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, etZone)
            rp.ReportParameters("EasternTime").Value = etTime

            ' Converting Time from UTC to US Pacific Time
            Dim ptZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time")
            Dim ptTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, ptZone)
            rp.ReportParameters("PacificTime").Value = ptTime

            'Alimentation du dataset
            Dim dsHits As DataSet

            If (probabilite > 98 And isPerson = True) Then
                ' The same probabilite is passed as all three thresholds, and GetNames is expected
                ' to return a DataSet holding SanctionsList, PEPsList and InterpolList tables. A
                ' missing table becomes Nothing as the DataSource.
                dsHits = GetNames(nom, prenom, isPerson, isFullName, probabilite, probabilite, probabilite, "*", "*", dteBegin, checkSanctions, checkPeps, checkInterpol)
            Else
                dsHits = GetNames(nom, prenom, isPerson, isFullName, probabilite, probabilite, probabilite, "*", "*", dteBegin, checkSanctions, checkPeps, checkInterpol)
            End If


            ' table sanctions
            Dim dtSanctions As New DataTable

            SyncLock (lockSanctions)
                dtSanctions = dsHits.Tables("SanctionsList")
            End SyncLock

            ' table peps
            Dim dtPeps As New DataTable

            SyncLock (lockPeps)
                dtPeps = dsHits.Tables("PEPsList")
            End SyncLock

            ' table interpol
            Dim dtInterpol As New DataTable

            SyncLock (lockInterpol)
                dtInterpol = dsHits.Tables("InterpolList")
            End SyncLock

            Dim tblSanctionsList As New Telerik.Reporting.Table
            ' The report layout must contain tblSanctionsList, tblPepList and tblInterpolList
            ' inside MainSection. The tables created with New are replaced by these lookups.
            tblSanctionsList = rp.Items("MainSection").Items("tblSanctionsList")
            tblSanctionsList.DataSource = dtSanctions

            Dim tblPepsList As New Telerik.Reporting.Table
            tblPepsList = rp.Items("MainSection").Items("tblPepList")
            tblPepsList.DataSource = dtPeps

            Dim tblInterpolList As New Telerik.Reporting.Table
            tblInterpolList = rp.Items("MainSection").Items("tblInterpolList")
            tblInterpolList.DataSource = dtInterpol

            Dim reportProcessor As New Telerik.Reporting.Processing.ReportProcessor()
            Dim deviceInfo = New System.Collections.Hashtable()

            ' "Subset" embeds only the glyphs used in the document, which keeps the PDF small
            ' while still rendering the names exactly.
            deviceInfo("FontEmbedding") = "Subset"

            ' Creating report as PDF
            Dim result As Telerik.Reporting.Processing.RenderingResult = reportProcessor.RenderReport("PDF", rp, deviceInfo)
            ' The rendered bytes are cloned so the returned array does not depend on the
            ' RenderingResult, which is released afterwards.
            Dim rapportReturn As Byte() = CType(result.DocumentBytes.Clone(), Byte())

            ' When StoreTestDocumentOnServer is true, a copy is written to App_Data under a new
            ' GUID name, so concurrent requests never overwrite each other's files.
            If ConfigurationManager.AppSettings("StoreTestDocumentOnServer") Then
                Dim fileName As String = Guid.NewGuid.ToString()
                Using fs As New FileStream(HostingEnvironment.MapPath(("App_Data/reportTest-" & fileName & ".pdf")), FileMode.Create)

                    'Write the bytes to the file system
                    fs.Write(rapportReturn, 0, rapportReturn.Length)
                End Using
            End If

            result = Nothing

            Return rapportReturn
        Else
            Throw (New System.ApplicationException("Invalid Code"))
        End If


    End Function

    ''' <summary>
    ''' Renders the same PDF as CreatingNameCheckReport, but from a DataSet the caller has already
    ''' filled, without checking the code or running any query. dsRetour is only read here.
    ''' </summary>
    Public Function CreatingNameCheckReportFromDataset(ByRef dsRetour As DataSet,
                                                       ByVal nom As String,
                                                       ByVal prenom As String,
                                                       ByVal passport As String,
                                                       ByVal isPerson As Boolean,
                                                       ByVal probabilite As Double,
                                                       ByVal dteBegin As Date,
                                                       ByVal language As String, code As String) As Byte()

        Dim rp As New Telerik.Reporting.Report

        If language.ToUpper = "FR" Then
            rp = New rpNamecheck_FR
        End If

        If language.ToUpper = "EN" Then
            rp = New rpNamecheck_EN
        End If

        If language.ToUpper = "DE" Then
            rp = New rpNamecheck_DE
        End If

        ' The parameter names must match those defined in the rpNamecheck report classes, just as
        ' in CreatingNameCheckReport.
        rp.ReportParameters("Nom").Value = nom
        rp.ReportParameters("Prenom").Value = prenom
        rp.ReportParameters("NumeroPassport").Value = passport
        rp.ReportParameters("Probabilite").Value = CStr(probabilite)
        rp.ReportParameters("DteFrom").Value = dteBegin
        Dim logoPath As String = GetLogoFilePath(code.ToString)
        If logoPath IsNot Nothing Then
            rp.ReportParameters("NomFichierLogo").Value = logoPath
        End If

        ' get the current time in UTC
        Dim utcTime As DateTime = System.TimeZoneInfo.ConvertTimeToUtc(DateTime.Now, System.TimeZoneInfo.Local)

        ' Converting Time from UTC to Central European Time
        Dim cetZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Central Europe Standard Time")
        Dim cetTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, cetZone)
        rp.ReportParameters("CentralEuropeanTime").Value = cetTime

        ' Converting Time from UTC to Eastern European Time
        Dim eetZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("E. Europe Standard Time")
        Dim eetTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, eetZone)
        rp.ReportParameters("EasternEuropeanTime").Value = eetTime


        ' Converting Time from UTC to Singapore Time
        Dim singaporeZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
        Dim singaporeTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, singaporeZone)
        rp.ReportParameters("SingaporeTime").Value = singaporeTime

        ' Converting Time from UTC to China Time
        Dim chineseZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
        Dim chineseTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, chineseZone)
        rp.ReportParameters("ChineseTime").Value = chineseTime

        ' Converting Time from UTC to US Eastern Time
        Dim etZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
        Dim etTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, etZone)
        rp.ReportParameters("EasternTime").Value = etTime

        ' Converting Time from UTC to US Pacific Time
        Dim ptZone As System.TimeZoneInfo = System.TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time")
        Dim ptTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(utcTime, ptZone)
        rp.ReportParameters("PacificTime").Value = ptTime


        ' table sanctions
        Dim dtSanctions As New DataTable

        SyncLock (lockSanctions)
            ' The caller's DataSet must use the table names SanctionsList, PEPsList and
            ' InterpolList for the report tables to receive data.
            dtSanctions = dsRetour.Tables("SanctionsList")
        End SyncLock

        ' table peps
        Dim dtPeps As New DataTable

        SyncLock (lockPeps)
            dtPeps = dsRetour.Tables("PEPsList")
        End SyncLock

        ' table interpol
        Dim dtInterpol As New DataTable

        SyncLock (lockInterpol)
            dtInterpol = dsRetour.Tables("InterpolList")
        End SyncLock

        Dim tblSanctionsList As New Telerik.Reporting.Table
        tblSanctionsList = rp.Items("MainSection").Items("tblSanctionsList")
        tblSanctionsList.DataSource = dtSanctions

        Dim tblPepsList As New Telerik.Reporting.Table
        tblPepsList = rp.Items("MainSection").Items("tblPepList")
        tblPepsList.DataSource = dtPeps

        Dim tblInterpolList As New Telerik.Reporting.Table
        tblInterpolList = rp.Items("MainSection").Items("tblInterpolList")
        tblInterpolList.DataSource = dtInterpol

        Dim reportProcessor As New Telerik.Reporting.Processing.ReportProcessor()
        Dim deviceInfo = New System.Collections.Hashtable()

        deviceInfo("FontEmbedding") = "Subset"

        ' Creating report as PDF
        Dim result As Telerik.Reporting.Processing.RenderingResult = reportProcessor.RenderReport("PDF", rp, deviceInfo)
        Dim rapportReturn As Byte() = CType(result.DocumentBytes.Clone(), Byte())

        If ConfigurationManager.AppSettings("StoreTestDocumentOnServer") Then
            Dim fileName As String = Guid.NewGuid.ToString()
            Using fs As New FileStream(HostingEnvironment.MapPath(("App_Data/reportTest-" & fileName & ".pdf")), FileMode.Create)

                'Write the bytes to the file system
                fs.Write(rapportReturn, 0, rapportReturn.Length)
            End Using
        End If

        result = Nothing

        Return rapportReturn


    End Function

    ''' <summary>
    ''' Returns the full path of App_Data\&lt;code&gt;.jpg, or Nothing when the file does not exist
    ''' or when the resolved path falls outside App_Data.
    ''' </summary>
    Private Function GetLogoFilePath(code As String) As String
        ' The separator is trimmed and then appended again so the prefix always ends with exactly
        ' one separator. Without it, a sibling folder such as App_DataX would also pass the prefix
        ' test.
        Dim baseFolder As String = IO.Path.GetFullPath(HostingEnvironment.MapPath("App_Data/")).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        ' GetFullPath collapses any ".." segments in the code, so the check below compares the
        ' real target location rather than the raw text.
        Dim candidate As String = IO.Path.GetFullPath(HostingEnvironment.MapPath("App_Data/" & code & ".jpg"))
        ' A code such as "ABC" resolves inside the folder and is returned if the file exists. A
        ' code that climbs out with ".." fails the StartsWith test and yields Nothing.
        If candidate.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(candidate) Then
            Return candidate
        End If
        Return Nothing
    End Function


#End Region

End Class
