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

    ''' <summary>The form's fields as a browser posts them: inputs by value, lists by selection.</summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input (?:[^>]*? )?name=""([^""]+)""[^>]*? type=""(?:hidden|text)""(?: value=""([^""]*)"")?")
            result(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(Html, "<select name=""([^""]+)"".*?<option selected=""selected"" value=""([^""]*)""", RegexOptions.Singleline)
            result(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return result
    End Function

    ''' <summary>The listed rows as "code level type", in their order.</summary>
    Public Function Rows() As List(Of String)
        Dim f = Fields()
        Return (From m As Match In Regex.Matches(Html, "name=""(RptDiagnosis\$ctl\d+\$)hiDiagName""")
                Let p = m.Groups(1).Value
                Select f(p & "hidDiagCode") & " " & f(p & "cmbDiagLevel") & " " & f(p & "cmbDiagType")).ToList()
    End Function
End Class
