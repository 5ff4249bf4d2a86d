Imports Xunit

Public Class GenFunctionTests

    <Fact>
    Public Sub NumberToWordsWritesWholeAmountsAndCoins()
        Dim words As New GenFunction
        ' The second argument is the number of coin places: 1250.5 with 2 places reads fifty fils,
        ' and 2304019.5 with 3 places reads five hundred baisa. A whole amount gets no coin part.
        Assert.Equal("One Thousand Dirham Only", words.NumberToWords(1000D, 2, "Dirham", "Fils", ""))
        Assert.Equal("One Thousand Two Hundred Fifty Dirham and Fifty Fils Only", words.NumberToWords(1250.5D, 2, "Dirham", "Fils", ""))
        Assert.Equal("Two Million Three Hundred Four Thousand Nineteen Dinar and Five Hundred Baisa Only", words.NumberToWords(2304019.5D, 3, "Dinar", "Baisa", ""))
    End Sub

    <Fact>
    Public Sub GetPrintTableReadsTheNamedTableInOrder()
        Dim html As String = "<p>[Other]</p>" & vbCrLf &
            "<!--[InvoiceDetails]" & vbCrLf &
            "TableStyle=width:100%;" & vbCrLf &
            "HeaderRowStyle=font-weight:bold;" & vbCrLf &
            "ItemDefaultCellStyle=padding:2px;" & vbCrLf &
            "Field=Sl#|No.|Y|width:5%;|text-align:center;" & vbCrLf &
            "Field=Cess|Cess|N||" & vbCrLf &
            "Field=Description|Item|Y" & vbCrLf &
            "-->" & vbCrLf &
            "<!--[itemList]" & vbCrLf & "Field=Gross|Gross|Y||" & vbCrLf & "-->[InvoiceDetails]<!--[PaymentSplit]-->"
        ' Only the comment block whose bracketed name matches is read. The "[Other]" text, the
        ' "[itemList]" block and the bare "[InvoiceDetails]" marker outside a comment are all
        ' passed over.
        Dim table As PrintTable = New GenFunction().GetPrintTable(html).GetPrintTable("[InvoiceDetails]")
        Assert.Equal("width:100%;", table.TableStyle)
        Assert.Equal("font-weight:bold;", table.HeaderRowStyle)
        Assert.Equal("padding:2px;", table.ItemDefaultCellStyle)
        ' Each Field line splits on "|" into id, title, Y or N visibility, header style and item
        ' style, kept in the order written. A hidden field such as Cess stays in the list.
        Assert.Equal({"Sl#", "Cess", "Description"}, table.Fields.Select(Function(f) f.Id).ToArray())
        Assert.Equal({True, False, True}, table.Fields.Select(Function(f) f.Visible).ToArray())
        Assert.Equal("No.", table.Fields(0).Title)
        Assert.Equal("width:5%;", table.Fields(0).HeaderStyle)
        Assert.Equal("text-align:center;", table.Fields(0).ItemStyle)
        ' A Field line with only three parts gets an empty item style.
        Assert.Equal("", table.Fields(2).ItemStyle)
        ' An empty block gives a table with no fields.
        Assert.Empty(New GenFunction().GetPrintTable(html).GetPrintTable("[PaymentSplit]").Fields)
    End Sub
End Class
