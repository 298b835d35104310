Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Web.Script.Serialization
Imports Npgsql

''' <summary>The running site (SITE_URL) and its database (Web.config under SITE_ROOT), as site.sh test hands them on.</summary>
Public Module Site
    Public ReadOnly Url As String = Environment.GetEnvironmentVariable("SITE_URL")
    Public ReadOnly Root As String = Environment.GetEnvironmentVariable("SITE_ROOT")
    Public Const PagePath As String = "/src/DL_DialysisAppoinmentHome.aspx"

    Public Sub Sql(ByVal Text As String)
        Dim sConn As String = XDocument.Load(Path.Combine(Root, "Web.config")).Descendants("add").First(Function(x) x.@name = "AppDB").@connectionString
        Using cn As New NpgsqlConnection(sConn), cmd As New NpgsqlCommand(Text, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A browser-like client: cookies kept, redirects followed.</summary>
    Public Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.BaseAddress = New Uri(Url)}
    End Function

    ''' <summary>Opens the page, signs in on the page it is sent to, and returns the page it comes back to.</summary>
    Public Function SignIn(ByVal Client As HttpClient, ByVal UserCode As String) As HttpResponseMessage
        Dim signInPage As Uri = Client.GetAsync(PagePath).Result.RequestMessage.RequestUri
        Dim form As New FormUrlEncodedContent(New Dictionary(Of String, String) From {{"HoCode", "TH"}, {"UserCode", UserCode}, {"UserName", "Test User"}})
        Return Client.PostAsync(signInPage, form).Result
    End Function

    ''' <summary>The page method FillMachineSchedule as the page's script calls it; its answer, or Nothing for null.</summary>
    Public Function Schedule(ByVal Client As HttpClient, ByVal sDate As String, ByVal Machines As String, Optional ByVal Page As String = "0", Optional ByVal DisplayCount As String = "7") As Dictionary(Of String, Object)
        Dim js As New JavaScriptSerializer
        Dim body As String = js.Serialize(New With {.paramData = New Dictionary(Of String, String) From {{"Date", sDate}, {"Machines", Machines}, {"Page", Page}, {"DisplayCount", DisplayCount}}})
        Dim answer As HttpResponseMessage = Client.PostAsync(PagePath & "/FillMachineSchedule", New StringContent(body, Encoding.UTF8, "application/json")).Result
        answer.EnsureSuccessStatusCode()
        Return CType(js.DeserializeObject(answer.Content.ReadAsStringAsync().Result), Dictionary(Of String, Object))("d")
    End Function
End Module
