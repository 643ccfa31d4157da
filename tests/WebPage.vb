Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

' The tests share one database and one site, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the example page over HTTP as a browser does: it posts back every enabled field with its
''' value, the checked boxes and each list's selected option, plus the button pressed.
''' </summary>
Public Class WebPage
    ''' <summary>
    ''' APP_URL overrides the local default address of the page.
    ''' </summary>
    Private Shared ReadOnly strUrl As String = If(Environment.GetEnvironmentVariable("APP_URL"), "http://127.0.0.1:8080/Default.aspx")
    ''' <summary>
    ''' Each WebPage has its own cookie container, so the session lasts across its posts, and each
    ''' Open starts a fresh one.
    ''' </summary>
    Private ReadOnly objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer}) With {.Timeout = TimeSpan.FromMinutes(5)}
    ''' <summary>
    ''' The last reply's markup. Post builds the next form from it, and every reader below looks
    ''' only at it.
    ''' </summary>
    Public Html As String

#Region "Browser"
    ''' <summary>
    ''' Loads the seed data and opens the page.
    ''' </summary>
    Public Shared Function Open() As WebPage
        ' The seed is reloaded on every Open, so each page starts from the same data whatever
        ' earlier posts saved. This relies on the tests running one at a time.
        Psql("-f", Path.Combine(RepoRoot(), "example", "Seed.sql"))
        Dim objPage As New WebPage
        objPage.Html = objPage.objClient.GetStringAsync(strUrl).Result
        Return objPage
    End Function

    ''' <summary>
    ''' Posts the form back with parPairs (name ending, value) changed and parButton pressed.
    ''' </summary>
    Public Function Post(ByVal parButton As String, ByVal ParamArray parPairs() As String) As WebPage
        ' Starts from exactly what a browser would send from the current markup, then overrides
        ' the named fields.
        Dim objFields As List(Of KeyValuePair(Of String, String)) = Fields()
        ' parPairs alternates name ending and value, so it must hold an even count.
        For intI As Integer = 0 To parPairs.Length - 1 Step 2
            Dim strName As String = parPairs(intI)
            ' Only fields that Fields collected can be changed, so naming a disabled or unchecked
            ' field fails here. The first name with that ending wins.
            Dim intIdx As Integer = objFields.FindIndex(Function(p) p.Key.EndsWith(strName))
            Assert.True(intIdx >= 0, "no enabled field " & parPairs(intI))
            ' The value is replaced in place, which keeps the form's field order.
            objFields(intIdx) = New KeyValuePair(Of String, String)(objFields(intIdx).Key, parPairs(intI + 1))
        Next
        ' Passing Nothing posts the changed fields with no button, as the tests do when choosing a
        ' list entry or typing a memo.
        If parButton IsNot Nothing Then
            ' The button's attributes must be rendered in the order type, name, value. The
            ' lookahead rejects a button whose value is followed directly by " disabled".
            Dim objButton As Match = Regex.Match(Html, "<input type=""submit"" name=""([^""]*" & Regex.Escape(parButton) & ")"" value=""([^""]*)""(?! disabled)")
            Assert.True(objButton.Success, "no enabled button " & parButton)
            ' The button's decoded caption is sent as its value, as a browser sends the name and
            ' value of the pressed submit.
            objFields.Add(New KeyValuePair(Of String, String)(objButton.Groups(1).Value, WebUtility.HtmlDecode(objButton.Groups(2).Value)))
        End If
        Dim objReply As HttpResponseMessage = objClient.PostAsync(strUrl, New FormUrlEncodedContent(objFields)).Result
        Html = objReply.Content.ReadAsStringAsync().Result
        ' A failing status fails the test, with the returned page as the message.
        Assert.True(objReply.IsSuccessStatusCode, Html)
        ' Returns itself, so posts chain, while this same object keeps the latest markup.
        Return Me
    End Function

    ''' <summary>
    ''' Only input and select tags are collected.
    ''' </summary>
    Private Function Fields() As List(Of KeyValuePair(Of String, String))
        Dim objFields As New List(Of KeyValuePair(Of String, String))
        For Each objInput As Match In Regex.Matches(Html, "<input ([^>]*)>")
            Dim objAttr As Dictionary(Of String, String) = Attributes(objInput.Groups(1).Value)
            ' An input with no type attribute is treated as a text box.
            Dim strType As String = If(objAttr.ContainsKey("type"), objAttr("type"), "text")
            ' Buttons are left out here, because only the pressed one is added, by Post.
            If Not objAttr.ContainsKey("name") OrElse objAttr.ContainsKey("disabled") OrElse strType = "submit" OrElse strType = "button" Then Continue For
            ' Unchecked boxes are not posted, as in a browser.
            If strType = "checkbox" AndAlso Not objAttr.ContainsKey("checked") Then Continue For
            ' A checked box with no value attribute posts "on", and a field with no value posts
            ' "".
            objFields.Add(New KeyValuePair(Of String, String)(objAttr("name"), If(objAttr.ContainsKey("value"), objAttr("value"), If(strType = "checkbox", "on", ""))))
        Next
        ' Singleline lets the options span lines. The lazy match stops at the first closing tag.
        For Each objSelect As Match In Regex.Matches(Html, "<select ([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            Dim objAttr As Dictionary(Of String, String) = Attributes(objSelect.Groups(1).Value)
            Dim objOptions As MatchCollection = Regex.Matches(objSelect.Groups(2).Value, "<option ([^>]*)>")
            ' Disabled lists and empty lists post nothing.
            If objAttr.ContainsKey("disabled") OrElse objOptions.Count = 0 Then Continue For
            ' Without a selected option, the first option's value is posted. That option must
            ' carry a value attribute.
            Dim strValue As String = Attributes(objOptions(0).Groups(1).Value)("value")
            For Each objOption As Match In objOptions
                Dim objOpt As Dictionary(Of String, String) = Attributes(objOption.Groups(1).Value)
                ' If several options are marked selected, the last one wins.
                If objOpt.ContainsKey("selected") Then strValue = objOpt("value")
            Next
            objFields.Add(New KeyValuePair(Of String, String)(objAttr("name"), strValue))
        Next
        Return objFields
    End Function

    ''' <summary>
    ''' Reads only name="value" pairs in double quotes. A bare attribute such as disabled with no
    ''' value is not seen, so the disabled checks depend on rendering like disabled="disabled".
    ''' </summary>
    Private Shared Function Attributes(ByVal parTag As String) As Dictionary(Of String, String)
        Dim objAttr As New Dictionary(Of String, String)
        For Each objMatch As Match In Regex.Matches(parTag, "([\w$]+)=""([^""]*)""")
            ' Values are HTML-decoded. A repeated attribute keeps its last value.
            objAttr(objMatch.Groups(1).Value) = WebUtility.HtmlDecode(objMatch.Groups(2).Value)
        Next
        Return objAttr
    End Function
#End Region

#Region "Reading the page"
    ''' <summary>
    ''' The tag of the field whose name ends with parName, or Nothing.
    ''' </summary>
    Private Function FieldTag(ByVal parName As String) As String
        ' The name must end with parName right before its closing quote. The first input or select
        ' in document order is returned.
        Dim objMatch As Match = Regex.Match(Html, "<(input|select) [^>]*name=""[^""]*" & Regex.Escape(parName) & """[^>]*>")
        Return If(objMatch.Success, objMatch.Value, Nothing)
    End Function

    Public Function Has(ByVal parName As String) As Boolean
        Return FieldTag(parName) IsNot Nothing
    End Function

    Public Function Value(ByVal parName As String) As String
        Dim strTag As String = FieldTag(parName)
        Assert.True(strTag IsNot Nothing, "no field " & parName)
        Dim objAttr As Dictionary(Of String, String) = Attributes(strTag)
        ' A tag with no value attribute, such as an empty text box, reads as "".
        Return If(objAttr.ContainsKey("value"), objAttr("value"), "")
    End Function

    Public Function Enabled(ByVal parName As String) As Boolean
        Dim strTag As String = FieldTag(parName)
        Assert.True(strTag IsNot Nothing, "no field " & parName)
        ' A control counts as disabled if it has either a disabled attribute or the aspNetDisabled
        ' class.
        Return Not strTag.Contains("disabled=") AndAlso Not strTag.Contains("aspNetDisabled")
    End Function

    Public Function Checked(ByVal parName As String) As Boolean
        ' Expects the field to exist.
        Return FieldTag(parName).Contains("checked=")
    End Function

    ''' <summary>
    ''' The option texts of the list whose name ends with parName.
    ''' </summary>
    Public Function Options(ByVal parName As String) As List(Of String)
        Dim objMatch As Match = Regex.Match(Html, "<select [^>]*name=""[^""]*" & Regex.Escape(parName) & """[^>]*>(.*?)</select>", RegexOptions.Singleline)
        Assert.True(objMatch.Success, "no list " & parName)
        ' Returns every option's decoded text, not just the selected one.
        Return Regex.Matches(objMatch.Groups(1).Value, "<option [^>]*>([^<]*)</option>").Select(Function(m) WebUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>
    ''' The text of the label with the id parId.
    ''' </summary>
    Public Function Text(ByVal parId As String) As String
        ' parId is not regex-escaped. If nothing matches, the empty group value makes this return
        ' "".
        Return WebUtility.HtmlDecode(Regex.Match(Html, "id=""" & parId & """[^>]*>([^<]*)<").Groups(1).Value)
    End Function
#End Region

#Region "Database and settings"
    ''' <summary>
    ''' One value from the example database.
    ''' </summary>
    Public Shared Function Scalar(ByVal parSql As String) As String
        ' -t and -A print the bare value, and Trim drops psql's trailing newline, giving for
        ' example "0".
        Return Psql("-tAc", parSql).Trim()
    End Function

    Private Shared Function Psql(ByVal ParamArray parArgs() As String) As String
        Dim objInfo As New ProcessStartInfo("psql") With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        ' -X skips any psqlrc, and ON_ERROR_STOP makes a failing statement end psql with a
        ' non-zero code. PGPORT overrides the default port.
        For Each strArg As String In New String() {"-X", "-q", "-v", "ON_ERROR_STOP=1", "-h", "127.0.0.1", "-p", If(Environment.GetEnvironmentVariable("PGPORT"), "55432"), "-U", "postgres", "-d", "appctrl"}.Concat(parArgs)
            objInfo.ArgumentList.Add(strArg)
        Next
        Using objProc As Process = Process.Start(objInfo)
            Dim strOut As String = objProc.StandardOutput.ReadToEnd()
            Dim strErr As String = objProc.StandardError.ReadToEnd()
            objProc.WaitForExit()
            ' A psql failure fails the test, with psql's error output as the message.
            Assert.True(objProc.ExitCode = 0, strErr)
            Return strOut
        End Using
    End Function

    ''' <summary>
    ''' Sets the site's CheckOverBudget and OverBudgetSaveFlag in its web.config and waits until the
    ''' restarted site answers.
    ''' </summary>
    Public Shared Sub SetBudgetSettings(ByVal parCheckOverBudget As String, ByVal parOverBudgetSaveFlag As String)
        Dim strFile As String = Path.Combine(If(Environment.GetEnvironmentVariable("SITE_DIR"), "/tmp/appctrloffset/site"), "web.config")
        Dim strConfig As String = File.ReadAllText(strFile)
        ' Only the text inside the value quotes changes. The key attribute must come before value,
        ' and ${1} keeps that prefix.
        strConfig = Regex.Replace(strConfig, "(key=""CheckOverBudget"" value="")[^""]*", "${1}" & parCheckOverBudget)
        strConfig = Regex.Replace(strConfig, "(key=""OverBudgetSaveFlag"" value="")[^""]*", "${1}" & parOverBudgetSaveFlag)
        File.WriteAllText(strFile, strConfig)
        ' Waits for the site to notice the changed file. The GET then blocks until the restarted
        ' site answers.
        Threading.Thread.Sleep(3000)
        Using objClient As New HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}
            objClient.GetStringAsync(strUrl).Wait()
        End Using
    End Sub

    Private Shared Function RepoRoot() As String
        Dim strDir As String = AppContext.BaseDirectory
        ' Walks up from the test binaries' folder until it finds the folder holding
        ' example/Seed.sql.
        Do Until File.Exists(Path.Combine(strDir, "example", "Seed.sql"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return strDir
    End Function
#End Region

End Class
