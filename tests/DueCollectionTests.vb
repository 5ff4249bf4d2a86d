Imports Xunit

Public Class DueCollectionTests

    <Fact>
    Public Sub DueCollectionListsTheSettledBills()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' The total row sums each column: 500.00 + 120.50 + 800.00 = 1420.50, 200.00 + 60.25 +
        ' 300.00 = 560.25 and 200.00 + 60.25 + 150.00 = 410.25.
        Dim text As String = browser.PdfText("Type=DueCollection&opcslno=20")
        Assert.Matches("Invoice No\s+: OPC-0020", text)
        Assert.Matches("1\s+OP\s+OP-0101\s+01/09/2026\s+500\.00\s+200\.00\s+200\.00", text)
        Assert.Matches("2\s+Pharmacy\s+PH-0077\s+15/09/2026\s+120\.50\s+60\.25\s+60\.25", text)
        Assert.Matches("3\s+OP\s+OP-0140\s+02/10/2026\s+800\.00\s+300\.00\s+150\.00", text)
        Assert.Matches("Total\s+1420\.50\s+560\.25\s+410\.25", text)
    End Sub

    <Fact>
    Public Sub BillThatSettledNoDuesPrintsNothing()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' Bill 21 settled no dues, yet the reply is HTML that keeps its print area and shows no
        ' no-data message.
        Dim html As String = browser.GetText("Type=DueCollection&opcslno=21")
        Assert.Equal("text/html", browser.ContentType)
        Assert.DoesNotContain("No Data Found", html)
        Assert.Contains("id=""PrintAreaDiv""", html)
    End Sub
End Class
