Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Drives the example page over HTTP as a browser does: it keeps the session cookie, reads the
''' form's fields from each answer and posts them back with the clicked button.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' UIACTUC_URL, when set, replaces the default page address, so the tests can be pointed at
    ''' another server without a rebuild.
    ''' </summary>
    Public Shared ReadOnly PageUrl As String = If(Environment.GetEnvironmentVariable("UIACTUC_URL"), "http://127.0.0.1:58080/Default.aspx")
    ''' <summary>
    ''' Fixed query values for the example's approval; Open always sends them and appends payNo and
    ''' any extra pairs after them.
    ''' </summary>
    Public Const Keys As String = "year=115&month=3&acmNo=1&acmNo1=0&acmNoPrv=1&payYear=115&dep=D01&word=1"
    ''' <summary>
    ''' Set by Read before the status check, so after a failed request it still holds the error
    ''' page's body.
    ''' </summary>
    Public Html As String
    ''' <summary>Every named field's value, disabled ones too; a check box holds "on" or "".</summary>
    Public Values As New Dictionary(Of String, String)
    Public Disabled As New HashSet(Of String)
    ''' <summary>Each list's option values.</summary>
    Public Options As New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Each field's kind: the input's type attribute ("text" when absent), or "select" or
    ''' "textarea"; Click uses it to send only the clicked submit button and only checked boxes.
    ''' </summary>
    Dim objKinds As New Dictionary(Of String, String)
    ''' <summary>
    ''' Address of the last Open; every Click posts back to it, so Open must come before any Click.
    ''' </summary>
    Dim strUrl As String
    ''' <summary>
    ''' The cookie container keeps the session cookie across Open and Click; one client per Browser
    ''' gives each test instance its own session.
    ''' </summary>
    ReadOnly objClient As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})

    ''' <summary>Opens the page for the example's approval, payment parNo and more query values.</summary>
    Public Function Open(ByVal parNo As Integer, Optional ByVal parMore As String = "") As String
        ' parMore is appended as it stands, so it must begin with "&", as in "&mode=2".
        strUrl = PageUrl & "?" & Keys & "&payNo=" & parNo & parMore
        Return Read(objClient.GetAsync(strUrl).Result)
    End Function

    ''' <summary>The names of the fields whose name ends with parSuffix, in page order.</summary>
    Public Function Names(ByVal parSuffix As String) As List(Of String)
        ' A suffix matches every repeated row's copy of a control as well as one full name such as
        ' "ctl02$DataList1$ctl00$TBdlAcvMoney".
        Return Values.Keys.Where(Function(n) n.EndsWith(parSuffix)).ToList()
    End Function

    ''' <summary>
    ''' Throws when fewer than parIndex + 1 names match, so a missing field fails the test.
    ''' </summary>
    Public Function Value(ByVal parSuffix As String, Optional ByVal parIndex As Integer = 0) As String
        Return Values(Names(parSuffix)(parIndex))
    End Function

    ''' <summary>
    ''' Changes only the local copy; the server sees it at the next Click, and a check box set to ""
    ''' is then left out of the post.
    ''' </summary>
    Public Sub SetValue(ByVal parSuffix As String, ByVal parValue As String, Optional ByVal parIndex As Integer = 0)
        Values(Names(parSuffix)(parIndex)) = parValue
    End Sub

    ''' <summary>Posts the form back with the enabled button whose name ends with parButton.</summary>
    Public Function Click(ByVal parButton As String, Optional ByVal parIndex As Integer = 0) As String
        ' parIndex counts only enabled matches: Click("BtnSplit", 1) is the second enabled button
        ' ending in BtnSplit.
        Dim strButton As String = Names(parButton).Where(Function(n) Not Disabled.Contains(n))(parIndex)
        Dim objForm As New List(Of KeyValuePair(Of String, String))
        For Each objField In Values
            Dim strKind As String = objKinds(objField.Key)
            ' Mirrors what a browser posts; hidden inputs go back unchanged, and a select with no
            ' options is never in Values, so it is never sent.
            If Disabled.Contains(objField.Key) OrElse (strKind = "submit" AndAlso objField.Key <> strButton) _
                OrElse (strKind = "checkbox" AndAlso objField.Value = "") Then Continue For
            objForm.Add(New KeyValuePair(Of String, String)(objField.Key, objField.Value))
        Next
        Return Read(objClient.PostAsync(strUrl, New FormUrlEncodedContent(objForm)).Result)
    End Function

    Private Function Read(ByVal parAnswer As HttpResponseMessage) As String
        ' Read before the status check so the failing page's body becomes the exception message.
        Html = parAnswer.Content.ReadAsStringAsync().Result
        If Not parAnswer.IsSuccessStatusCode Then Throw New Exception(Html)
        ' All four collections are rebuilt from this answer, so nothing from an earlier page
        ' survives.
        Values.Clear() : Disabled.Clear() : objKinds.Clear() : Options.Clear()
        ' The first alternative takes a select or textarea with its inner text (the \1
        ' backreference closes the same tag, the lazy match stops at the first closing tag); the
        ' second takes an input. Singleline lets the inner text span lines.
        For Each m As Match In Regex.Matches(Html, "<(select|textarea)\b([^>]*)>(.*?)</\1>|<(input)\b([^>]*)>", RegexOptions.Singleline)
            ' Only one alternative matches, so joining both groups yields the matched tag and its
            ' attributes.
            Dim strTag As String = m.Groups(1).Value & m.Groups(4).Value
            Dim strAttrs As String = m.Groups(2).Value & m.Groups(5).Value
            Dim strName As String = Attr(strAttrs, "name")
            If strName Is Nothing Then Continue For
            Dim strKind As String = If(strTag = "input", If(Attr(strAttrs, "type"), "text"), strTag)
            Dim strValue As String = If(Attr(strAttrs, "value"), "")
            ' A check box's value comes from whether it has a checked attribute, not from its
            ' value attribute.
            If strKind = "checkbox" Then strValue = If(Attr(strAttrs, "checked") IsNot Nothing, "on", "")
            If strKind = "textarea" Then strValue = WebUtility.HtmlDecode(m.Groups(3).Value)
            If strKind = "select" Then
                Dim objOptions = Regex.Matches(m.Groups(3).Value, "<option([^>]*)>").Cast(Of Match).ToList()
                Dim objChosen = objOptions.FirstOrDefault(Function(o) Attr(o.Groups(1).Value, "selected") IsNot Nothing)
                ' With no option marked selected, the first option counts as chosen, as in a
                ' browser.
                If objChosen Is Nothing Then objChosen = objOptions.FirstOrDefault()
                Options(strName) = objOptions.Select(Function(o) Attr(o.Groups(1).Value, "value")).ToList()
                ' A select with no options keeps its empty Options entry but gets no value or
                ' kind.
                If objChosen Is Nothing Then Continue For
                strValue = Attr(objChosen.Groups(1).Value, "value")
            End If
            ' A later element with the same name overwrites the earlier value and kind.
            Values(strName) = strValue
            objKinds(strName) = strKind
            If Attr(strAttrs, "disabled") IsNot Nothing Then Disabled.Add(strName)
        Next
        Return Html
    End Function

    Private Shared Function Attr(ByVal parAttrs As String, ByVal parName As String) As String
        ' Only a double-quoted name="value" form is found, case-insensitively, and only its first
        ' occurrence; \b keeps the name from matching the end of a longer word such as "subtype".
        Dim m As Match = Regex.Match(parAttrs, "\b" & parName & "=""([^""]*)""", RegexOptions.IgnoreCase)
        ' Nothing when the attribute is absent, so callers can tell absent from empty; the value
        ' comes back HTML-decoded.
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function
End Class
