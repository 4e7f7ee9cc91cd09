' Rewrites the source files listed in a Visual Studio project file in place, driven by the
' checkboxes on the form. ButtonStart_Click reads the project XML twice. The first pass counts the
' .vb, .aspx and .cs entries to size the progress bar. The second pass loads each file, transforms
' it and writes it back. Only .aspx files go through the markup passes, and those passes sit
' between PreFormat and PostFormat. PreFormat hides quotes, brackets and equals signs behind
' placeholder tokens kept in the shared fields, and PostFormat restores them, so both must run on
' the same text with no other PreFormat call in between.
Imports System.Xml
Imports System.Text.RegularExpressions

Public Class CleanUp2003Form

    'The variatble is used temporarily.
    Dim re As Regex
    ''' <summary>
    ''' Placeholder tokens that PreFormat picks for each file. PreFormatMatch1, PostFormat and
    ''' POstFormatMatch read them, so they must not change until PostFormat has run.
    ''' </summary>
    Dim uvoz, apos, mensi, vetsi, rovna As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any constructor code after InitializeComponent call

    End Sub

    ''' <summary>
    ''' Panel4 is enabled only while variable initialization is checked.
    ''' </summary>
    Private Sub CheckBoxInitializeVariables_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxInitializeVariables.CheckedChanged
        If CheckBoxInitializeVariables.Checked Then
            Panel4.Enabled = True
        Else
            Panel4.Enabled = False
        End If
    End Sub

    Private Sub CleanUp2003Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Shows the bar with minimum and maximum both 1 until the real file count is known.
        nastav(1)
    End Sub

    Private Sub ButtonProject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonProject.Click
        'Select the project file.
        Dim OpenFileDialog1 As New OpenFileDialog
        With OpenFileDialog1
            .Filter = "project files (*.vbproj; *.csproj)|*.vbproj;*.csproj|All files (*.*)|*.*"
            ' The dialog result isn't checked, so FileName is copied whichever button closes it;
            ' ButtonStart later rejects a path that doesn't exist.
            .ShowDialog()
            TextBoxProject.Text = .FileName
        End With

    End Sub

    Private Sub ButtonStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStart.Click

        Dim xmlread As XmlTextReader

        'We reset the progress bar.
        ProgressBar1.Value = 1
        TextBoxProgres.Text = ""

        'We validate the path.
        If Not System.IO.File.Exists(TextBoxProject.Text) Then
            MessageBox.Show("Please select a valid project path.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
        Else
            'We validate the entering
            If CheckBoxInitializeVariables.Checked Then
                ' Trim(" ") strips only spaces, so a field holding a tab still passes.
                If TextBoxType.Text.Trim(" ") = "" Or TextBoxValue.Text.Trim(" ") = "" Then
                    MessageBox.Show("Please fill corectli field 'Type name' or 'Initialize value'.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
                    Exit Sub
                End If
            End If

            ButtonStart.Enabled = False
            Try
                'We read all the files and we count the objects.
                xmlread = New XmlTextReader(TextBoxProject.Text)
                Dim counterISFile As Integer = 0
                Do While xmlread.Read()
                    If xmlread.Name.Trim(" ").ToLower = "file" Then
                        ' EndsWith is case-sensitive here, so an entry ending ".VB" is neither
                        ' counted nor processed.
                        If xmlread("RelPath").EndsWith(".vb") Or xmlread("RelPath").EndsWith(".aspx") Or xmlread("RelPath").EndsWith(".cs") Then
                            counterISFile += 1
                        End If
                    End If
                Loop
                nastav(counterISFile)
                xmlread.Close()

                'We read the file and convert it.
                xmlread = New XmlTextReader(TextBoxProject.Text)
                Do While xmlread.Read()
                    If xmlread.Name.Trim(" ").ToLower = "file" Then
                        If xmlread("RelPath").EndsWith(".vb") Or xmlread("RelPath").EndsWith(".aspx") Or xmlread("RelPath").EndsWith(".cs") Then
                            TextBoxProgres.Text = "Processing file: " & xmlread("RelPath") & vbNewLine & TextBoxProgres.Text
                            'We read files
                            If System.IO.File.Exists(System.IO.Path.GetDirectoryName(TextBoxProject.Text) & "\" & xmlread("RelPath")) Then
                                Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(System.IO.Path.GetDirectoryName(TextBoxProject.Text) & "\" & xmlread("RelPath"))
                                ' Tries strict UTF-8 first; throwOnInvalid makes bytes that aren't
                                ' valid UTF-8 raise DecoderFallbackException, which falls back to
                                ' the system's default ANSI code page.
                                Dim fileEncoding As System.Text.Encoding = New System.Text.UTF8Encoding(False, True)
                                Try
                                    fileEncoding.GetString(fileBytes)
                                Catch exDecode As System.Text.DecoderFallbackException
                                    fileEncoding = System.Text.Encoding.Default
                                End Try
                                ' detectEncodingFromByteOrderMarks lets a byte order mark override
                                ' the guessed encoding.
                                Dim myFile As New System.IO.StreamReader(New System.IO.MemoryStream(fileBytes), fileEncoding, True)
                                Dim strHtml As String = myFile.ReadToEnd
                                ' Read after ReadToEnd so it reflects any byte order mark found;
                                ' the writer reuses it, so the file is saved in the encoding it
                                ' was read with.
                                fileEncoding = myFile.CurrentEncoding
                                myFile.Close()

                                'We convert the file.
                                If Not (xmlread("RelPath").EndsWith(".vb") Or xmlread("RelPath").EndsWith(".cs")) Then
                                    strHtml = PreFormat(strHtml)
                                    If CheckBoxQuotationMarks.Checked Then strHtml = QuotationMarks(strHtml)
                                    If CheckBoxEndTag.Checked Then strHtml = EndTag(strHtml)
                                    If CheckBoxhtmlXmlns.Checked Then strHtml = HtmlXmlns(strHtml)
                                    If CheckBoxLowerCase.Checked Then strHtml = LowerCase(strHtml)
                                    If CheckBoxFirstPageDirect.Checked Then strHtml = FirstPageDirective(strHtml)
                                    If CheckBoxMS_POSITIONING.Checked Then strHtml = MS_POSITIONING(strHtml)
                                    strHtml = PostFormat(strHtml)
                                End If

                                ' These two passes run on all three file kinds, after the markup
                                ' passes.
                                If CheckBoxConfigurationSetings.Checked Then strHtml = ConfigurationSetings(strHtml)
                                If CheckBoxInitializeVariables.Checked Then strHtml = InitializeVariables(strHtml)

                                'We write the file.
                                Dim myWriter As New System.IO.StreamWriter(System.IO.Path.GetDirectoryName(TextBoxProject.Text) & "\" & xmlread("RelPath"), False, fileEncoding)
                                myWriter.Write(strHtml)
                                myWriter.Close()

                            Else
                                'The File loaded incorreclty.
                                TextBoxProgres.Text = "------------File " & xmlread("RelPath") & " - read failed!----------------" & vbNewLine & TextBoxProgres.Text
                            End If
                            'We increase the progress bar and push the messages
                            ProgressBar1.PerformStep()
                            ' Lets the form repaint the bar and log between files. ButtonStart
                            ' stays disabled, so a second click can't start another run.
                            Application.DoEvents()
                        End If
                    End If
                Loop
                TextBoxProgres.Text = "Done" & vbNewLine & TextBoxProgres.Text
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1)
            Finally
                ButtonStart.Enabled = True
                xmlread.Close()
            End Try
        End If

    End Sub

    Private Function InitializeVariables(ByVal text As String) As String

        ' The Type name text goes into the pattern as regex syntax. Only a line that ends right
        ' after the type matches, e.g. "Dim a,b As Integer" + newline with value 0 becomes "Dim
        ' a,b As Integer = 0". A declaration that already has "= 5" or uses spaced commas like "a,
        ' b" doesn't match.
        re = New Regex("dim\s+[\w,_]+\s+(as\s+" & TextBoxType.Text & ")\s*\n", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf InitializeVariablesMatch))
        Return text

    End Function

    Private Function PreFormat(ByVal text As String) As String
        ' We set the value.
        uvoz = "&uvoz;"
        apos = "&apost;"
        mensi = "&mensi;"
        vetsi = "&vetsi;"
        rovna = "&rovna;"

        ' Each loop grows a token by "@" until it no longer occurs in the text
        ' (case-insensitively). If "&uvoz;" is already present, the token becomes "&uvoz;@". That
        ' keeps PostFormat from turning original text into characters.
        Do
            re = New Regex(uvoz, RegexOptions.IgnoreCase)
            If re.Matches(text).Count > 0 Then
                uvoz = uvoz & "@"
            Else
                Exit Do
            End If
        Loop

        Do
            re = New Regex(apos, RegexOptions.IgnoreCase)
            If re.Matches(text).Count > 0 Then
                apos = apos & "@"
            Else
                Exit Do
            End If
        Loop

        Do
            re = New Regex(mensi, RegexOptions.IgnoreCase)
            If re.Matches(text).Count > 0 Then
                mensi = mensi & "@"
            Else
                Exit Do
            End If
        Loop
        Do
            re = New Regex(vetsi, RegexOptions.IgnoreCase)
            If re.Matches(text).Count > 0 Then
                vetsi = vetsi & "@"
            Else
                Exit Do
            End If
        Loop
        Do
            re = New Regex(rovna, RegexOptions.IgnoreCase)
            If re.Matches(text).Count > 0 Then
                rovna = rovna & "@"
            Else
                Exit Do
            End If
        Loop

        ' Matches <% ... %> blocks that aren't directives. Every quote, bracket and equals sign
        ' inside them, including the outer "<" and ">", becomes a token. "<%= x %>" becomes
        ' "&mensi;%&rovna; x %&vetsi;", so no tag pattern sees it as a tag.
        re = New Regex("<%[^@][^%]*%>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf PreFormatMatch))

        ' Inside double-quoted strings and single-quoted values after "=", only "<" and ">" are
        ' hidden. title="a>b" becomes title="a&vetsi;b", so the [^>] tag patterns don't stop
        ' early.
        re = New Regex("(""[^""]*"")|(=\s*'[^']*')", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf PreFormatMatch2))
        Return text
    End Function
    Private Function PostFormat(ByVal text As String) As String
        ' One alternation of the five current tokens; POstFormatMatch maps each back to its
        ' character.
        re = New Regex(apos & "|" & uvoz & "|" & mensi & "|" & vetsi & "|" & rovna, RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf POstFormatMatch))
        Return text
    End Function
    Private Function QuotationMarks(ByVal text As String) As String
        ' Each tag, including "<%@" directives, is passed to QuotationMarksMatch.
        re = New Regex("<[^>]+>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf QuotationMarksMatch))
        Return text
    End Function
    Private Function EndTag(ByVal text As String) As String
        ' Group 1 is the tag name: the first run after "<" with no whitespace, comma, caret or
        ' ">".
        re = New Regex("<\s*([^\s,^>]+)[^>]*>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf EndTagMatch))
        Return text
    End Function
    Private Function HtmlXmlns(ByVal text As String) As String
        ' "." stops at a line break, so the match runs to the last ">" on the same line as
        ' "<html".
        re = New Regex("<html.*>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf HtmlXmlnsMatch))
        Return text
    End Function
    Private Function LowerCase(ByVal text As String) As String
        re = New Regex("<\s*([^\s,^>]+)[^>]*>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf LowerCaseMatch))
        Return text
    End Function
    Private Function FirstPageDirective(ByVal text As String) As String
        ' Every Page directive line is removed, and the first one is put back at the top with its
        ' trailing whitespace trimmed. With no directive, only a newline is prepended.
        re = New Regex("<%@\s+Page.*%>\s*\n", RegexOptions.IgnoreCase)
        Dim temp As String = re.Match(text).ToString.TrimEnd & vbNewLine
        text = re.Replace(text, New MatchEvaluator(AddressOf FirstPageDirectiveMatch))
        text = temp & text
        Return text
    End Function
    Private Function MS_POSITIONING(ByVal text As String) As String
        ' Group 1 is the MS_POSITIONING attribute with its quoted value; the match evaluator
        ' deletes it from the body tag and leaves the whitespace around it.
        re = New Regex("<body\s+.*(MS_POSITIONING\s*=\s*""[^""]*"").*>", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf MS_POSITIONINGMatch))
        Return text
    End Function
    Private Function ConfigurationSetings(ByVal text As String) As String
        ' Matches in any case and anywhere, including inside longer identifiers.
        re = New Regex("ConfigurationSettings", RegexOptions.IgnoreCase)
        text = re.Replace(text, New MatchEvaluator(AddressOf ConfigurationSetingsMatch))
        Return text
    End Function
    ''' <summary>
    ''' Bar runs from 1 to count in steps of 1; PerformStep doesn't go past Maximum.
    ''' </summary>
    Private Sub nastav(ByVal count As Integer)
        'We display the progress bar.
        ProgressBar1.Visible = True
        ProgressBar1.Minimum = 1
        ProgressBar1.Maximum = count
        ProgressBar1.Value = 1
        ProgressBar1.Step = 1
    End Sub

    Private Function InitializeVariablesMatch(ByVal m As Match) As String
        ' Group 1 is "as <type>". Appending " = value" after it places the initializer before the
        ' line's trailing whitespace.
        Return m.ToString.Replace(m.Groups(1).Value, m.Groups(1).Value & " = " & TextBoxValue.Text)
    End Function
    Private Function HtmlXmlnsMatch(ByVal m As Match) As String
        Dim temp As String = ""
        ' When the tag has no xmlns, it is lowercased and the XHTML namespace attribute is added
        ' after each "html" in it; tags that already have one are kept.
        If m.ToString.ToLower.IndexOf("xmlns") < 0 Then
            temp = m.ToString.ToLower.Replace("html", "html xmlns=""http://www.w3.org/1999/xhtml"" ")
        Else
            temp = m.ToString
        End If
        Return temp
    End Function
    Private Function FirstPageDirectiveMatch(ByVal m As Match) As String
        Return ""
    End Function
    Private Function MS_POSITIONINGMatch(ByVal m As Match) As String
        ' Removing the captured attribute text leaves the rest of the body tag as it was.
        Return m.ToString.Replace(m.Groups(1).Value, "")
    End Function

    Private Function QuotationMarksMatch(ByVal m As Match) As String
        ' Attribute pattern: group 2 is a double-quoted value and group 3 an unquoted one.
        Dim myRegex As Regex = New Regex("\s+[^\s,^=,^>]+\s*=\s*((""[^""]*"")|([^\s,^>]+))", RegexOptions.IgnoreCase)
        Dim match2 As String = m.ToString
        Dim infront As String = ""
        Dim back As String = ""

        ' Leading "<", "%" and "@" are peeled off and kept, so the attribute pattern sees only the
        ' inner text of tags and directives.
        If match2.StartsWith("<") Then match2 = match2.TrimStart("<") : infront &= "<"
        If match2.StartsWith("%") Then match2 = match2.TrimStart("%") : infront &= "%"
        If match2.StartsWith("@") Then match2 = match2.TrimStart("@") : infront &= "@"

        ' Comments are returned untouched.
        If match2.StartsWith("!--") Then
            Return m.ToString
        Else
            ' Trailing ">", "%" and "/" are peeled in this order and rebuilt as "/%>"-style
            ' suffixes in reverse.
            If match2.EndsWith(">") Then match2 = match2.TrimEnd(">") : back = ">"
            If match2.EndsWith("%") Then match2 = match2.TrimEnd("%") : back = "%" & back
            If match2.EndsWith("/") Then match2 = match2.TrimEnd("/") : back = "/" & back
            Return infront & myRegex.Replace(match2, New MatchEvaluator(AddressOf QuotationMarksMatch2)) & back
        End If
    End Function

    Private Function QuotationMarksMatch2(ByVal m As Match) As String
        ' Quoted values leave group 3 empty, and single-quoted values start with "'"; both stay as
        ' they are. Otherwise width=50 becomes width="50".
        If m.Groups(3).Value = "" Or m.Groups(3).Value.StartsWith("'") Then
            Return m.ToString
        Else
            Return m.ToString.Replace(m.Groups(3).Value, """" & m.Groups(3).Value & """")
        End If
    End Function
    Private Function ConfigurationSetingsMatch(ByVal m As Match) As String
        Return "ConfigurationManager"
    End Function
    Private Function LowerCaseMatch(ByVal m As Match) As String

        ' Server blocks and "<!" constructs (comments, doctype) keep their case.
        If m.ToString.ToLower.StartsWith("<%") Or m.ToString.ToLower.StartsWith("<!") Then
            Return m.ToString
        Else
            ' The outer match's group 1 is the tag name, so this lowercases it first; the regex
            ' below then lowercases each attribute name and leaves values alone. "<TD Width=5>"
            ' becomes "<td width=5>".
            Dim temp As String = LowerCaseMatch2(m)
            Dim myRegex As Regex = New Regex("\s+([^\s,^=,^>]+)\s*=\s*((""[^"",^>]*"")|([^\s,^>,^]+))", RegexOptions.IgnoreCase)
            Return myRegex.Replace(temp, New MatchEvaluator(AddressOf LowerCaseMatch2))
        End If
    End Function
    Private Function LowerCaseMatch2(ByVal m As Match) As String
        ' Group indexes are positions in the whole input, so subtracting m.Index gives the offset
        ' inside the match. For a match at 100 with group 1 at 101, the two name characters at
        ' offset 1 are replaced with their lowercase form.
        Return m.ToString.Remove(m.Groups(1).Index - m.Index, m.Groups(1).Length).Insert(m.Groups(1).Index - m.Index, m.Groups(1).Value.ToString.ToLower)
    End Function
    Private Function EndTagMatch(ByVal m As Match) As String
        Select Case m.Groups(1).Value.ToLower
            ' Empty elements get a self-closing "/>". Because PreFormat has already hidden any ">"
            ' inside values, the Replace only touches the closing bracket: "<BR>" becomes "<BR/>".
            Case "area", "base", "basefont", "br", "col", "frame", "hr", "img", "input", "isindex", "link", "meta", "param"
                If Not m.ToString.EndsWith("/>") Then
                    Return m.ToString.Replace(">", "/>")
                Else
                    Return m.ToString
                End If
            Case Else
                Return m.ToString
        End Select
    End Function
    Private Function PreFormatMatch(ByVal m As Match) As String
        ' Run on whole <% %> blocks, so all five characters become tokens.
        Dim myRegex As Regex = New Regex("""|'|>|<|=", RegexOptions.IgnoreCase)
        Return myRegex.Replace(m.ToString, New MatchEvaluator(AddressOf PreFormatMatch1))
    End Function
    Private Function PreFormatMatch1(ByVal m As Match) As String
        Dim value As String
        ' Shared by both PreFormat passes to map one character to its current token.
        Select Case m.ToString
            Case """" : value = uvoz
            Case "'" : value = apos
            Case "<" : value = mensi
            Case ">" : value = vetsi
            Case "=" : value = rovna
            Case Else
                'Do nothing.
        End Select
        Return value
    End Function
    Private Function PreFormatMatch2(ByVal m As Match) As String
        ' Run on quoted values, so only brackets are hidden and quotes and "=" stay.
        Dim myRegex As Regex = New Regex(">|<", RegexOptions.IgnoreCase)
        Return myRegex.Replace(m.ToString, New MatchEvaluator(AddressOf PreFormatMatch1))
    End Function
    Private Function POstFormatMatch(ByVal m As Match) As String
        Dim value As String
        ' Inverse of PreFormatMatch1, using the token values PreFormat chose for this file.
        Select Case m.ToString
            Case uvoz : value = """"
            Case apos : value = "'"
            Case mensi : value = "<"
            Case vetsi : value = ">"
            Case rovna : value = "="
            Case Else
                'Do nothing.
        End Select
        Return value
    End Function

End Class
