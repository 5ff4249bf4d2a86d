Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

''' <summary>
''' Common helpers of the web project: log, API session key, template filling and number words.
''' </summary>
Public Class GenFunction

    Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
        "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
    Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
    Private Shared ReadOnly Scales() As String = {"", " Thousand", " Million", " Billion"}
    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' Appends a dated line, and the exception when there is one, to the file named by the
    ''' LogFile setting.
    ''' </summary>
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal source As String, ByVal userName As String)
        Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & source & userName & message
        If ex IsNot Nothing Then
            line = line & Environment.NewLine & ex.ToString()
        End If
        SyncLock LogLock
            File.AppendAllText(HttpContext.Current.Server.MapPath(ConfigurationManager.AppSettings("LogFile")), line & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>
    ''' HMAC-SHA256 of data under the key held by the named setting, as lower-case hex (the form
    ''' the portal sends, asked for by asHex).
    ''' </summary>
    Public Function GetHMACSHA256(ByVal data As String, ByVal keySetting As String, ByVal asHex As Boolean) As String
        Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(ConfigurationManager.AppSettings(keySetting)))
            Return BitConverter.ToString(hmac.ComputeHash(Encoding.UTF8.GetBytes(data))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Fills the hospital header tokens [HospitalName] and [HospitalAddress] in place, from the
    ''' hospital with the given code, or the first hospital when the code is empty.
    ''' </summary>
    Public Sub HospitalInformation(ByRef html As String, ByVal hoCode As String)
        For Each hospital As HospitalDto In New HospitalBLL().Retrieve(New Criteria)
            If hoCode = "" Or hospital.HospitalCode = hoCode Then
                html = html.Replace("[HospitalName]", hospital.HospitalName).Replace("[HospitalAddress]", hospital.HospitalAddress)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every table layout the template defines (see PrintTable).
    ''' </summary>
    Public Function GetPrintTable(ByVal html As String) As PrintTableList
        Dim list As New PrintTableList
        For Each definition As Match In Regex.Matches(html, "<!--(\[[^\]\r\n]+\])[ \t]*\r?\n(.*?)-->", RegexOptions.Singleline)
            Dim table As New PrintTable
            For Each setting As String In definition.Groups(2).Value.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim pair() As String = setting.Trim().Split({"="c}, 2)
                Select Case pair(0)
                    Case "TableStyle" : table.TableStyle = pair(1)
                    Case "HeaderRowStyle" : table.HeaderRowStyle = pair(1)
                    Case "HeaderDefaultCellStyle" : table.HeaderDefaultCellStyle = pair(1)
                    Case "ItemRowStyle" : table.ItemRowStyle = pair(1)
                    Case "ItemDefaultCellStyle" : table.ItemDefaultCellStyle = pair(1)
                    Case "Field"
                        Dim parts() As String = (pair(1) & "||||").Split("|"c)
                        table.Fields.Add(New PrintField With {.Id = parts(0), .Title = parts(1), .Visible = parts(2) = "Y", .HeaderStyle = parts(3), .ItemStyle = parts(4)})
                End Select
            Next
            list.Tables(definition.Groups(1).Value) = table
        Next
        Return list
    End Function

    Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats the time as the hospital's local time, which is the server's time zone.
    ''' </summary>
    Public Function GetLocalTime(ByVal value As Date, ByVal format As String) As String
        Return GetDateString(TimeZoneInfo.ConvertTime(value, TimeZoneInfo.Local), format)
    End Function

    ''' <summary>
    ''' Writes an amount in words with its currency and coin name, e.g. 1250.50 with 2 digits,
    ''' "Dirham", "Fils": "One Thousand Two Hundred Fifty Dirham and Fifty Fils Only".
    ''' </summary>
    Public Function NumberToWords(ByVal amount As Decimal, ByVal digits As Integer, ByVal currency As String, ByVal coinNotation As String, ByVal suffix As String) As String
        amount = Math.Round(Math.Abs(amount), digits)
        Dim whole As Long = CLng(Math.Truncate(amount))
        Dim coins As Long = CLng((amount - whole) * CDec(10 ^ digits))
        Dim words As String = If(whole = 0, "Zero", WholeToWords(whole)) & " " & currency
        If coins > 0 Then
            words = words & " and " & WholeToWords(coins) & " " & coinNotation
        End If
        Return (words & " Only " & suffix).Trim()
    End Function

    Private Function WholeToWords(ByVal number As Long) As String
        Dim words As String = ""
        Dim scale As Integer = 0
        While number > 0
            Dim group As Integer = CInt(number Mod 1000)
            If group > 0 Then
                Dim text As String = If(group >= 100, Ones(group \ 100) & " Hundred ", "")
                group = group Mod 100
                text = text & If(group < 20, Ones(group), Tens(group \ 10) & " " & Ones(group Mod 10))
                words = text.Trim() & Scales(scale) & " " & words
            End If
            number = number \ 1000
            scale += 1
        End While
        Return words.Trim()
    End Function

    ''' <summary>
    ''' Registers the script to run when the page has loaded.
    ''' </summary>
    Public Sub RunScript(ByVal page As System.Web.UI.Page, ByVal script As String, ByVal addScriptTags As Boolean)
        page.ClientScript.RegisterStartupScript(page.GetType(), script, script, addScriptTags)
    End Sub
End Class
