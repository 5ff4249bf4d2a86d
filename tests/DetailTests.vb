Imports Xunit

''' <summary>
''' Each test signs in and reads the printed PDF back as text, so the patterns match cells separated
''' by whitespace rather than the page layout.
''' </summary>
Public Class DetailTests

    <Fact>
    Public Sub DetailInvoiceOfACashBill()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' On cash bill 20 the consultation line shows 200.00 gross, 20.00 discount and 180.00 net,
        ' and it is the only line that carries the doctor suffix.
        Dim text As String = browser.PdfText("Type=InvoiceDetail&opcslno=20")
        Assert.Matches("Consultation\s+General Consultation - Dr\.\s+CONSULT\s+1\.00 200\.00\s+20\.00\s+10\.00 180\.00", text)
        Assert.Matches("Laboratory\s+Complete Blood Count\s+CBC\s+1\.00 400\.00", text)
        Assert.Matches("LIPID\s+Lipid Profile \(80061\)\s+1\.00 300\.00", text)
        ' The laboratory line must not pick up the doctor suffix, so "Count - Dr." must be absent.
        Assert.DoesNotContain("Count - Dr.", text)
        Assert.Matches("Package\s+PACKAGE A\s+400\.00\s+0\.00\s+400\.00", text)
        Assert.Matches("1\. Fasting Glucose \*\s+1\.00\s+2\. Urine Routine \*\s+1\.00\s+PACKAGE B\s+500\.00\s+0\.00\s+500\.00", text)
        ' 1800.00 gross less the 20.00 discount and the 50.00 refund gives the 1730.00 net. The
        ' next line spells that figure out, and the Cash 730.00 plus Visa Card 1,000.00 split adds
        ' back to it.
        Assert.Matches("Gross Amount\s+1800\.00\s+Discount\s+20\.00\s+Refund\s+50\.00\s+Net Amount\s+1730\.00", text)
        Assert.Contains("One Thousand Seven Hundred Thirty Dirham Only", text)
        Assert.Contains("Paid by: Cash,Visa Card", text)
        Assert.Matches("Cash\s+730\.00\s+Visa Card 1,000\.00", text)
    End Sub

    <Fact>
    Public Sub InsuredCreditBillFollowsEachFlag()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' With no flag, insured credit bill 21 shows every line with its copay, deduct and credit
        ' columns, and it keeps the Lipid Profile line with its 200.00 non-insured amount.
        Dim text As String = browser.PdfText("Type=InvoiceDetail&opcslno=21")
        Assert.Matches("Insurance\s+Oasis Insurance\s+Policy/Card No\s+POL-5561", text)
        Assert.Matches("Net Copay Deduct Credit", text)
        Assert.Matches("300\.00 30\.00\s+20\.00 262\.50 15\.00\s+5\.00 0\.00\s+52\.50", text)
        Assert.Matches("Lipid Profile \(80061\) \* 1\.00 200\.00", text)
        Assert.Matches("Non Insured Amount\s+200\.00", text)
        Assert.Matches("Amount Claimed\s+610\.00", text)

        ' TC drops the non-insured line and claims 90.00, with 610.00 billed to other insurance.
        ' OC below swaps these to 610.00 claimed and 90.00 to other, and its 824.50 net and 40.50
        ' tax add to this view's 120.50 and 4.50 to make 945.00 and 45.00.
        text = browser.PdfText("Type=InvoiceDetail&opcslno=21&flag=TC")
        Assert.Contains("OPAOPC-0021", text)
        Assert.DoesNotContain("Lipid Profile", text)
        Assert.Matches("Net\s+Credit\s+Tax", text)
        Assert.Matches("400\.00\s+0\.00\s+0\.00\s+40\.00\s+360\.00", text)
        Assert.Matches("Net Amount\s+120\.50\s+Tax\s+4\.50", text)
        Assert.Matches("Amount Claimed\s+90\.00\s+Billed To Other Insurance :\s+610\.00", text)
        Assert.Matches("Patient Payable\s+0\.00", text)

        text = browser.PdfText("Type=InvoiceDetail&opcslno=21&flag=OC")
        Assert.Matches("Net\s+Co-pay/Deduct\s+Tax", text)
        Assert.Matches("300\.00\s+0\.00\s+0\.00 250\.00\s+50\.00 15\.00", text)
        Assert.Matches("Net Amount\s+824\.50\s+Tax\s+40\.50", text)
        Assert.Matches("Amount Claimed\s+610\.00\s+Billed To Other Insurance :\s+90\.00", text)
    End Sub

    <Theory>
    <InlineData("InvoiceDetail", "D")>
    <InlineData("InvoiceSummary", "S")>
    Public Sub DuplicateMarkFollowsThePrintCount(ByVal print As String, ByVal kind As String)
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        Dim countQuery As String = "SELECT count(*) FROM opbillprint WHERE opcslno = 11 AND opc_type = '" & kind & "'"
        ' The count is read before each print, so a print is marked only once at least two earlier
        ' prints of that kind are recorded. From an empty table the first two prints are plain and
        ' the third is marked. Each print must add exactly one row.
        For printed As Integer = 1 To 3
            Dim count As Long = Site.Sql(countQuery)
            Assert.Equal(count > 1, browser.PdfText("Type=" & print & "&opcslno=11").Contains("Duplicate Bill"))
            Assert.Equal(count + 1, Site.Sql(countQuery))
        Next
        ' User U2 prints the same bill after those rows exist and still gets no duplicate mark.
        Dim supervisor As New Site
        supervisor.SignIn("MH01", "U2")
        Assert.DoesNotContain("Duplicate Bill", supervisor.PdfText("Type=" & print & "&opcslno=11"))
    End Sub
End Class
