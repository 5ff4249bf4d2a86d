Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports Npgsql

''' <summary>
''' The running site (start.sh) and its database, as the tests reach them.
''' </summary>
Public Class Site
    ''' <summary>
    ''' Gives the tests one way to reach the running site and its PostgreSQL database, with paths
    ''' and settings found from the folder that holds start.sh and its web.config. Every instance
    ''' shares one cookie container across its requests, so a sign-in carries its session into the
    ''' print requests that follow. Each request stores the response content type on the instance,
    ''' which the PDF check reads afterwards; PDFs become layout text through the external pdftotext
    ''' tool.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' SITE_URL replaces only the scheme and host; GetBytes swaps the page path so other endpoints
    ''' reuse the same host.
    ''' </summary>
    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("SITE_URL"), "http://127.0.0.1:8080") & "/OP/PrintConsolidateBill.aspx"
    Public Shared ReadOnly LogFile As String = Path.Combine(Root, "src", "App_Data", "PrintConsolidateBill.log")

    ''' <summary>
    ''' A browser's cookies, so that a sign-in holds for the requests after it.
    ''' </summary>
    Public Cookies As New CookieContainer
    Public ContentType As String

    ''' <summary>
    ''' Walks up from the test binaries' folder; if no ancestor holds start.sh, GetDirectoryName
    ''' ends at Nothing and Path.Combine throws instead of returning.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "start.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    ''' <summary>
    ''' Reloads web.config on every call; the key goes straight into the XPath, and a missing key
    ''' leaves SelectSingleNode with Nothing so reading Value throws.
    ''' </summary>
    Public Shared Function Setting(ByVal key As String) As String
        Dim config As New XmlDocument
        config.Load(Path.Combine(Root, "src", "web.config"))
        Return config.SelectSingleNode("//appSettings/add[@key='" & key & "']/@value").Value
    End Function

    ''' <summary>
    ''' Opens a fresh connection per call and returns the first column of the first row, or Nothing
    ''' when the command returns no rows.
    ''' </summary>
    Public Shared Function Sql(ByVal commandText As String) As Object
        Using connection As New NpgsqlConnection(Setting("ConnectionString"))
            connection.Open()
            Using command As New NpgsqlCommand(commandText, connection)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loads the tests' bills (Data/bills.sql) once into the site's fresh database.
    ''' </summary>
    Public Shared Sub LoadBills()
        ' The lock serialises concurrent constructors within one process, and the user check skips
        ' the script when an earlier run already loaded it.
        SyncLock Root
            If Sql("SELECT count(*) FROM users WHERE usc_code = 'U1'") = 0 Then
                Sql(File.ReadAllText(Path.Combine(Root, "tests", "Data", "bills.sql")))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the HMAC-SHA256 of the UTF-8 text as 64 lowercase hex digits, keyed by the
    ''' web.config setting.
    ''' </summary>
    Public Shared Function Hmac(ByVal data As String) As String
        Using hash As New HMACSHA256(Encoding.UTF8.GetBytes(Setting("API_SESSION_HMAC_KEY")))
            Return BitConverter.ToString(hash.ComputeHash(Encoding.UTF8.GetBytes(data))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Sub New()
        LoadBills()
    End Sub

    Public Function GetBytes(ByVal query As String, Optional ByVal path As String = "/OP/PrintConsolidateBill.aspx") As Byte()
        ' The query is appended unescaped, so callers must escape values themselves, as SignIn
        ' does for names.
        Dim request As HttpWebRequest = WebRequest.Create(Url.Replace("/OP/PrintConsolidateBill.aspx", path) & "?" & query)
        request.CookieContainer = Cookies
        ' GetResponse throws for error statuses, so a failing page surfaces as an exception, not
        ' as a body.
        Using response As HttpWebResponse = request.GetResponse(), body As New MemoryStream
            ContentType = response.ContentType
            response.GetResponseStream().CopyTo(body)
            Return body.ToArray()
        End Using
    End Function

    Public Function GetText(ByVal query As String) As String
        Return Encoding.UTF8.GetString(GetBytes(query))
    End Function

    ''' <summary>
    ''' Signs in through the sign-in stand-in.
    ''' </summary>
    Public Sub SignIn(ByVal hoCode As String, ByVal userCode As String, Optional ByVal userName As String = "Tester", Optional ByVal counterName As String = "Counter 1")
        GetBytes("HoCode=" & hoCode & "&UserCode=" & userCode & "&UserName=" & Uri.EscapeDataString(userName) & "&CounterName=" & Uri.EscapeDataString(counterName), "/SignIn.axd")
    End Sub

    ''' <summary>
    ''' The print's PDF as text (pdftotext -layout); fails when the answer is not a PDF.
    ''' </summary>
    Public Function PdfText(ByVal query As String) As String
        Dim pdf As Byte() = GetBytes(query)
        ' Both the header and the leading bytes must match; a body shorter than five bytes makes
        ' GetString throw.
        If ContentType <> "application/pdf" OrElse Encoding.ASCII.GetString(pdf, 0, 5) <> "%PDF-" Then
            Throw New Exception("No PDF: " & Encoding.UTF8.GetString(pdf))
        End If
        Dim pdfFile As String = System.IO.Path.GetTempFileName()
        File.WriteAllBytes(pdfFile, pdf)
        ' The trailing "-" sends the text to standard output, which is read to the end before
        ' waiting so a full pipe cannot stall the tool.
        Using process As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & pdfFile & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            File.Delete(pdfFile)
            Return text
        End Using
    End Function

    Public Shared Function LogText() As String
        ' A missing log reads as an empty string, so callers can search it before the site has
        ' written anything.
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function
End Class
