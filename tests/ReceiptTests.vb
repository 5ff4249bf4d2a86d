Imports Xunit

Public Class ReceiptTests

    <Fact>
    Public Sub ReceiptListsEachPaymentMode()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' Each payment mode is its own numbered line, with a cheque number and date or a masked
        ' card number where there is one. The 100.00 + 200.00 + 300.00 = 600.00 total appears in
        ' figures and in words.
        Dim text As String = browser.PdfText("Type=RecieptInvoice&opcslno=10")
        Assert.Matches("1\s+OPC-0010\s+Cash\s+100\.00", text)
        Assert.Matches("2\s+OPC-0010\s+Cheque\s+CHQ-4411\s+31/01/2027\s+200\.00", text)
        Assert.Matches("3\s+OPC-0010\s+Credit Card\s+4111-XXXX-1111\s+300\.00", text)
        Assert.Contains("the sum of 600.00 (Six Hundred Dirham Only)", text)
        Assert.Contains("Patient Name : Sara Khan", text)
    End Sub

    <Fact>
    Public Sub ReceiptOfCashAloneHasOneLine()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' A cash-only receipt has a single line, and its 150.25 total is read out with twenty-five
        ' fils.
        Dim text As String = browser.PdfText("Type=RecieptInvoice&opcslno=11")
        Assert.Matches("1\s+OPC-0011\s+Cash\s+150\.25", text)
        Assert.DoesNotMatch("2\s+OPC-0011", text)
        Assert.Contains("One Hundred Fifty Dirham and Twenty Five Fils Only", text)
    End Sub

    <Fact>
    Public Sub ReceiptWithoutRowsShowsNoDataAndItsScripts()
        Dim browser As New Site
        browser.SignIn("MH01", "U1")
        ' With no rows, the HTML still carries the scripts that click the print button and close
        ' the parent dialog.
        Dim html As String = browser.GetText("Type=RecieptInvoice&opcslno=999")
        Assert.Equal("text/html", browser.ContentType)
        Assert.Contains("No Data Found !", html)
        Assert.Contains("$('#imgPrint').click();", html)
        Assert.Contains("window.parent.$('#CallingPageDiv1').dialog('close');", html)
    End Sub
End Class
