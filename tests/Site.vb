Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Starts the site as scripts/start.sh does, on a copy of src/ (so that what the site writes, its
''' Web.config among it, stays out of the repo) with its own ports, and stops it at the end.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly Raiz As String
    Public ReadOnly Pasta As String
    Public ReadOnly Correio As String
    Public ReadOnly Url As String = "http://127.0.0.1:18080/"
    Public ReadOnly Banco As MongoDB.Driver.MongoDatabase
    Private ReadOnly Inicio As Process
    Private ReadOnly Temp As String

    Public Sub New()
        Raiz = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until the folder holding scripts/start.sh is found.
        ' TrimEnd removes the trailing slash so GetDirectoryName moves to the parent.
        Do Until File.Exists(Path.Combine(Raiz, "scripts", "start.sh"))
            Raiz = Path.GetDirectoryName(Raiz.TrimEnd("/"c))
        Loop
        ' A new folder per fixture keeps runs apart, and Dispose can delete the whole tree.
        Temp = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid.ToString("N"))
        Pasta = Path.Combine(Temp, "site")
        Correio = Path.Combine(Temp, "run", "mail", "new")
        Directory.CreateDirectory(Pasta)
        ' The "/." copies the contents of src, hidden files included, into Pasta rather than
        ' nesting src. WaitForExit ensures Web.config exists before it is read below.
        Process.Start("cp", "-r """ & Path.Combine(Raiz, "src") & "/."" """ & Pasta & """").WaitForExit()
        Dim Config As String = Path.Combine(Pasta, "Web.config")
        ' Points the copy's database at 27117 and its mail port at 2625, the same database port
        ' used for Banco.
        File.WriteAllText(Config, File.ReadAllText(Config).Replace("127.0.0.1:27017", "127.0.0.1:27117").Replace("port=""2525""", "port=""2625"""))

        ' setsid starts the script in its own process group, which Dispose signals as a whole.
        ' Standard output is redirected so readiness can be read.
        Dim Info As New ProcessStartInfo("setsid", "bash scripts/start.sh") With {
            .WorkingDirectory = Raiz, .UseShellExecute = False, .RedirectStandardOutput = True}
        Info.EnvironmentVariables("SITE") = Pasta
        Info.EnvironmentVariables("RUN_DIR") = Path.Combine(Temp, "run")
        Info.EnvironmentVariables("HTTP_PORT") = "18080"
        Info.EnvironmentVariables("FCGI_PORT") = "19000"
        Inicio = Process.Start(Info)
        Dim Linha As String
        Do
            Linha = Inicio.StandardOutput.ReadLine()
            ' A Nothing line means the script's output closed before it reported the site, so
            ' construction fails here.
            If Linha Is Nothing Then Throw New Exception("scripts/start.sh stopped")
        Loop Until Linha.StartsWith("Site at")
        Banco = New MongoDB.Driver.MongoClient("mongodb://127.0.0.1:27117").GetServer.GetDatabase("norrozo")
    End Sub

    ''' <summary>
    ''' A client that keeps its own session cookie.
    ''' </summary>
    Public Function Cliente() As HttpClient
        ' Each client has its own cookie container, so a session from one test does not carry into
        ' another.
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()}) With {.BaseAddress = New Uri(Url)}
    End Function

    Public Shared Function Json(Of T)(resposta As HttpResponseMessage) As T
        ' Blocks on the body and deserializes it without checking the status code.
        Return New JavaScriptSerializer().Deserialize(Of T)(resposta.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>
    ''' caminho is relative to the client's BaseAddress. A body is sent as UTF-8 JSON only when
    ''' corpo is given.
    ''' </summary>
    Public Shared Function Pede(Of T)(c As HttpClient, metodo As String, caminho As String, Optional corpo As Object = Nothing) As T
        Dim Msg As New HttpRequestMessage(New HttpMethod(metodo), caminho)
        If corpo IsNot Nothing Then Msg.Content = New StringContent(New JavaScriptSerializer().Serialize(corpo), Encoding.UTF8, "application/json")
        Return Json(Of T)(c.SendAsync(Msg).Result)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The negative id sends TERM to every process in the group created by setsid, not only the
        ' script.
        Process.Start("bash", "-c ""kill -TERM -- -" & Inicio.Id & """").WaitForExit()
        ' Waits up to 20 seconds before the temporary tree is removed.
        Inicio.WaitForExit(20000)
        Directory.Delete(Temp, True)
    End Sub
End Class

''' <summary>
''' Ties the "Site" collection name to SiteFixture, so tests marked with it share one instance that
''' is disposed after they finish.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class
