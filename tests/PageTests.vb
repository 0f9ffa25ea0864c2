' Serves a copy of the page with ./serve and GETs /Default.aspx with each test's own music.xml.
Public Class Server
    Implements IDisposable
    ''' <summary>
    ''' Goes four directories up from the test binary's folder, where the src folder and the serve
    ''' script are looked up.
    ''' </summary>
    ReadOnly root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    ''' <summary>
    ''' Each Server gets its own new temp folder, which Dispose deletes.
    ''' </summary>
    ReadOnly site As String = Directory.CreateTempSubdirectory().FullName
    ReadOnly serve As Process
    ReadOnly client As New Http.HttpClient()

    Public Sub New()
        ' The config folder has to exist before Page can save music.xml into it.
        Directory.CreateDirectory(Path.Combine(site, "config"))
        For Each name In {"Default.aspx", "Default.aspx.vb"}
            File.Copy(Path.Combine(root, "src", name), Path.Combine(site, name))
        Next
        Dim start As New ProcessStartInfo(Path.Combine(root, "serve"), site)
        ' This port must match the one in the URL that Page requests.
        start.Environment("PORT") = "8180"
        serve = Process.Start(start)
    End Sub

    Public Function Page(ParamArray albums As XElement()) As (Status As HttpStatusCode, Body As String)
        ' Every call overwrites music.xml, so a request sees only the albums from the latest call;
        ' with no albums the file holds an empty MusicList.
        Call <MusicList><%= albums %></MusicList>.Save(Path.Combine(site, "config", "music.xml"))
        ' The server may still be starting, so this tries up to 120 times, one second apart. A
        ' failed connection (an AggregateException from Result) and BadGateway are both retried;
        ' any other status is returned, 500 included.
        For attempt = 1 To 120
            Try
                Dim response = client.GetAsync("http://127.0.0.1:8180/Default.aspx").Result
                If response.StatusCode <> HttpStatusCode.BadGateway Then
                    Return (response.StatusCode, response.Content.ReadAsStringAsync().Result)
                End If
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(1000)
        Next
        Throw New TimeoutException("the site did not answer")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing True kills the whole process tree that serve started.
        serve.Kill(True)
        serve.WaitForExit()
        Directory.Delete(site, True)
    End Sub
End Class

Public Class PageTests
    Implements IClassFixture(Of Server)
    ''' <summary>
    ''' Every test in this class shares one Server through the class fixture.
    ''' </summary>
    ReadOnly server As Server

    Public Sub New(server As Server)
        Me.server = server
    End Sub

    ''' <summary>
    ''' Album(3) gives title Title3, release Year3 and path dir\sub3, all with backslashes.
    ''' </summary>
    Private Shared Function Album(i As Integer, Optional desc As String = "short") As XElement
        Return <music><title>Title<%= i %></title><release>Year<%= i %></release><composer>C</composer>
                   <desc><%= desc %></desc><path>dir\sub<%= i %></path><cover>art\c.jpg</cover></music>
    End Function

    Private Function Albums(count As Integer) As String
        Return server.Page(Enumerable.Range(0, count).Select(Function(i) Album(i)).ToArray()).Body
    End Function

    <Fact>
    Public Sub AlbumListWritesABlockPerAlbum()
        Dim page = server.Page(Album(0, "Top #1 of the year, remastered"), Album(1))
        Assert.Equal(HttpStatusCode.OK, page.Status)
        ' Splitting on the item div and skipping the text before the first one leaves one string
        ' per album block.
        Dim blocks = page.Body.Split("<div class=""item"">").Skip(1).ToArray()
        Assert.Equal(2, blocks.Length)
        For i = 0 To 1
            Assert.Contains(">Title" & i & "</a>", blocks(i))
            Assert.Contains(">Year" & i & "</p>", blocks(i))
            ' The split-count-minus-one counts the play links for this album; each block must have
            ' exactly three.
            Assert.Equal(3, blocks(i).Split("""play.aspx?playlist=" & i & """").Length - 1)
            ' The backslashes in path and cover must come out as forward slashes under
            ' ../../access_res_music.
            Assert.Contains("""../../access_res_music/dir/sub" & i & "/art/c.jpg""", blocks(i))
        Next
        ' The long description must be cut to its first 25 characters and followed by " ...".
        Assert.Contains(">Top #1 of the year, remas ...</p>", blocks(0))
        Assert.Contains(">short</p>", blocks(1))
    End Sub

    <Fact>
    Public Sub AlbumIdsCountFromOne()
        Assert.Contains("var ids = [1,2,3];", Albums(3))
    End Sub

    <Fact>
    Public Sub GridLayoutClosesEveryGroup()
        Assert.Contains("var layout = ["".."",""..""];", Albums(4))
        ' With five albums the last group holds one album and must still be written.
        Assert.Contains("var layout = ["".."","".."","".""];", Albums(5))
    End Sub

    <Fact>
    Public Sub MissingChildFailsAndNoAlbumsWriteNothing()
        Dim untitled = Album(0)
        untitled.Element("title").Remove()
        ' An album missing its title element must make the page fail with 500.
        Assert.Equal(HttpStatusCode.InternalServerError, server.Page(untitled).Status)
        Dim page = server.Page()
        Assert.Equal(HttpStatusCode.OK, page.Status)
        Assert.DoesNotContain("class=""item""", page.Body)
        Assert.Contains("var ids = [];", page.Body)
        Assert.Contains("var layout = [];", page.Body)
    End Sub
End Class
