''' <summary>
''' A table layout that a print template carries in an HTML comment keyed by the table's token.
''' The comment's first line is the token; each later line is a Name=Value setting, and each
''' Field= line is Id|Title|Visible (Y/N)|HeaderStyle|ItemStyle, in column order.
''' </summary>
Public Class PrintTable
    Public TableStyle As String = ""
    Public HeaderRowStyle As String = ""
    Public HeaderDefaultCellStyle As String = ""
    Public ItemRowStyle As String = ""
    Public ItemDefaultCellStyle As String = ""
    Public Fields As New List(Of PrintField)
End Class

Public Class PrintField
    Public Id As String = ""
    Public Title As String = ""
    Public Visible As Boolean
    Public HeaderStyle As String = ""
    Public ItemStyle As String = ""
End Class

''' <summary>
''' The table layouts of one template, by token.
''' </summary>
Public Class PrintTableList
    Public Tables As New Dictionary(Of String, PrintTable)

    ''' <summary>
    ''' Returns the layout defined under the token, or an empty one when the template has none.
    ''' </summary>
    Public Function GetPrintTable(ByVal tableName As String) As PrintTable
        If Tables.ContainsKey(tableName) Then
            Return Tables(tableName)
        End If
        Return New PrintTable
    End Function
End Class
