Imports Xunit

''' <summary>
''' Checks the summary invoice print end to end: each test signs in at a head office as user U1,
''' fetches one bill's PDF by opcslno, and matches its layout text against expected rows, totals and
''' amounts in words.
''' </summary>
Public Class SummaryTests

    <Fact>
    Public Sub SummaryInvoiceOfACancelledCashBill()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        Dim text As String = browser.PdfText("Type=InvoiceSummary&opcslno=22")
        Assert.Contains("OUTPATIENT SUMMARY INVOICE (Cash) Cancelled", text)
        Assert.Matches("1\s+Consultation\s+150\.00\s+0\.00\s+150\.00", text)
        Assert.Matches("2\s+Laboratory\s+370\.75\s+25\.50\s+345\.25", text)
        ' The word boundary makes sure the bill prints only two item rows.
        Assert.DoesNotMatch("\b3\s+Laboratory", text)
        ' Gross 150.00 + 370.75 = 520.75, less the 25.50 discount, gives a net of 495.25.
        Assert.Matches("Gross Amount\s+520\.75\s+Discount\s+25\.50\s+Refund\s+0\.00\s+Net Amount\s+495\.25", text)
        ' The net 495.25 is rounded down by 0.25 to 495.00, which the words line below spells out.
        Assert.Matches("Round Off\s+-0\.25\s+Patient Payable\s+495\.00", text)
        Assert.Contains("Four Hundred Ninety Five Dirham Only", text)
    End Sub

    <Fact>
    Public Sub InsuredSummaryWithoutVatPrintsNoTax()
        Dim browser As New Site
        browser.SignIn("MH02", "U1")
        Dim text As String = browser.PdfText("Type=InvoiceSummary&opcslno=21")
        Assert.Matches("Insurance\s+Oasis Insurance\s+Policy/Card No\s+POL-5561", text)
        Assert.Matches("Tax\s+0\.00\s+Cess\s+0\.00\s+Non Insured Amount\s+200\.00", text)
        Assert.Matches("Amount Claimed\s+610\.00", text)
        Assert.Contains("Claimed amount in words: Six Hundred Ten Dirham Only", text)
    End Sub
End Class
