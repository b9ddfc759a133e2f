''' <summary>
''' Exercises the WAML handler over HTTP through one Site fixture, which xUnit creates once for the
''' class and passes to the constructor; each test writes its own .waml file, downloads it, and
''' checks the body or headers.
''' </summary>
Public Class WamlHandlerTests
    Implements IClassFixture(Of Site)

    Private ReadOnly Site As Site

    Public Sub New(ByVal Site As Site)
        Me.Site = Site
    End Sub

    <Fact>
    Public Sub SourceModeAnswersThePagesOwnXml()
        Site.Write("page.waml", "<waml><p>a<br/></p></waml>")
        Assert.Equal("<waml><p>a<br/></p></waml>", Site.Client.DownloadString("page.waml?mode=Source"))
        Assert.Equal("text/xml", Site.Client.ResponseHeaders("Content-Type"))
    End Sub

    <Fact>
    Public Sub RendersThePageToHtml()
        Site.Write("render.waml", "<waml><h1 class=""t"">Hi &amp; bye</h1><div id=""x""/><p>a<br/>b</p></waml>")
        Assert.Equal("<html><body><h1 class=""t"">Hi &amp; bye</h1><div id=""x""></div><p>a<br />b</p></body></html>", Site.Client.DownloadString("render.waml"))
        Assert.Equal(AssemblyName.GetAssemblyName(Site.Source & "bin/WAML.dll").Version.ToString, Site.Client.ResponseHeaders("WAML-Version"))
    End Sub

    <Fact>
    Public Sub BrokenPageAnswersItsEncodedErrorAndPath()
        Site.Write("broken.waml", "<waml><b></waml>")
        ' The expected body is the parser's message HTML-encoded, with apostrophes as &#39;,
        ' followed by <p/> and the page's full path under Root.
        Assert.Equal("The &#39;b&#39; start tag on line 1 position 8 does not match the end tag of &#39;waml&#39;. Line 1, position 12. <p/>{Path: " & Site.Root & "broken.waml}", Site.Client.DownloadString("broken.waml"))
    End Sub
End Class
