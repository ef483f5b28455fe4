' Tests through the running site (start.sh) and the SQL Server stand-in.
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

    Private Shared Function Reply(count As String) As HttpWebResponse
        ' The count goes last and unescaped, so each test value must already be form-safe, as "3",
        ' "0", "three" and "" are.
        Dim body = "txtName=Ann+Lee&txtAddress=Mill+Road&txtCity=Leeds&txtComments=Hi&btnSubmit=Submit&txtNumberAttending=" & count
        ' Copies each hidden field whose name starts with two underscores from a freshly fetched
        ' form, with its value escaped, so the post carries the page's current hidden state.
        For Each field As Match In Regex.Matches(GetForm(), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            body &= "&" & field.Groups(1).Value & "=" & Uri.EscapeDataString(field.Groups(2).Value)
        Next
        Dim request = CType(WebRequest.Create(Site), HttpWebRequest)
        request.Method = "POST"
        ' The test needs the 302 response and its Location header itself, not the page it points
        ' to.
        request.AllowAutoRedirect = False
        request.ContentType = "application/x-www-form-urlencoded"
        Using writer As New StreamWriter(request.GetRequestStream())
            writer.Write(body)
        End Using
        Return request.GetResponse()
    End Function

    Private Shared Function Query(sql As String, id As Integer) As Object()
        Using conn As New SqlConnection("data source=127.0.0.1;user id=rsvpuser;password=YOUR_PASSWORD")
            conn.Open()
            Dim cmd As New SqlCommand(sql, conn)
            cmd.Parameters.AddWithValue("@id", id)
            Dim reader = cmd.ExecuteReader()
            reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            reader.GetValues(row)
            Return row
        End Using
    End Function

    Private Shared Function HighestId() As Integer
        ' An empty table reads as 1. The value comes back through the stub as text and is
        ' converted to Integer on return.
        Return Query("SELECT ISNULL(MAX(ID), 1) FROM dbo.RSVP", 0)(0)
    End Function

    <Fact>
    Public Sub FormShowsFieldsButtonAndValidators()
        Dim form = GetForm()
        For Each id In {"txtName", "txtAddress", "txtCity", "txtNumberAttending", "txtComments", "btnSubmit"}
            Assert.Matches("<(input|textarea)[^>]*name=""" & id & """", form)
        Next
        ' These lines exist only in the validator script that the browser user agent set in
        ' GetForm receives.
        Assert.Contains("RequiredFieldValidator1.controltovalidate = ""txtName""", form)
        Assert.Contains("RequiredFieldValidator2.controltovalidate = ""txtNumberAttending""", form)
    End Sub

    <Theory>
    <InlineData("3", "/thankyou.htm")>
    <InlineData("0", "/sorry.htm")>
    Public Sub ReplyIsSavedUnderNextIdAndRedirected(count As String, page As String)
        ' With a highest ID of 41, the new reply is expected at ID 42.
        Dim id = HighestId() + 1
        Using response = Reply(count)
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal(page, response.Headers("Location"))
        End Using
        Dim row = Query("SELECT Name, Address, City, Comments, NumberAttending FROM dbo.RSVP WHERE ID = @id", id)
        ' The count is compared as a string because every column comes back as NVARCHAR text; a
        ' count of "0" is saved too.
        Assert.Equal(New Object() {"Ann Lee", "Mill Road", "Leeds", "Hi", count}, row)
    End Sub

    <Fact>
    Public Sub SimultaneousRepliesAreAllSaved()
        Dim before = HighestId()
        ' Each of the eight concurrent posts must add its own row, so the highest ID rises by
        ' exactly 8 if nothing else writes.
        Parallel.For(0, 8, Sub(i) Reply("2").Close())
        Assert.Equal(before + 8, HighestId())
    End Sub

    <Theory>
    <InlineData("three")>
    <InlineData("")>
    Public Sub InvalidReplyShowsFormAgainAndSavesNothing(count As String)
        Dim before = HighestId()
        Using response = Reply(count)
            ' A rejected count re-renders the form with 200 rather than redirecting.
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        End Using
        Assert.Equal(before, HighestId())
    End Sub
End Class
