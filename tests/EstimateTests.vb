Imports Xunit

Public Class EstimateTests

    <Fact>
    Public Sub EstimateOfTheServicesOfTheNamedDoctors()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' DoCode is a doctor list ending in a comma. With D1 alone the CBC line is left out, and
        ' the consultation reads 250.00 less 25.00 = 225.00, then 5.00 percent tax of 11.25 makes
        ' 236.25.
        Dim text As String = browser.PdfText("Type=ApproximateInvoiceDetail&vscslno=40&ptno=PT100&DoCode=D1,")
        Assert.Matches("CONSULT\s+1\.00\s+250\.00\s+25\.00\s+0\.00\s+225\.00 11\.25\s+5\.00\s+236\.25", text)
        Assert.DoesNotContain("Complete Blood Count", text)
        Assert.Matches("Gross Amount\s+250\.00", text)

        ' Adding D2 brings in the laboratory and package lines. Gross 1050.00 less the 25.00
        ' discount is 1025.00, tax is 11.25 + 20.00 = 31.25, and the 1056.25 payable is written
        ' out with its fils.
        text = browser.PdfText("Type=ApproximateInvoiceDetail&vscslno=40&ptno=PT100&DoCode=D1,D2,")
        Assert.Matches("Laboratory\s+Complete Blood Count - Dr\.\s+CBC\s+1\.00\s+400\.00\s+0\.00\s+0\.00\s+400\.00 20\.00\s+5\.00\s+420\.00", text)
        Assert.Matches("Package\s+PACKAGE A\s+400\.00\s+0\.00\s+400\.00", text)
        Assert.Matches("Gross Amount\s+1050\.00\s+Discount\s+25\.00\s+Refund\s+0\.00\s+Net Amount\s+1025\.00\s+Tax\s+31\.25", text)
        Assert.Matches("Patient Payable\s+1056\.25", text)
        Assert.Contains("One Thousand Fifty Six Dirham and Twenty Five Fils Only", text)
    End Sub

    <Fact>
    Public Sub EstimateUnderASchemeShowsTheClaim()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' Under scheme estimate 41 the whole 630.00 is claimed and nothing is payable, so the
        ' claim rather than the payable is put in words.
        Dim text As String = browser.PdfText("Type=ApproximateInvoiceDetail&vscslno=41&ptno=PT100&DoCode=D1,")
        Assert.Matches("Scheme\s+: Corporate Scheme", text)
        Assert.Matches("Amount Claimed\s+630\.00", text)
        Assert.Matches("Patient Payable\s+0\.00", text)
        Assert.Contains("Claimed amount in words: Six Hundred Thirty Dirham Only", text)
    End Sub

    <Fact>
    Public Sub EstimateTakesOffTheTaxOfEveryRefund()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        Dim text As String = browser.PdfText("Type=ApproximateInvoiceDetail&vscslno=21&ptno=PT100&DoCode=D1,")
        ' Tax 45.00 less 25.00 refunded by RF-0031 and 20.00 by RF-0033.
        Assert.Matches("Net Amount\s+900\.00\s+Tax\s+0\.00", text)
        ' With the tax cut to 0.00, the payable equals the 900.00 net.
        Assert.Matches("Patient Payable\s+900\.00", text)
        ' Deduct and co-payment are the totals of all the lines.
        Assert.Matches("Deduct Amount\s+20\.00\s+Co-Payment Amount\s+70\.00", text)
    End Sub
End Class
