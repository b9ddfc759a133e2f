Imports System
Imports System.Web
Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

''' <summary>
''' Serves a requested file either as its raw XML or as the output of an XSLT transform, with
''' headers that keep the response out of caches.
''' </summary>
Public Class WamlHandler
    Implements IHttpHandler

#Region " HttpHandler "
    Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' Returning False makes ASP.NET create a new handler instance for each request instead
            ' of reusing one.
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
        Dim Request As HttpRequest = context.Request
        Dim Response As HttpResponse = context.Response

        ' Clearing first discards any output buffered before the handler ran; the headers then
        ' mark the response as already expired and uncacheable, and report the module's version
        ' and the generation time.
        Response.Clear()
        Response.Expires = 0
        Response.ExpiresAbsolute = System.DateTime.Today
        Response.AddHeader("pragma", "no-cache")
        Response.AddHeader("cache-control", "private")
        Response.AddHeader("WAML-Version", Version)
        Response.AddHeader("Generated-On", Now)
        Response.CacheControl = "no-cache"

        ' The empty check comes first so ToLower only runs when a mode value exists; any other
        ' mode, in any letter case, falls through to rendering.
        If (Not Request.Item("mode") = "") AndAlso Request.Item("mode").ToLower = "source" Then
            ' dump source of waml
            Response.Clear()
            Response.ContentType = "text/xml"
            Response.WriteFile(Request.PhysicalPath)
        Else
            ' render waml
            Response.Write(Me.RenderWaml(Request.PhysicalPath))
        End If
    End Sub
#End Region

#Region " Helper function "
    ''' <summary>
    ''' Returns the transformed text, or on any failure an HTML-encoded message plus the path, so
    ''' callers get a string rather than an exception.
    ''' </summary>
    Public Function RenderWaml(ByVal Path As String) As String
        Dim ret As String = ""
        Try
            Dim xsl As New XslCompiledTransform
            Dim doc As New XmlDocument
            Dim xt As XmlTextReader
            Dim ea As New XsltArgumentList()

            ' The stylesheet path is fixed relative to the application base directory, not to the
            ' requested file.
            xsl.Load(AppDomain.CurrentDomain.BaseDirectory & "waml\waml.xslt")

            doc.XmlResolver = Nothing
            doc.Load(Path)

            ' Re-reads the parsed document's serialized text through a reader that also has no
            ' resolver.
            Dim strRdr As New StringReader(doc.OuterXml)
            xt = New XmlTextReader(strRdr)
            xt.XmlResolver = Nothing

            ' Provide custom functions
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "bin\wamlext.xml") Then
                Dim xe As New XmlDocument
                Dim ee As XmlNodeList
                Dim eo As Object

                xe.Load(AppDomain.CurrentDomain.BaseDirectory & "bin\wamlext.xml")

                ee = xe.SelectNodes("//extensions/object")
                ' Each object element names a type in its assembly attribute; the instance gets
                ' the current context through late binding and is registered under "urn:" plus its
                ' namespace attribute, so the stylesheet can call it.
                For Each EL As XmlElement In ee
                    eo = Activator.CreateInstance(System.Type.GetType(EL.GetAttribute("assembly")))
                    eo.context = HttpContext.Current
                    ea.AddExtensionObject("urn:" & EL.GetAttribute("namespace"), eo)
                Next
            End If

            Dim sw As New StringWriter
            xsl.Transform(xt, ea, sw)
            xsl = Nothing

            ret = sw.ToString
            ret = ret.Replace("<!---->", "")

        Catch ex As Exception
            ret = HttpUtility.HtmlEncode(ex.Message) & " <p/>{Path: " & HttpUtility.HtmlEncode(Path) & "}"
        End Try

        Return ret
    End Function
#End Region

End Class
