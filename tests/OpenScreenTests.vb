Imports System.Text.RegularExpressions
Imports Xunit

Public Class OpenScreenTests

    <Fact>
    Public Sub NotSignedIn_GoesToTheSignInPage()
        Dim b As Browser = New Browser()
        b.Open("EMRTemplate.aspx?Type=10&DoCode=D001")
        ' The return address is URL-encoded with lower-case hex, as HttpUtility.UrlEncode produces
        ' it.
        Assert.Equal("/Login.aspx?ReturnUrl=%2fEMRTemplate.aspx%3fType%3d10%26DoCode%3dD001", b.Url)
    End Sub

    <Fact>
    Public Sub Complaints_ListTheDoctorsFavouritesInOrder_WithNoDeleteControl()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=10&DoCode=D001")
        ' Favourites come in the doctor's order, not by serial: Headache (3) comes before Fever
        ' (1), and none can be deleted.
        Assert.Equal({"Headache", "Fever"}, b.Items())
        Assert.Equal({"3", "1"}, b.Values("txtItemSlno"))
        Assert.DoesNotContain("imgDelete", b.Html)
    End Sub

    <Fact>
    Public Sub Complaints_WithoutFavourites_ListAllItems_AndAFailedLoadIsShown()
        Dim b As Browser = Browser.SignedIn("D002", "EMRTemplate.aspx?Type=10&DoCode=D002")
        ' D002 has no favourites, so every complaint item is listed.
        Assert.Equal({"Fever", "Cough", "Headache", "Past history"}, b.Items())
        ' A non-numeric type makes the load fail; the screen then shows no rows and an error
        ' message.
        b.Open("EMRTemplate.aspx?Type=abc&DoCode=D002")
        Assert.Empty(b.Items())
        Assert.Equal("Error: Failed to Load Items.", b.Message())
    End Sub

    <Fact>
    Public Sub Examination_DateItem_IsADateFieldWithItsFormat()
        Dim b As Browser = Browser.SignedIn("D001", "EMRTemplate.aspx?Type=2&DoCode=D001")
        Assert.Equal({"Pulse", "Blood pressure", "Last menstrual period"}, b.Items())
        Dim details As List(Of Dictionary(Of String, String)) = Regex.Matches(b.Html, "<textarea\b[^>]*txtDetails[^>]*>").Select(Function(m) Browser.Attributes(m.Value)).ToList()
        Assert.False(details(0).ContainsKey("class"))
        ' Only the date item's detail box gets the DateField class and a format attribute, whose
        ' value keeps its quotes.
        Assert.Contains("DateField", details(2)("class"))
        Assert.Equal("""dd/MM/yyyy""", details(2)("data-dateFormat"))
    End Sub

End Class
