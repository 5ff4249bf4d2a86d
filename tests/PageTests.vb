Imports Xunit

Public Class PageTests

    <Fact>
    Public Sub PageRendersItsWholeMarkup()
        ' Page=ConsolBill needs no sign-in. It must emit its scripts, the nested print layout and
        ' the trailing hidden fields in full, with no no-data message.
        Dim html As String = New Site().GetText("Page=ConsolBill")
        Assert.Contains("if ('ConsolBill' == ""PendingAppr"")", html)
        Assert.Contains("if ('ConsolBill' == 'ConsolRefund') {", html)
        Assert.Contains("document.getElementById('btPrint');", html)
        Assert.Matches("<div class=""TitleDisplay""><span id=""spTitle"">Print Preview</span></div>\s*<div class=""PrintPage"">\s*<div class=""PrintArea"">\s*<div class=""PrintButtons"">\s*<img id=""imgPrint""", html)
        Assert.Contains("id=""hfopcslno""", html)
        Assert.Matches("id=""hdncurrency"" type=""hidden"" />\s*</div>", html)
        Assert.DoesNotContain("No Data Found", html)
    End Sub

    <Fact>
    Public Sub PrintsWithoutRowsShowNoData()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' For each of the three print types, a number with no rows falls back to the HTML page
        ' with the no-data message instead of a PDF.
        For Each print As String In {"Type=InvoiceDetail&opcslno=999", "Type=InvoiceSummary&opcslno=999", "Type=ApproximateInvoiceDetail&vscslno=999&ptno=PT100&DoCode=D1,"}
            Assert.Contains("No Data Found !", browser.GetText(print))
            Assert.Equal("text/html", browser.ContentType)
        Next
    End Sub

    ''' <summary>
    ''' MH02 is first given portal settings, so its refusal comes from the signature and not from
    ''' missing settings, which the last-but-one test shows give no "Authentication failed".
    ''' </summary>
    <Fact>
    Public Sub ApiWithAWrongSessionIsRefused()
        ' A signature holds only for its own hospital and document numbers.
        Site.Sql("INSERT INTO portalsettings (mh_code, psc_defportaluscode) SELECT 'MH02', 'PORTAL' WHERE NOT EXISTS (SELECT 1 FROM portalsettings WHERE mh_code = 'MH02')")
        ' The signature over "MH01|20||" fails in three ways below: once signed over a different
        ' document number, once sent with another HoCode, and once with rocslno=32 added.
        Dim signed As String = Site.Hmac("MH01|20||")
        For Each query As String In {"HoCode=MH01&Type=InvoiceSummary&opcslno=20&Session=" & Site.Hmac("MH01|2||"),
                                     "HoCode=MH02&Type=InvoiceSummary&opcslno=20&Session=" & signed,
                                     "HoCode=MH01&Type=OP_ConsolidatedRefundSummary&opcslno=20&rocslno=32&Session=" & signed}
            Assert.StartsWith("Authentication failed", New Site().GetText("API=Y&" & query))
        Next
    End Sub

    <Fact>
    Public Sub ApiForAHospitalWithoutPortalSettingsPrintsNothing()
        Site.Sql("INSERT INTO hospital (mh_code, mhc_name) VALUES ('NOPORTAL', 'No Portal Hospital') ON CONFLICT DO NOTHING")
        ' The log length is taken first, so the check below reads only what this request appended.
        Dim before As Integer = Site.LogText().Length
        Dim browser As New Site
        ' A valid signature for a hospital without portal settings is not refused; instead the
        ' request logs the missing portal user and returns HTML.
        Dim text As String = browser.GetText("API=Y&HoCode=NOPORTAL&Type=RecieptInvoice&opcslno=77&Session=" & Site.Hmac("NOPORTAL|77||"))
        Assert.Contains("Portal User is not configured in portal settings", Site.LogText().Substring(before))
        Assert.Equal("text/html", browser.ContentType)
        Assert.DoesNotContain("Authentication failed", text)
    End Sub

    <Fact>
    Public Sub ApiSignsThePortalUserInForTheSession()
        Dim signedIn As New Site
        signedIn.SignIn("MH01", "U1")
        ' U1 signed in the usual way gets the duplicate mark on bill 20, which sets up the
        ' contrast with the API print below.
        Assert.Contains("Duplicate Bill", signedIn.PdfText("Type=InvoiceSummary&opcslno=20"))
        ' The portal user holds the right to print originals.
        Dim browser As New Site
        ' With a good signature, the API print shows the hospital address and the bill number
        ' without the duplicate mark.
        Dim text As String = browser.PdfText("API=Y&HoCode=MH01&Type=InvoiceSummary&opcslno=20&Session=" & Site.Hmac("MH01|20||"))
        Assert.Contains("12 Harbour Road, Dubai (MH01)", text)
        Assert.Contains("OPC-0020", text)
        Assert.DoesNotContain("Duplicate Bill", text)
        ' The session now holds the hospital, so a print without API=Y runs too.
        Assert.Contains("(MH01)", browser.PdfText("Type=RecieptInvoice&opcslno=11"))
    End Sub
End Class
