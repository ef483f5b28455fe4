' Tests through the running site (start.sh) and the SQL Server stand-in, as the site itself joins them.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

Public Class RsvpTests
    Private Const Site = "http://127.0.0.1:8080/default2.aspx"

    Private Shared Function GetForm() As String
        Dim request = CType(WebRequest.Create(Site), HttpWebRequest)
        request.UserAgent = "Mozilla/5.0 Chrome/120.0" ' a browser, which gets the validators' script
        Return New StreamReader(request.GetResponse().GetResponseStream()).ReadToEnd()
    End Function

    ' Posts the form as a browser does; an error response is returned too.
    Private Shared Function Reply(count As String) As HttpWebResponse
        Dim body = "txtName=Ann+Lee&txtAddress=Mill+Road&txtCity=Leeds&txtComments=Hi&btnSubmit=Submit&txtNumberAttending=" & count
        For Each field As Match In Regex.Matches(GetForm(), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            body &= "&" & field.Groups(1).Value & "=" & Uri.EscapeDataString(field.Groups(2).Value)
        Next
        Dim request = CType(WebRequest.Create(Site), HttpWebRequest)
        request.Method = "POST"
        request.AllowAutoRedirect = False
        request.ContentType = "application/x-www-form-urlencoded"
        Using writer As New StreamWriter(request.GetRequestStream())
            writer.Write(body)
        End Using
        Try
            Return request.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            Return ex.Response
        End Try
    End Function

    ' The first row of a query through the stand-in, with @id as a parameter.
    Private Shared Function Query(sql As String, id As Integer) As Object()
        Using conn As New SqlConnection("data source=127.0.0.1;user id=rsvpuser;password=YOUR_PASSWORD")
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@id", id)
            Dim reader = cmd.ExecuteReader()
            If Not reader.Read() Then Return Nothing
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            Return row
        End Using
    End Function

    Private Shared Function HighestId() As Integer
        Return Query("SELECT ISNULL(MAX(ID), 1) FROM dbo.RSVP", 0)(0)
    End Function

    <Fact>
    Public Sub FormShowsFieldsButtonAndValidators()
        Dim form = GetForm()
        For Each id In {"txtName", "txtAddress", "txtCity", "txtNumberAttending", "txtComments", "btnSubmit"}
            Assert.Matches("<(input|textarea)[^>]*name=""" & id & """", form)
        Next
        Assert.Contains("RequiredFieldValidator1.controltovalidate = ""txtName""", form)
        Assert.Contains("RequiredFieldValidator2.controltovalidate = ""txtNumberAttending""", form)
    End Sub

    <Theory>
    <InlineData("3", "/thankyou.htm")>
    <InlineData("0", "/sorry.htm")>
    Public Sub ReplyIsSavedUnderNextIdAndRedirected(count As String, page As String)
        Dim id = HighestId() + 1
        Using response = Reply(count)
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal(page, response.Headers("Location"))
        End Using
        Dim row = Query("SELECT Name, Address, City, Comments, NumberAttending FROM dbo.RSVP WHERE ID = @id", id)
        Assert.Equal(New Object() {"Ann Lee", "Mill Road", "Leeds", "Hi", count}, row)
    End Sub

    <Fact>
    Public Sub NonNumericCountGivesErrorAndSavesNothing()
        Dim before = HighestId()
        Using response = Reply("three")
            Assert.Equal(HttpStatusCode.InternalServerError, response.StatusCode)
        End Using
        Assert.Equal(before, HighestId())
    End Sub
End Class
