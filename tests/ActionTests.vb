Imports Xunit

''' <summary>
''' Each test signs in on the template screen and drives it through posted forms, checking the
''' rendered rows, fields and the ShowError message.
''' </summary>
Public Class ActionTests

    Private Shared Function Change(ByVal ParamArray NamesAndValues() As String) As Dictionary(Of String, String)
        Dim d As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' Reads the arguments as name, value pairs; a later pair with the same name replaces an
        ' earlier one, and an odd count reads past the end and throws.
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            d(NamesAndValues(i)) = NamesAndValues(i + 1)
        Next
        Return d
    End Function

    ''' <summary>Fills the footer and posts its AddRow command.</summary>
    Private Shared Sub AddRow(ByVal b As Browser, ByVal Desc As String, ByVal ItemSerial As String, Optional ByVal Period As String = "", Optional ByVal PeriodType As String = "Days", Optional ByVal Text As String = "")
        ' The footer's field names share one naming-container prefix, found by stripping the id
        ' from the footer's description name and then reused for every footer field and the AddRow
        ' link.
        Dim foot As String = b.Names("txtFootDesc")(0).Replace("txtFootDesc", "")
        b.Post(Change(foot & "txtFootDesc", Desc, foot & "txtFootItemSerial", ItemSerial, foot & "txtFootPeriod", Period,
                      foot & "cmbPeriodType", PeriodType, foot & "txtFootItemDesc", Text), foot & "lnkAddRow")
    End Sub

    ''' <summary>Types the description, keyword, status and the rows' texts, and presses Save.</summary>
    Private Shared Sub Save(ByVal b As Browser, ByVal Desc As String, ByVal Keyword As String, ByVal Status As String, ByVal ParamArray Texts() As String)
        ' Fields leaves out submit buttons, so btSave is posted by hand with its value; that name
        ' in the form is what tells the page that Save was pressed.
        Dim c As Dictionary(Of String, String) = Change("txtDesc", Desc, "txtKeyword", Keyword, "cmbStatus", Status, "btSave", "Save")
        Dim details As List(Of String) = b.Names("txtDetails")
        ' Texts fill the rows' detail boxes in order; more texts than rows would index past the
        ' list.
        For i As Integer = 0 To Texts.Length - 1
            c(details(i)) = Texts(i)
        Next
        b.Post(c)
    End Sub

    Private Shared Function NewWord() As String
        ' A fresh keyword per call, so look-ups never match templates saved by earlier runs.
        Return "Kw" & Guid.NewGuid().ToString("N").Substring(0, 12)
    End Function

    <Fact>
    Public Sub AddRow_BecomesTheLastRow_AndRowsAboveKeepWhatWasTyped()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=2&DoCode=D001")
        Dim pulse As String = b.Names("txtDetails")(0)
        ' A post with no event target only carries the typed value, which the following AddRow
        ' must keep.
        b.Post(Change(pulse, "72/min"))
        AddRow(b, "Temperature", "24", "3", "Weeks", "afebrile")
        Assert.Equal("", b.Message())
        Assert.Equal({"Pulse", "Blood pressure", "Last menstrual period", "Temperature"}, b.Items())
        Assert.Equal({"72/min", "", "", "afebrile"}, b.Values("txtDetails").Take(4))
        ' Row numbers run 1 to 4 after the add, with the new row taking the next number.
        Assert.Equal({"1", "2", "3", "4"}, b.Values("hdnRowSlno"))
        Assert.Equal("24", b.Values("txtItemSlno")(3))
        Assert.Equal("3", b.Values("txtPeriod")(3))
        Assert.Equal("Weeks", b.Values("cmbPeriodType")(3))
    End Sub

    <Fact>
    Public Sub AddRow_RefusesAnItemAlreadyAdded_RepeatsFreeText_AndNeedsADescription()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=2&DoCode=D001")
        AddRow(b, "Pulse again", "21")
        Assert.Equal("Warning: Item already added", b.Message())
        Assert.Equal(3, b.Items().Count)
        AddRow(b, "Note", "0")
        AddRow(b, "Other note", "0")
        Assert.Equal({"Pulse", "Blood pressure", "Last menstrual period", "Note", "Other note"}, b.Items())
        AddRow(b, "", "25")
        Assert.Equal(5, b.Items().Count)
    End Sub

    <Fact>
    Public Sub DeleteRow_RemovesTheRow_AndNumbersTheOthersAgain()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=2&DoCode=D001")
        ' Types a date in the third row and deletes the second row in one post; the delete target
        ' reuses the second row's prefix from its hdnRowSlno name.
        b.Post(Change(b.Names("txtDetails")(2), "01/12/2026"), b.Names("hdnRowSlno")(1).Replace("hdnRowSlno", "imgDelete"))
        Assert.Equal({"Pulse", "Last menstrual period"}, b.Items())
        Assert.Equal({"1", "2"}, b.Values("hdnRowSlno"))
        ' The date typed in the third row now sits in the second, so the delete keeps typed values
        ' while the rows shift up.
        Assert.Equal("01/12/2026", b.Values("txtDetails")(1))
    End Sub

    <Fact>
    Public Sub Save_StoresATemplate_ThatTheLookUpFinds()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001")
        Dim word As String = NewWord()
        ' The second row's text is empty, and the single look-up result shows that empty rows are
        ' not stored; the apostrophe survives the quote doubling and its undoing.
        Save(b, "Migraine", word, "Y", "Throbbing, doesn't ease", "")
        Assert.Equal("Info: Data saved successfully", b.Message())
        Assert.Contains("disabled", Browser.Attributes(System.Text.RegularExpressions.Regex.Match(b.Html, "<input[^>]*id=""txtDesc""[^>]*>").Value).Keys)
        ' The keyword is searched in lower case to show that the match ignores case.
        Dim found As List(Of Dictionary(Of String, String)) = b.LookUp(word.ToLower(), "D001")
        Assert.Single(found)
        Assert.Equal("3", found(0)("ItemSlno"))
        Assert.Equal("Throbbing, doesn't ease", found(0)("Desc"))
    End Sub

    <Fact>
    Public Sub Save_WithoutKeyword_KeysTheTemplateByItsText_AndOneNumberServesAllRows()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001")
        Dim word As String = NewWord()
        ' With no keyword, both rows are found by their text, which served as the keyword, and the
        ' two rows share one template number.
        Save(b, "Fever and headache", "", "Y", word, word)
        Assert.Equal("Info: Data saved successfully", b.Message())
        Dim found As List(Of Dictionary(Of String, String)) = b.LookUp(word, "D001")
        Assert.Equal({"3", "1"}, found.Select(Function(r) r("ItemSlno")))
        Assert.Equal(found(0)("Slno"), found(1)("Slno"))
    End Sub

    <Fact>
    Public Sub Save_Warns_WithoutDescription_Rows_OrText()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001")
        ' A description of only a space counts as missing.
        Save(b, " ", "", "Y", "Some text")
        Assert.Equal("Warning: Enter template description", b.Message())
        Save(b, "Empty", "", "Y", "", "")
        Assert.Equal("Warning: Nothing to save. Please enter atleast one detail", b.Message())
        ' Type 5 opens with no rows, which gives a different warning than rows with empty text.
        b = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=5&DoCode=D001")
        Assert.Empty(b.Items())
        Save(b, "No rows", "", "Y")
        Assert.Equal("Warning: No Data To Save.", b.Message())
    End Sub

    <Fact>
    Public Sub Clear_LoadsTheItemsAgain_AndEmptiesTheForm()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001")
        Save(b, "Cleared", NewWord(), "N", "Some text")
        b.Post(New Dictionary(Of String, String), "btnClear")
        Dim f As Dictionary(Of String, String) = b.Fields()
        Assert.Equal("", f("txtDesc"))
        Assert.Equal("", f("txtKeyword"))
        ' Status goes back to Y although the saved template used N.
        Assert.Equal("Y", f("cmbStatus"))
        Assert.Equal({"", ""}, b.Values("txtDetails").Take(2))
    End Sub

    <Fact>
    Public Sub LookUp_FindsOnlyTheDoctorsActiveTemplates()
        Dim word As String = NewWord()
        Save(Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001"), "Active", word, "Y", "active text")
        ' The same keyword is saved three times: active for D001, inactive for D001, and active
        ' for D002; only the first must come back.
        Save(Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001"), "Inactive", word, "N", "inactive text")
        Save(Browser.SignedIn("D002", "EMRTemplate.aspx?Type=10&DoCode=D002"), "Other doctor", word, "Y", "other text")
        ' The look-up is posted without signing in, and the upper-case keyword still matches.
        Dim b As Browser = New Browser()
        Assert.Equal({"active text"}, b.LookUp(word.ToUpper(), "D001").Select(Function(r) r("Desc")))
        Assert.Empty(b.LookUp(NewWord(), "D001"))
    End Sub

End Class
