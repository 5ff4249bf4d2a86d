Imports Xunit

Public Class RefundTests

    <Fact>
    Public Sub RefundDetailOfACashRefund()
        Dim browser As New Site
        ' The four-argument SignIn also sets the user and counter names that the refund footer
        ' prints.
        browser.SignIn("MH01", "U1", "Anna", "Front Desk")
        Dim text As String = browser.PdfText("Type=OP_ConsolidatedRefund&rocslno=30")
        Assert.Contains("OUTPATIENT REFUND INVOICE DETAILS (Cash)", text)
        ' The consultation line reads a 200.00 rate times 1.00 = 200.00, less the 20.00 discount =
        ' 180.00, with 0.00 tax.
        Assert.Matches("Consultation\s+General Consultation\s+08/11/2026\s+200\.00\s+1\.00\s+200\.00\s+20\.00\s+180\.00\s+0\.00\s+180\.00", text)
        Assert.Matches("Laboratory\s+Complete Blood Count\s+08/11/2026\s+400\.00", text)
        Assert.Matches("Package\s+Fasting Glucose\s+08/11/2026\s+250\.00", text)
        ' 1300.00 gross less the 20.00 discount is 1280.00, and all of it is refundable to the
        ' patient and written in words.
        Assert.Matches("Gross Amount\s+1300\.00\s+Discount\s+20\.00\s+Net Amount\s+1280\.00", text)
        Assert.Matches("Patient Refundable\s+1280\.00", text)
        Assert.Contains("One Thousand Two Hundred Eighty Dirham Only", text)
        Assert.Matches("Counter: Front Desk\s+User: Anna", text)
        Assert.DoesNotContain("Cancelled", text)
        ' Refund 32 carries "Cancelled" after its title, which refund 30 must not.
        Assert.Contains("OUTPATIENT REFUND INVOICE DETAILS (Cash) Cancelled", browser.PdfText("Type=OP_ConsolidatedRefund&rocslno=32"))
    End Sub

    <Fact>
    Public Sub CreditRefundFollowsEachFlag()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' Credit refund 31 names its company in the title and, with no flag, writes the 250.00
        ' claim in words.
        Dim text As String = browser.PdfText("Type=OP_ConsolidatedRefund&rocslno=31")
        Assert.Contains("OUTPATIENT REFUND INVOICE DETAILS (Credit-Gulf Trading)", text)
        Assert.Matches("Insurance\s+: Oasis Insurance\s+Policy/Card No\s+: POL-5561", text)
        Assert.Matches("Net\s+Credit\s+Tax\s+Patient Pay", text)
        Assert.Matches("300\.00\s+0\.00\s+300\.00\s+262\.50 15\.00\s+52\.50", text)
        Assert.Matches("Amount Claimed\s+250\.00", text)
        Assert.Contains("Claimed amount in words: Two Hundred Fifty Dirham Only", text)

        ' TC claims 50.00 and bills 250.00 to other insurance. OC below swaps these, claiming
        ' 250.00 and billing 50.00.
        text = browser.PdfText("Type=OP_ConsolidatedRefund&rocslno=31&flag=TC")
        Assert.Matches("Net\s+Credit\s+Tax\s+Consultation", text)
        Assert.Matches("Net Amount\s+262\.50\s+Tax\s+2\.50", text)
        Assert.Matches("Amount Claimed\s+50\.00\s+Billed To Other Insurance 250\.00", text)
        Assert.Contains("Claimed amount in words: Fifty Dirham Only", text)

        text = browser.PdfText("Type=OP_ConsolidatedRefund&rocslno=31&flag=OC")
        Assert.Matches("Net\s+Co-pay/Deduct\s+Tax\s+Consultation", text)
        Assert.Matches("Net Amount\s+462\.50\s+Tax\s+12\.50", text)
        Assert.Matches("Amount Claimed\s+250\.00\s+Billed To Other Insurance\s+50\.00", text)
    End Sub

    <Fact>
    Public Sub RefundSummaryHasALinePerCategory()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        Dim text As String = browser.PdfText("Type=OP_ConsolidatedRefundSummary&rocslno=30")
        Assert.Contains("OUTPATIENT REFUND INVOICE SUMMARY (Cash)", text)
        ' The summary folds the lines into one per category. Gross is 200.00 + 700.00 + 400.00 =
        ' 1300.00 and net is 180.00 + 700.00 + 400.00 = 1280.00, matching the detail print.
        Assert.Matches("CONSULTATION\s+200\.00\s+20\.00\s+180\.00\s+0\.00\s+LABORATORY\s+700\.00\s+0\.00\s+700\.00\s+0\.00\s+PACKAGE\s+400\.00\s+0\.00\s+400\.00", text)
        Assert.Matches("Gross Amount\s+1300\.00\s+Discount\s+20\.00\s+Net Amount\s+1280\.00\s+Tax\s+0\.00", text)
        Assert.Contains("Patient refundable in words: One Thousand Two Hundred Eighty Dirham Only", text)
    End Sub

    <Fact>
    Public Sub CreditRefundSummaryShowsTheClaim()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' The credit summary keeps the insurance header, the 25.00 tax, the 200.00 non-insured
        ' amount and the 250.00 claim in words.
        Dim text As String = browser.PdfText("Type=OP_ConsolidatedRefundSummary&rocslno=31")
        Assert.Matches("Insurance\s+: Oasis Insurance\s+Policy/Card No\s+: POL-5561", text)
        Assert.Matches("Tax\s+25\.00\s+Non Insured Amount\s+200\.00", text)
        Assert.Matches("Amount Claimed\s+250\.00", text)
        Assert.Contains("Claimed amount in words: Two Hundred Fifty Dirham Only", text)
    End Sub
End Class
