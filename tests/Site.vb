Imports System.Configuration
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' One browser session on the page under the host that test.sh starts, and the database that
''' the page reads (the connection string of src/web.config).
''' </summary>
Public Class Site
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})
    Private url As String
    Public Html As String

    Public Shared Sub Sql(ByVal text As String, ByVal ParamArray values() As Object)
        Using cn As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString),
              cmd As New NpgsqlCommand(text, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, values(i))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Open(ByVal query As String)
        url = "http://127.0.0.1:8071/Theatre/SurgeryDiagnosis.aspx?" & query
        Html = client.GetStringAsync(url).Result
    End Sub

    ''' <summary>
    ''' Posts the form back as a browser does, with the fields given as name, value pairs changed:
    ''' __EVENTTARGET for a button, name.x and name.y for an image button.
    ''' </summary>
    Public Sub Post(ByVal ParamArray changes() As String)
        Dim form = Fields()
        For i As Integer = 0 To changes.Length - 1 Step 2
            form(changes(i)) = changes(i + 1)
        Next
        Html = client.PostAsync(url, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Sub

    Public Sub Click(ByVal imageButton As String)
        Post(imageButton & ".x", "4", imageButton & ".y", "4")
    End Sub

    ''' <summary>Fills the footer and presses its OK, copying the code into hidDiagCode as SugeryDiagnosis.js does.</summary>
    Public Sub Add(ByVal name As String, ByVal code As String, ByVal level As String, Optional ByVal type As String = "1")
        Dim footer = Regex.Match(Html, "name=""(RptDiagnosis\$ctl\d+\$)txtdiagname""").Groups(1).Value
        Post(footer & "txtdiagname", name, footer & "txticdcode", code, footer & "hidDiagCode", code,
             footer & "cmbDiagLevel", level, footer & "cmbDiagType", type, footer & "imgDiagAdd.x", "4", footer & "imgDiagAdd.y", "4")
    End Sub

    ''' <summary>The message that the page shows with ShowError, or "".</summary>
    Public Function Message() As String
        Return Regex.Match(Html, "ShowError\('\w+','([^']*)'\)").Groups(1).Value.Trim()
    End Function

    ''' <summary>The form's fields: inputs by value, lists by selection; disabled lists, which a browser does not post, on request.</summary>
    Public Function Fields(Optional ByVal withDisabled As Boolean = False) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim attribute = Function(name As String) Regex.Match(input.Value, " " & name & "=""([^""]*)""").Groups(1).Value
            If attribute("type") = "hidden" OrElse attribute("type") = "text" Then
                result(attribute("name")) = WebUtility.HtmlDecode(attribute("value"))
            End If
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]+)""( disabled)?.*?<option selected=""selected"" value=""([^""]*)""", RegexOptions.Singleline)
            If withDisabled OrElse Not m.Groups(2).Success Then result(m.Groups(1).Value) = m.Groups(3).Value
        Next
        Return result
    End Function

    ''' <summary>The listed rows as "code level type", in their order.</summary>
    Public Function Rows() As List(Of String)
        Dim f = Fields(True)
        Return (From m As Match In Regex.Matches(Html, "name=""(RptDiagnosis\$ctl\d+\$)hiDiagName""")
                Let p = m.Groups(1).Value
                Select f(p & "hidDiagCode") & " " & f(p & "cmbDiagLevel") & " " & f(p & "cmbDiagType")).ToList()
    End Function
End Class
