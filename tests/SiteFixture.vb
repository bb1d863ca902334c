Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of the built site with its own Web.config settings and lists database (the schema plus
''' lists.sql), started through start.sh on free ports and stopped afterwards.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh temporary folder for each fixture instance, so fixtures never share a site copy or a
    ''' database; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "namecheck-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly demarrage As Process
    Private ReadOnly client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(2)}
    Public ReadOnly BaseUrl As String

    Public Sub New()
        Me.New("false", "false")
    End Sub

    ''' <summary>
    ''' Walks up from the test binaries to the folder holding start.sh, then copies src, rewrites
    ''' Web.config, builds the database and starts the site. The constructor returns only after
    ''' start.sh has printed the base URL.
    ''' </summary>
    Protected Sub New(isProduction As String, isInternalWebservice As String, Optional culture As String = Nothing)
        Dim racine As String = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(racine, "start.sh"))
            racine = Path.GetDirectoryName(racine.TrimEnd(Path.DirectorySeparatorChar))
        End While
        copier(Path.Combine(racine, "src"), Folder)
        Dim stubsPort As Integer = portLibre()
        Dim config As String = Path.Combine(Folder, "Web.config")
        ' These are plain text replacements, so they only take effect when Web.config contains
        ' exactly these attribute strings. IsProduction is changed only from true and
        ' IsInternalWebservice only from false. The stub address moves to the free port that is
        ' also passed as STUBS_PORT.
        File.WriteAllText(config, File.ReadAllText(config) _
            .Replace("""IsProduction"" value=""true""", """IsProduction"" value=""" & isProduction & """") _
            .Replace("""IsInternalWebservice"" value=""false""", """IsInternalWebservice"" value=""" & isInternalWebservice & """") _
            .Replace("127.0.0.1:8091", "127.0.0.1:" & stubsPort))
        ' copier skipped any existing lists.db, so sqlite3 builds a new one from the schema
        ' followed by tests/lists.sql. Closing its input ends the session, and waiting for exit
        ' ensures the data exists before the site starts.
        Dim sqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", Path.Combine(Folder, "App_Data", "lists.db")) With {.RedirectStandardInput = True})
        sqlite.StandardInput.Write(File.ReadAllText(Path.Combine(Folder, "App_Data", "schema.sql")) & File.ReadAllText(Path.Combine(racine, "tests", "lists.sql")))
        sqlite.StandardInput.Close()
        sqlite.WaitForExit()

        Dim info As New ProcessStartInfo("bash", Path.Combine(racine, "start.sh")) With {.RedirectStandardOutput = True}
        info.Environment("NAMECHECK_SITE") = Folder
        info.Environment("NAMECHECK_PORT") = portLibre().ToString()
        info.Environment("STUBS_PORT") = stubsPort.ToString()
        If culture IsNot Nothing Then info.Environment("LC_ALL") = culture
        demarrage = Process.Start(info)
        ' ReadLine blocks until start.sh prints the URL, and returns Nothing if its output closes
        ' first.
        BaseUrl = demarrage.StandardOutput.ReadLine()
        If BaseUrl Is Nothing Then Throw New InvalidOperationException("start.sh did not start the site")
    End Sub

    ''' <summary>
    ''' The answer's XML root: a Fault when the operation failed.
    ''' </summary>
    Public Function [Get](query As String) As XElement
        ' Blocks on each request and parses the body whatever the HTTP status, so a fault is read
        ' like any other answer.
        Return XElement.Parse(client.GetAsync(BaseUrl & "/" & query).Result.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>
    ''' Binding port 0 lets the operating system pick a free loopback port, and the listener stops
    ''' at once so the site or the stubs can bind that port.
    ''' </summary>
    Private Shared Function portLibre() As Integer
        Dim ecoute As New TcpListener(IPAddress.Loopback, 0)
        ecoute.Start()
        Dim port As Integer = CType(ecoute.LocalEndpoint, IPEndPoint).Port
        ecoute.Stop()
        Return port
    End Function

    Private Shared Sub copier(source As String, cible As String)
        Directory.CreateDirectory(cible)
        For Each fichier As String In Directory.GetFiles(source)
            If Not fichier.EndsWith("lists.db") Then File.Copy(fichier, Path.Combine(cible, Path.GetFileName(fichier)))
        Next
        For Each dossier As String In Directory.GetDirectories(source)
            If Path.GetFileName(dossier) <> "obj" Then copier(dossier, Path.Combine(cible, Path.GetFileName(dossier)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends start.sh together with the processes it started, and the folder is
        ' removed only after they have exited.
        demarrage.Kill(True)
        demarrage.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class ProductionSiteFixture
    Inherits SiteFixture
    Public Sub New()
        MyBase.New("true", "false")
    End Sub
End Class

Public Class InternalSiteFixture
    Inherits SiteFixture
    Public Sub New()
        MyBase.New("false", "true")
    End Sub
End Class

Public Class FrenchSiteFixture
    Inherits SiteFixture
    Public Sub New()
        MyBase.New("false", "false", "fr_FR.UTF-8")
    End Sub
End Class
