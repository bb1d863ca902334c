' Screens a searched name against sanctions and PEP lists held in SQLite databases. Each full
' search first narrows candidates with a SQL query built from the searched name's
' NomsIntermediaires and a score threshold. It then rescores every candidate row in memory with
' ComparePersons, CompareSocietes or CompareFullNames, and copies rows scoring at least
' Probabilite into a result table whose view is returned sorted by descending ScoreRelatif. The
' shared connections and in-memory tables are touched under lockSanctions or lockPeps. The partial
' PEP variants take an already loaded table instead of querying the database.
Imports System.ServiceModel
Imports System.Data.SQLite
Imports Metaphone3
Imports System.ServiceModel.Syndication
Imports System.ServiceModel.Web
Imports System.Security.Cryptography
Imports NLog
Imports namecheck.ProcessHistory
Imports Newtonsoft.Json
Imports System.Drawing


Partial Public Class Namecheck

    ''' <summary>
    ''' Passed as the third argument to GetNomComplet, GetNomSocieteComplet and GetNomComposeComplet
    ''' for every candidate name, while the searched name is always built with True.
    ''' </summary>
    Dim checkExcludedNames As Boolean

#Region "Sanctions"
    ''' <summary>
    ''' Picks one of three branches: isFullName True uses FullName comparison on all rows and
    ''' ignores isPerson; otherwise isPerson selects person or entity comparison. Because isPerson
    ''' is Boolean, exactly one branch runs, so dtinput is always replaced by a clone holding the
    ''' hits. checkSanctions is a semicolon list of SOURCE values, with empty or "*" meaning every
    ''' source.
    ''' </summary>
    Private Function GetSanctionsListHitResultsForPerson(ByVal Nom As String, ByVal Prenom As String, ByVal isPerson As Boolean, ByVal isFullName As Boolean, ByVal Probabilite As Double, ByVal dteBegin As DateTime, ByVal nameIsCyrillic As Boolean, ByVal checkSanctions As String) As DataView
        Dim condSources As String
        'Creating the condition for the list of sanctions to consider 
        If checkSanctions = String.Empty OrElse checkSanctions = "*" Then
            condSources = "(1=1) AND "
        Else
            ' Seeding with 0=1 lets every source start with OR. Example: "UN; EU;" gives "(0=1
            ' OR SOURCE= 'UN' OR SOURCE= 'EU') AND "; the blank last segment is skipped and single
            ' quotes are doubled.
            condSources = "(0=1  "
            For Each sr As String In checkSanctions.Split(";")
                If sr.Trim <> String.Empty Then
                    condSources &= " OR SOURCE= '" & sr.Trim.Replace("'", "''") & "'"
                End If
            Next
            condSources &= ") AND "
        End If
        Dim dtinput As New DataTable
        Dim dvinput As DataView
        If isFullName = False AndAlso isPerson = True Then
            Dim personneRecherchee = New Personne
            ' The searched name is split into its parts once here and reused as the left side of
            ' every ComparePersons call in the loop.
            personneRecherchee = GetNomComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)

            ' The shared connection and the fill are serialised with the other sanctions searches
            ' through lockSanctions.
            SyncLock lockSanctions
                '06072020 to improve the performance of the query
                Dim dtSanctions As New DataTable
                ' Three nested selects map matching NUMM rows to LienNomSanction links and then to
                ' Sanctions rows. The literal "0 as ScoreRelatif" gives every row a writable score
                ' column before scoring, and this branch keeps only rows with IsPerson equal to
                ' -1.
                Dim sqlquery As String = "select DISTINCT *, 0 as ScoreRelatif from Sanctions where UID in " _
                      & "(select distinct NoSanction from LienNomSanction where NoNom in " _
                      & "(SELECT NoNom from NUMM where "
                Dim suite As String = ")) " _
                      & "AND LastUpdate>=@DteLastUpdate AND IsPerson=-1"
                ' The threshold handed to createSqlCondition is the percentage as a fraction less
                ' 0.01, raised to PoidsNomFamille if that is larger. Example: Probabilite 85 gives
                ' 0.84.
                Dim conditionNom = createSqlCondition(personneRecherchee.NomsIntermediaires, Math.Max((Probabilite / 100 - 0.01), PoidsNomFamille))
                Dim sqlcompleted As String = sqlquery & conditionNom & suite

                Dim dadp As New SQLiteDataAdapter
                dadp.SelectCommand = New SQLiteCommand
                dadp.SelectCommand.Connection = Global_asax.connGlobalSanction
                dadp.SelectCommand.CommandText = sqlcompleted
                dadp.SelectCommand.Parameters.Clear()
                ' Must receive the same NomsIntermediaires list as createSqlCondition so the
                ' parameters match the placeholders in the condition text.
                createCmdParameters(personneRecherchee.NomsIntermediaires, dadp.SelectCommand)
                dadp.SelectCommand.Parameters.AddWithValue("@DteLastUpdate", dteBegin)
                dadp.Fill(dtSanctions)
                dvinput = New DataView(dtSanctions)
                ' Source selection is done in memory on the fetched rows. The trailing "(1=1)"
                ' closes the "AND " left by condSources.
                dvinput.RowFilter = condSources & " (1=1)"
                ' Clone copies only the schema, including ScoreRelatif, so dtinput starts empty
                ' with the right columns.
                dtinput = dvinput.Table.Clone
                dtinput.Clear()
                dtinput.TableName = "SanctionsList"
            End SyncLock
            ' Scoring runs outside the lock. Only the reads of row values and the writes back to
            ' them take lockSanctions again.
            For Each dv As DataRowView In dvinput
                Dim personneTrouvee = New Personne
                Try

                    Dim Nom1 As String, Prenom1 As String
                    SyncLock lockSanctions
                        Nom1 = dv("NomSimplifie").ToString.Trim.ToUpper
                        Prenom1 = dv("PrenomSimplifie").ToString.Trim.ToUpper
                    End SyncLock
                    ' Transliteration happens only when the searched name was Cyrillic and the
                    ' candidate still holds Cyrillic text, so both sides are compared in the same
                    ' script.
                    If nameIsCyrillic Then
                        If isCyrillic(Nom1) OrElse isCyrillic(Prenom1) Then
                            Nom1 = getRomanFromCyrillic(Nom1, "PASSPORT1997")
                            If Prenom1 <> String.Empty Then
                                Prenom1 = getRomanFromCyrillic(Prenom1, "PASSPORT1997")
                            End If
                        End If
                    End If
                    personneTrouvee = GetNomComplet(Nom1, Prenom1, checkExcludedNames)

                    ' ComparePersons returns an integer on the same percentage scale as
                    ' Probabilite. Example: with Probabilite 80, a score of 82 is kept and 79 is
                    ' dropped.
                    Dim newScore As Integer = ComparePersons(personneRecherchee, personneTrouvee, Probabilite)
                    If newScore >= Probabilite Then
                        SyncLock lockSanctions
                            ' The score is written into the source row before ImportRow, so the
                            ' imported copy carries it into dtinput.
                            dv("ScoreRelatif") = newScore
                            dtinput.ImportRow(dv.Row)
                        End SyncLock

                    End If
                Catch ex As Exception
                    ' A failure on one candidate is logged and the loop moves to the next row; it
                    ' does not abort the search.
                    mylog.Error("GetSanctionsListHitResultsForPerson  has error for input Person {0}, {1} and output person {2}, {3} with error {4}", personneRecherchee.Nom.Nom, personneRecherchee.Prenom.Nom, personneTrouvee.Nom.Nom, personneTrouvee.Prenom.Nom, ex.Message.ToString)
                End Try

            Next
        End If 'Person Search

        ' Entity branch: only NomSimplifie is compared, with no first name and no Cyrillic
        ' handling. Unlike the person branch, the whole scoring loop runs inside lockSanctions.
        If isFullName = False AndAlso isPerson = False Then
            Dim societeRecherchee = New Societe
            societeRecherchee = GetNomSocieteComplet(Nom.Trim.ToUpper, True)

            '06072020 to improve the performance of the query
            SyncLock lockSanctions
                Dim dtSanctions As New DataTable
                Dim sqlquery As String = "select DISTINCT *, 0 as ScoreRelatif from Sanctions where UID in " _
                      & "(select distinct NoSanction from LienNomSanction where NoNom in " _
                      & "(SELECT NoNom from NUMM where "
                Dim suite As String = ")) " _
                      & "AND LastUpdate>=@DteLastUpdate AND IsPerson=0"
                Dim conditionNom = createSqlCondition(societeRecherchee.NomsIntermediaires, Math.Max((Probabilite / 100 - 0.01), PoidsNomFamille))
                Dim sqlcompleted As String = sqlquery & conditionNom & suite

                Dim dadp As New SQLiteDataAdapter
                dadp.SelectCommand = New SQLiteCommand
                dadp.SelectCommand.Connection = Global_asax.connGlobalSanction
                dadp.SelectCommand.CommandText = sqlcompleted
                dadp.SelectCommand.Parameters.Clear()
                createCmdParameters(societeRecherchee.NomsIntermediaires, dadp.SelectCommand)
                dadp.SelectCommand.Parameters.AddWithValue("@DteLastUpdate", dteBegin)
                dadp.Fill(dtSanctions)

                dvinput = New DataView(dtSanctions)
                ' The in-memory filter restricts rows to entities on top of the IsPerson=0 clause
                ' in the SQL.
                dvinput.RowFilter = condSources & " (isPerson =0)"
                dtinput = dvinput.Table.Clone
                dtinput.Clear()
                dtinput.TableName = "SanctionsList"
                For Each dv As DataRowView In dvinput

                    Dim societeTrouvee = New Societe
                    societeTrouvee = GetNomSocieteComplet(dv("NomSimplifie").ToString.Trim.ToUpper, checkExcludedNames)
                    Dim newScore As Integer = CompareSocietes(societeRecherchee, societeTrouvee)
                    If newScore >= Probabilite Then
                        dv("ScoreRelatif") = newScore
                        dtinput.ImportRow(dv.Row)
                    End If
                Next
            End SyncLock
        End If 'Morale Search

        ' Full-name branch: the SQL has no IsPerson clause, so persons and entities are both
        ' candidates and are compared as composite names.
        If isFullName Then
            Dim nomRecherche = New FullName
            nomRecherche = GetNomComposeComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
            SyncLock lockSanctions

                '06072020 to improve the performance of the query
                Dim dtSanctions As New DataTable
                Dim sqlquery As String = "select DISTINCT *, 0 as ScoreRelatif from Sanctions where UID in " _
                      & "(select distinct NoSanction from LienNomSanction where NoNom in " _
                      & "(SELECT NoNom from NUMM where "
                Dim suite As String = ")) " _
                      & "AND LastUpdate>=@DteLastUpdate"
                Dim conditionNom = createSqlCondition(nomRecherche.NomsIntermediaires, Math.Max((Probabilite / 100 - 0.01), PoidsNomFamille))
                Dim sqlcompleted As String = sqlquery & conditionNom & suite

                Dim dadp As New SQLiteDataAdapter
                dadp.SelectCommand = New SQLiteCommand
                dadp.SelectCommand.Connection = Global_asax.connGlobalSanction
                dadp.SelectCommand.CommandText = sqlcompleted
                dadp.SelectCommand.Parameters.Clear()
                createCmdParameters(nomRecherche.NomsIntermediaires, dadp.SelectCommand)
                dadp.SelectCommand.Parameters.AddWithValue("@DteLastUpdate", dteBegin)
                dadp.Fill(dtSanctions)

                dvinput = New DataView(dtSanctions)
                dvinput.RowFilter = condSources & " (1=1)"
                dtinput = dvinput.Table.Clone
                dtinput.Clear()
                dtinput.TableName = "SanctionsList"
                For Each dv As DataRowView In dvinput

                    Dim Nom1 As String = dv("NomSimplifie").ToString.Trim.ToUpper
                    Dim Prenom1 As String

                    ' For persons, the raw Prenom column is used rather than PrenomSimplifie; for
                    ' entities, the first name is left empty so only the name takes part in the
                    ' comparison.
                    If dv("IsPerson") = True Then
                        Prenom1 = estNull(dv("Prenom"), String.Empty).ToString.Trim.ToUpper
                    Else
                        Prenom1 = String.Empty
                    End If
                    If nameIsCyrillic Then
                        If isCyrillic(Nom1) OrElse isCyrillic(Prenom1) Then
                            Nom1 = getRomanFromCyrillic(Nom1, "PASSPORT1997")
                            If Prenom1 <> String.Empty Then
                                Prenom1 = getRomanFromCyrillic(Prenom1, "PASSPORT1997")
                            End If
                        End If
                    End If

                    Dim nomTrouve = New FullName
                    nomTrouve = GetNomComposeComplet(Nom1, Prenom1, checkExcludedNames)

                    Dim newScore As Integer = CompareFullNames(nomRecherche, nomTrouve)
                    If newScore >= Probabilite Then
                        dv("ScoreRelatif") = newScore
                        dtinput.ImportRow(dv.Row)
                    End If
                Next
            End SyncLock
        End If

        ' Returns the DefaultView of the hit table, so the caller sees only rows that passed the
        ' score test, highest score first.
        Dim dvSanctions As New DataView
        SyncLock lockSanctions
            dvSanctions = dtinput.DefaultView
            dvSanctions.RowFilter = "ScoreRelatif >=0"
            dvSanctions.Sort = "ScoreRelatif DESC"
        End SyncLock
        Return dvSanctions
    End Function

    ''' <summary>
    ''' Builds a DataView RowFilter expression, not SQL, from the first five characters of each
    ''' name. Each piece matches a value starting with that prefix or containing it after a space.
    ''' Name terms are ORed together; first-name terms, if any, form a second ORed group joined with
    ''' AND. Example: DUPONTEL gives "(NomSimplifie like 'DUPON%' OR NomSimplifie like '% DUPON%')".
    ''' </summary>
    Private Function getConditionNom(ByVal nums As List(Of Num), ByVal prenums As List(Of Num)) As String
        Dim conditionNom As String = String.Empty
        Dim debut As String = "("
        Dim fin As String = ")"
        Dim op As String = String.Empty
        For Each nm As Num In nums
            Dim ChaineNom As String = nm.Nom.Replace("'", "''").Trim.ToUpper
            ' "&" is replaced by "+" in names only; first-name prefixes keep it as written.
            ChaineNom = ChaineNom.Replace("&", "+").Trim.ToUpper
            ' A name of five or more characters is cut to exactly five; shorter names are used
            ' whole.
            If ChaineNom.Length > 4 Then ChaineNom = ChaineNom.Substring(0, 5)
            conditionNom &= op & String.Format("NomSimplifie like '{0}%' OR NomSimplifie like '% {0}%'", ChaineNom)
            op = " OR "
        Next
        conditionNom = debut & conditionNom & fin

        ' Assigning to the function name sets the return value, which the first-name block then
        ' extends with &=.
        getConditionNom = conditionNom
        Dim conditionPrenom As String = String.Empty
        If prenums.Count > 0 Then

            Dim opPrenom As String = String.Empty
            For Each nm As Num In prenums
                Dim ChainePrenom As String = nm.Nom.Replace("'", "''").Trim.ToUpper
                If ChainePrenom.Length > 4 Then ChainePrenom = ChainePrenom.Substring(0, 5)
                conditionPrenom &= opPrenom & String.Format("PrenomSimplifie like '{0}%' OR PrenomSimplifie like '% {0}%'", ChainePrenom)
                opPrenom = " OR "
            Next
            conditionPrenom = debut & conditionPrenom & fin
            getConditionNom &= " AND " & conditionPrenom
        End If
    End Function

#End Region
#Region "Peps"
    ''' <summary>
    ''' Folds every table of the DataSet into one new table with DataTable.Merge, which also adds
    ''' any columns not yet present. An empty DataSet yields an empty table.
    ''' </summary>
    Private Function mergeDatatable(ByVal dsInput As DataSet) As DataTable
        Dim dtOutput As New DataTable

        For Each dt As DataTable In dsInput.Tables
            dtOutput.Merge(dt)
        Next
        mergeDatatable = dtOutput
    End Function

    ''' <summary>
    ''' PEP search with two modes: isFullName chooses FullName plus CompareFullNames, otherwise
    ''' Personne plus ComparePersons. Countries is a semicolon list of nationality codes, with
    ''' empty, "*" or "ALL" meaning no filter. After scoring, the result is also limited to rows
    ''' whose DteLastCIA is on or after dteBegin.
    ''' </summary>
    Private Function GetPepListHitResultsForPerson(ByVal Nom As String, ByVal Prenom As String, ByVal isFullName As Boolean, ByVal Probabilite As Double, ByVal Countries As String, ByVal dteBegin As DateTime, ByVal nameIsCyrillic As Boolean) As DataView
        Dim dtinput As New DataTable
        Dim dvPeps As New DataView

        Dim personneRecherchee = New Personne
        Dim nomRecherche = New FullName

        Dim conditionNom As New List(Of Num)
        If isFullName = True Then
            nomRecherche = GetNomComposeComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
            conditionNom = nomRecherche.NomsIntermediaires
        Else
            personneRecherchee = GetNomComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
            conditionNom = personneRecherchee.NomsIntermediaires
        End If

        Dim dtPeps As New DataTable
        Dim dvPepList As DataView
        SyncLock lockPeps
            ' The aliases add Nationalite and BirthDate copies of Nationality and YearOfBirth next
            ' to the original columns, alongside a zero ScoreRelatif.
            Dim sqlquery As String = "select *, 0 as ScoreRelatif, Nationality as Nationalite, YearOfBirth as BirthDate from peps where id in " _
                          & "(select distinct nopep from liennompep where nonom in " _
                          & "(select nonom from numm where "
            Dim suite As String = ")) AND DteLastUpdate>=@DteLastUpdate"
            ' Uses the same threshold rule as the sanctions search. Example: Probabilite 90 gives
            ' 0.89 unless PoidsNomFamille is higher.
            Dim conditionNomComplete = createSqlCondition(conditionNom, Math.Max((Probabilite / 100 - 0.01), PoidsNomFamille))
            Dim sqlcompleted As String = sqlquery & conditionNomComplete & suite
            Dim dadp As New SQLiteDataAdapter

            dadp.SelectCommand = New SQLiteCommand
            dadp.SelectCommand.Connection = Global_asax.connGlobalPep
            dadp.SelectCommand.CommandText = sqlcompleted
            dadp.SelectCommand.Parameters.Clear()

            createCmdParameters(conditionNom, dadp.SelectCommand)
            dadp.SelectCommand.Parameters.AddWithValue("@DteLastUpdate", dteBegin)

            dadp.Fill(dtPeps)
            dtinput = dtPeps.Clone
            dtinput.Clear()
            dtinput.TableName = "PepsList"
            dvPepList = New DataView(dtPeps)
            ' The empty Then branch leaves dvPepList unfiltered.
            If Countries = String.Empty OrElse Countries = "*" OrElse Countries.ToUpper = "ALL" Then
            Else
                Dim listCountries As String() = Countries.Split(";")
                If listCountries.Length > 0 Then
                    Dim chaine As String = ""
                    For Each temp As String In listCountries
                        ' Example: "fr; de" builds "Nationality IN ( 'FR', 'DE',  'ZZ') ". The
                        ' fixed 'ZZ' entry also absorbs the trailing comma of the last code.
                        chaine += "'" & temp.Trim.ToUpper.Replace("'", "''") & "', "
                    Next
                    Dim debut As String = "Nationality IN ( "
                    Dim finCondi As String = " 'ZZ') "
                    Dim champCondi As String = debut & chaine & finCondi

                    ' where there is 'ZZ' value for the nationality, the nationality is considered to apply for everyone
                    dvPepList.RowFilter = champCondi
                End If


            End If

        End SyncLock


        ' Candidates are iterated outside lockPeps. Row reads and writes reacquire it.
        For Each dv As DataRowView In dvPepList
            Dim personneTrouvee = New Personne
            Dim nomTrouve = New FullName
            Dim Nom1 As String
            Dim Prenom1 As String
            Dim newScore As Integer
            Try
                SyncLock lockPeps
                    Nom1 = dv("NomSimplifie").ToString.ToUpper
                    If isFullName = True Then
                        ' Full-name mode compares against the raw Prenom column, while person mode
                        ' uses PrenomSimplifie. Both pass String.Empty to estNull as the fallback.
                        Prenom1 = estNull(dv("Prenom"), String.Empty).ToString.ToUpper
                    Else
                        Prenom1 = estNull(dv("PrenomSimplifie"), String.Empty).ToString.ToUpper
                    End If
                End SyncLock
                If nameIsCyrillic Then
                    If isCyrillic(Nom1) OrElse isCyrillic(Prenom1) Then
                        Nom1 = getRomanFromCyrillic(Nom1, "PASSPORT1997")
                        If Prenom1 <> String.Empty Then
                            Prenom1 = getRomanFromCyrillic(Prenom1, "PASSPORT1997")
                        End If
                    End If
                End If
                If isFullName = True Then
                    nomTrouve = GetNomComposeComplet(Nom1.ToUpper, Prenom1.ToUpper, checkExcludedNames)
                    newScore = CompareFullNames(nomRecherche, nomTrouve)
                Else
                    personneTrouvee = GetNomComplet(Nom1.ToUpper, Prenom1.ToUpper, checkExcludedNames)
                    newScore = ComparePersons(personneRecherchee, personneTrouvee, Probabilite)
                End If

                If newScore >= Probabilite Then
                    SyncLock lockPeps
                        ' The inner Try keeps an import failure from reaching the outer handler,
                        ' so it is logged with its own message and scoring continues.
                        Try
                            dv("ScoreRelatif") = newScore
                            dtinput.ImportRow(dv.Row)
                        Catch ex As Exception
                            mylog.Error("PEP import row with {0}", ex.Message.ToString)
                        End Try
                    End SyncLock

                End If
            Catch ex As Exception
                ' Logs the stack trace rather than the message, unlike the sanctions search.
                mylog.Error("GetPepListHitResultsForPerson  has error for input Person {0}, {1} and output person {2}, {3} with error {4}", personneRecherchee.Nom.Nom, personneRecherchee.Prenom.Nom, personneTrouvee.Nom.Nom, personneTrouvee.Prenom.Nom, ex.StackTrace.ToString)
            End Try

        Next
        SyncLock lockPeps
            dvPeps = dtinput.DefaultView
            ' The date is written as a #month/day/year# literal, the form DataView expressions
            ' expect. Example: day 3 of month 2 becomes "#2/3/" followed by the year and "#". Rows
            ' failing this test were still scored above but are hidden here.
            dvPeps.RowFilter = "ScoreRelatif >=0 AND DteLastCIA>= #" & Month(dteBegin) & "/" & Day(dteBegin) & "/" & Year(dteBegin) & "#"
            dvPeps.Sort = "ScoreRelatif DESC"
        End SyncLock
        Return dvPeps
    End Function
    ''' <summary>
    ''' Same scoring as GetPepListHitResultsForPerson, but the candidates come from the caller's
    ''' dtInput instead of a database query. Every row passing the date and country filter is
    ''' scored, because there is no name pre-filter. dtInput must carry DteLastCIA, Nationality,
    ''' NomSimplifie, Prenom, PrenomSimplifie and ScoreRelatif.
    ''' </summary>
    Private Function GetPartialPepListHitResultsForPerson_Old(ByVal Nom As String, ByVal Prenom As String, ByVal isFullName As Boolean, ByVal Probabilite As Double, ByVal Countries As String, ByVal dteBegin As DateTime, ByVal dtInput As DataTable, ByVal nameIsCyrillic As Boolean) As DataView
        Dim dtOutput As New DataTable
        SyncLock lockPeps
            ' The clone gives the output table dtInput's schema with no rows.
            dtOutput = dtInput.Clone
            dtOutput.Clear()
        End SyncLock

        Dim dvPeps As New DataView
        Dim personneRecherchee = New Personne
        Dim nomRecherche = New FullName
        If isFullName = True Then
            nomRecherche = GetNomComposeComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
        Else
            personneRecherchee = GetNomComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)
        End If

        Dim dvPepList As New DataView

        SyncLock lockPeps
            ' The view is built over a Copy, so the ScoreRelatif values written during scoring
            ' change the copy and not the caller's table.
            dvPepList = New DataView(dtInput.Copy)

            ' The date filter is set first, so the country clause below starts with " AND " and is
            ' appended with &=.
            dvPepList.RowFilter = "DteLastCIA>= #" & Month(dteBegin) & "/" & Day(dteBegin) & "/" & Year(dteBegin) & "#"
            If Countries = String.Empty OrElse Countries = "*" OrElse Countries.ToUpper = "ALL" Then
            Else
                Dim listCountries As String() = Countries.Split(";")
                If listCountries.Length > 0 Then
                    Dim chaine As String = ""
                    For Each temp As String In listCountries
                        chaine += "'" & temp.Trim.ToUpper.Replace("'", "''") & "', "
                    Next
                    Dim debut As String = " AND Nationality IN ( "
                    Dim suite As String = " 'ZZ') "
                    Dim champCondi As String = debut & chaine & suite

                    ' where there is 'ZZ' value for the nationality, the nationality is considered to apply for everyone
                    dvPepList.RowFilter &= champCondi
                End If


            End If
        End SyncLock
        For Each dv As DataRowView In dvPepList
            Dim personneTrouvee = New Personne
            Dim nomTrouve = New FullName
            Dim Nom1 As String
            Dim Prenom1 As String
            Dim newScore As Integer
            Try
                SyncLock lockPeps
                    Nom1 = dv("NomSimplifie").ToString.ToUpper
                    If isFullName = True Then
                        Prenom1 = estNull(dv("Prenom"), String.Empty).ToString.ToUpper
                    Else
                        Prenom1 = estNull(dv("PrenomSimplifie"), String.Empty).ToString.ToUpper
                    End If
                End SyncLock
                If nameIsCyrillic Then
                    If isCyrillic(Nom1) OrElse isCyrillic(Prenom1) Then
                        Nom1 = getRomanFromCyrillic(Nom1, "PASSPORT1997")
                        If Prenom1 <> String.Empty Then
                            Prenom1 = getRomanFromCyrillic(Prenom1, "PASSPORT1997")
                        End If
                    End If
                End If
                If isFullName = True Then
                    nomTrouve = GetNomComposeComplet(Nom1.ToUpper, Prenom1.ToUpper, checkExcludedNames)
                    newScore = CompareFullNames(nomRecherche, nomTrouve)
                Else
                    personneTrouvee = GetNomComplet(Nom1.ToUpper, Prenom1.ToUpper, checkExcludedNames)
                    newScore = ComparePersons(personneRecherchee, personneTrouvee, Probabilite)
                End If
                If newScore >= Probabilite Then
                    SyncLock lockPeps
                        Try
                            dv("ScoreRelatif") = newScore
                            dtOutput.ImportRow(dv.Row)
                        Catch ex As Exception
                            mylog.Error("PEP import row with {0}", ex.Message.ToString)
                        End Try
                    End SyncLock

                End If
            Catch ex As Exception
                mylog.Error("GetPartialPepListHitResultsForPerson  has error for input Person {0}, {1} and output person {2}, {3} with error {4}", personneRecherchee.Nom.Nom, personneRecherchee.Prenom.Nom, personneTrouvee.Nom.Nom, personneTrouvee.Prenom.Nom, ex.StackTrace.ToString)
            End Try

        Next
        SyncLock lockPeps
            dvPeps = dtOutput.DefaultView
            ' Reapplies the date test on the output. Every imported row already passed it through
            ' dvPepList.
            dvPeps.RowFilter = "ScoreRelatif >=0 AND DteLastCIA>= #" & Month(dteBegin) & "/" & Day(dteBegin) & "/" & Year(dteBegin) & "#"
            dvPeps.Sort = "ScoreRelatif DESC"
        End SyncLock

        Return dvPeps

    End Function
    ''' <summary>
    ''' Fast person-only lookup: instead of scoring, it returns a view over the caller's dtInput
    ''' filtered by the name-prefix LIKE expression from getConditionNom and by DteLastCIA. Rows are
    ''' sorted by whatever ScoreRelatif values dtInput already holds. The view is live on the
    ''' caller's table, not on a copy.
    ''' </summary>
    Private Function GetQuickPartialPepListHitResultsForPerson(ByVal Nom As String, ByVal Prenom As String, ByVal Probabilite As Double, ByVal dteBegin As DateTime, ByVal dtInput As DataTable, ByVal nameIsCyrillic As Boolean) As DataView
        Dim dtOutput As New DataTable
        dtOutput = dtInput.Clone
        dtOutput.Clear()

        Dim personneRecherchee = New Personne
        personneRecherchee = GetNomComplet(Nom.Trim.ToUpper, Prenom.Trim.ToUpper, True)

        Dim dvPepList As New DataView(dtInput)

        Dim condition As String = getConditionNom(personneRecherchee.NomsIntermediaires, personneRecherchee.PrenomsIntermediaires)

        ' The condition from getConditionNom always ends with ")", so joining it directly to "AND"
        ' without a space still parses.
        dvPepList.RowFilter = condition & "AND (DteLastCIA>= #" _
            & Month(dteBegin) & "/" _
            & Day(dteBegin) & "/" _
            & Year(dteBegin) & "#)"
        dvPepList.Sort = "ScoreRelatif DESC"
        Return dvPepList

    End Function
#End Region

End Class
