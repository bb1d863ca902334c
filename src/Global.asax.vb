Imports System.Configuration
Imports System.Data.SQLite

Public Class Global_asax
    Inherits System.Web.HttpApplication

    ' The three lists are opened once for the whole application and shared by every Namecheck
    ' instance.
    Public Shared connGlobalSanction As SQLiteConnection
    Public Shared connGlobalPep As SQLiteConnection
    Public Shared connGlobalInterpol As SQLiteConnection

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Registered before the connections open, so that each of them has the function.
        SQLiteFunction.RegisterFunction(GetType(FastensteinCorrectedScore))
        connGlobalSanction = openList("Sanctions")
        connGlobalPep = openList("Peps")
        connGlobalInterpol = openList("Interpol")

        Application("ExcludedNames") = loadTable("SELECT Typus, Nom FROM NomsExclus")
        Application("TransformedNames") = loadTable("SELECT Typus, Depart, Destination FROM NomsTransformes")
        Dim changedCharacters As DataTable = loadTable("SELECT Depart, Destination FROM CaracteresRemplaces")
        Application("ChangedCharacters") = changedCharacters
        Dim departs As String = String.Empty
        For Each r As DataRow In changedCharacters.Rows
            departs &= r("Depart").ToString
        Next
        Application("ChangedCharactersString") = departs.ToCharArray
        Application("Countries") = loadTable("SELECT Code, Risk FROM Pays")
    End Sub

    Private Shared Function openList(ByVal name As String) As SQLiteConnection
        Dim conn As New SQLiteConnection(ConfigurationManager.ConnectionStrings(name).ConnectionString)
        conn.Open()
        Return conn
    End Function

    Private Shared Function loadTable(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using dadp As New SQLiteDataAdapter(sql, connGlobalSanction)
            dadp.Fill(dt)
        End Using
        Return dt
    End Function
End Class

''' <summary>
''' The similarity of two names from 0 to 1: one less the Levenshtein distance divided by the
''' longer length. "DUPONT" and "DUPOND" give 1 - 1/6 = 0.83.
''' </summary>
<SQLiteFunction(Name:="FastensteinCorrectedScore", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class FastensteinCorrectedScore
    Inherits SQLiteFunction

    Public Overrides Function Invoke(ByVal args() As Object) As Object
        Dim nom1 As String = args(0).ToString
        Dim nom2 As String = args(1).ToString
        Dim longueur As Integer = Math.Max(nom1.Length, nom2.Length)
        If longueur = 0 Then Return 1.0
        Return 1 - Fastenshtein.Levenshtein.Distance(nom1, nom2) / longueur
    End Function
End Class
