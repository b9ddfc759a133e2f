' An extension object as bin/wamlext.xml names it: the handler sets its context, the stylesheet calls it.
Public Class Ext
    ''' <summary>
    ''' Query reads the query string through this field, so it must be set before the stylesheet
    ''' calls Query; while it is Nothing, Query throws a NullReferenceException.
    ''' </summary>
    Public context As System.Web.HttpContext

    Public Function Query(ByVal Name As String) As String
        ' For page.waml?x=1, Query("x") returns "x=1".
        Return Name & "=" & context.Request.QueryString(Name)
    End Function
End Class

Public Class ExtensionTests
    <Fact>
    Public Sub StylesheetCallsEachExtensionObject()
        ' The two object entries name the same Ext type under namespaces a and b, and the port
        ' differs from the 8091 that the parameterless Site uses.
        Using Site As New Site(8093, "<extensions><object namespace=""a"" assembly=""WAML.Tests.Ext, WAML.Tests"" /><object namespace=""b"" assembly=""WAML.Tests.Ext, WAML.Tests"" /></extensions>")
            Site.Write("waml/waml.xslt", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" xmlns:a=""urn:a"" xmlns:b=""urn:b""><xsl:output method=""text"" />" &
                       "<xsl:template match=""/""><xsl:value-of select=""a:Query('x')"" />,<xsl:value-of select=""b:Query('y')"" /></xsl:template></xsl:stylesheet>")
            Site.Write("page.waml", "<waml/>")
            ' The expected body is built as a:Query('x') giving x=1, then the literal comma, then
            ' b:Query('y') giving y=2, with no markup because the output method is text.
            Assert.Equal("x=1,y=2", Site.Client.DownloadString("page.waml?x=1&y=2"))
        End Using
    End Sub
End Class
