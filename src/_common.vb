Imports System.Reflection

Module _common
    ''' <summary>
    ''' Read once when the module is first used; the handler sends it as the WAML-Version header.
    ''' </summary>
    Public Version As String = Assembly.GetExecutingAssembly().GetName().Version.ToString
    Friend Function BytesOf(ByVal Data As String) As Byte()
        Return System.Text.Encoding.UTF8.GetBytes(Data)
    End Function
    ''' <summary>
    ''' Looks up "WAML." plus the given name; a missing resource yields a UTF-8 comment naming it,
    ''' and any exception yields its text as bytes.
    ''' </summary>
    Friend Function GetEmbeddedContent(ByVal Resource As String) As Byte()
        Dim A As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim Ns As String = "WAML"
        Try
            Using Stream As System.IO.Stream = A.GetManifestResourceStream(Ns & "." & Resource)
                If Not (Stream Is Nothing) Then
                    ' The upper bound is Length - 1, so the array holds exactly Length bytes.
                    Dim Buffer(CType(Stream.Length - 1, Integer)) As Byte
                    Stream.Read(Buffer, 0, CType(Stream.Length, Integer))
                    Return Buffer
                Else
                    Return (BytesOf("<!--- Resource {" & Resource.ToUpper() & "} not found under " & Ns & " -->"))
                End If
            End Using
        Catch ex As Exception
            Return BytesOf(ex.ToString)
        End Try
    End Function
End Module
