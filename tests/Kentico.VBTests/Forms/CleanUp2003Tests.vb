Imports System.Windows.Forms
Imports CleanUp2003

Public Class CleanUp2003Tests

    ''' <summary>
    ''' A VS2003 project with a page (saved with a byte order mark), its code file and a missing
    ''' file, cleaned with every option.
    ''' </summary>
    <Fact>
    Public Sub CleansTheFilesOfAProjectWithEachOption()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "cleanup2003-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Four entries, of which only Default.aspx and Default.aspx.vb are written; Missing.aspx
        ' is the one the log must report as unreadable.
        File.WriteAllText(Path.Combine(dir, "Site.vbproj"), "<VisualStudioProject><VisualBasic><Files><Include>" &
            "<File RelPath=""Default.aspx"" /><File RelPath=""Default.aspx.vb"" /><File RelPath=""Missing.aspx"" /><File RelPath=""Logo.gif"" />" &
            "</Include></Files></VisualBasic></VisualStudioProject>")
        ' Upper-case VS2003 markup with unquoted attributes and a GridLayout body, saved as UTF-8
        ' with a byte order mark because UTF8Encoding is given True.
        File.WriteAllText(Path.Combine(dir, "Default.aspx"),
            "<HTML>" & vbLf & "<%@ Page Language=""vb"" Inherits=""Site.Default"" %>" & vbLf &
            "<BODY MS_POSITIONING=""GridLayout"">" & vbLf & "<TABLE WIDTH=100><TR><TD>a<BR></TD></TR></TABLE>" & vbLf &
            "<P>Don't <B>stop</B>, it's <A HREF=""About.aspx"">About</A></P>" & vbLf & "</BODY>" & vbLf & "</HTML>" & vbLf, New System.Text.UTF8Encoding(True))
        ' A declaration without an initializer and a ConfigurationSettings call, both of which the
        ' cleaning is expected to rewrite.
        File.WriteAllText(Path.Combine(dir, "Default.aspx.vb"),
            "Dim s As String" & vbLf & "s = ConfigurationSettings.AppSettings(""a"")" & vbLf)

        Using form As New CleanUp2003Form()
            form.Show()
            ' Controls are looked up by name through FormDriver.Find, so renaming a control on the
            ' form breaks this test.
            Find(Of TextBox)(form, "TextBoxProject").Text = Path.Combine(dir, "Site.vbproj")
            ' The assertions below rely on the click finishing the whole cleaning before it
            ' returns, on this same thread.
            Find(Of Button)(form, "ButtonStart").PerformClick()

            Dim page As String = File.ReadAllText(Path.Combine(dir, "Default.aspx"))
            ' The Page directive is moved in front of the html tag, the page's line endings become
            ' CRLF, and the html tag gains the XHTML namespace.
            Assert.StartsWith("<%@ Page Language=""vb"" Inherits=""Site.Default"" %>" & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"" >", page)
            Assert.Contains("<body >", page)
            Assert.Contains("<table width=""100""><tr><td>a<br/></td></tr></table>", page)
            Assert.Contains("<p>Don't <b>stop</b>, it's <a href=""About.aspx"">About</a></p>", page)
            ' 0xEF is the first byte of the UTF-8 byte order mark, so the rewritten page must keep
            ' the mark it was read with.
            Assert.Equal(&HEF, File.ReadAllBytes(Path.Combine(dir, "Default.aspx"))(0))
            ' The code file keeps its LF line endings, unlike the page.
            Assert.Equal("Dim s As String = Nothing" & vbLf & "s = ConfigurationManager.AppSettings(""a"")" & vbLf, File.ReadAllText(Path.Combine(dir, "Default.aspx.vb")))
            Dim log As String = Find(Of TextBox)(form, "TextBoxProgres").Text
            Assert.StartsWith("Done", log)
            ' The listed file that does not exist is reported in the log and does not stop the
            ' other files from being cleaned.
            Assert.Contains("File Missing.aspx - read failed!", log)
            Assert.Equal(3, Find(Of ProgressBar)(form, "ProgressBar1").Value)
        End Using
        Directory.Delete(dir, True)
    End Sub

End Class
