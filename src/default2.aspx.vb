' Takes an RSVP form and stores it as one database row. When the page validates, the submit
' handler reads the next ID from the RSVP table, inserts the form fields with that ID and the
' current time, and then redirects to a thank-you or sorry page based on the number attending. The
' connection and both commands are built in InitializeComponent, which Page_Init calls before any
' click is handled.
Imports System.Web.Mail

Public Class default2
    Inherits System.Web.UI.Page

    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents Label6 As System.Web.UI.WebControls.Label

    Protected mailmsg As MailMessage
    Protected objMail As SmtpMail
    Private dreader As SqlClient.SqlDataReader
    Private RSVPid As Integer
    Private EmailBody As String
    ''' <summary>
    ''' Shared by all instances of the page, so every request in this application waits on the same
    ''' object.
    ''' </summary>
    Private Shared ReadOnly idLock As New Object()

    Protected WithEvents txtComments As System.Web.UI.WebControls.TextBox
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Label5 As System.Web.UI.WebControls.Label
    Protected WithEvents Label4 As System.Web.UI.WebControls.Label
    Protected WithEvents txtNumberAttending As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtCity As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents txtAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cmdGetID As System.Data.SqlClient.SqlCommand
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents txtName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmdInsert As System.Data.SqlClient.SqlCommand
    Protected WithEvents conn As System.Data.SqlClient.SqlConnection

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.conn = New System.Data.SqlClient.SqlConnection()
        Me.cmdInsert = New System.Data.SqlClient.SqlCommand()
        Me.cmdGetID = New System.Data.SqlClient.SqlCommand()
        '
        'conn
        '
        Me.conn.ConnectionString = System.Configuration.ConfigurationSettings.AppSettings("conn.ConnectionString")
        '
        'cmdInsert
        '
        Me.cmdInsert.CommandText = "INSERT INTO dbo.RSVP (ID, Name, Address, City, comments, NumberAttending, rsvpdat" & _
        "e) VALUES (@id, @name, @address, @city, @comments, @numberattending, @rsvpdate)"
        Me.cmdInsert.Connection = Me.conn
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@id", System.Data.SqlDbType.[Int], 4, "ID"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@name", System.Data.SqlDbType.VarChar, 50, "Name"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@address", System.Data.SqlDbType.VarChar, 50, "Address"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@city", System.Data.SqlDbType.VarChar, 50, "City"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@comments", System.Data.SqlDbType.VarChar, 512, "Comments"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@numberattending", System.Data.SqlDbType.[Int], 4, "NumberAttending"))
        Me.cmdInsert.Parameters.Add(New System.Data.SqlClient.SqlParameter("@rsvpdate", System.Data.SqlDbType.DateTime, 8, "RSVPDate"))
        '
        'cmdGetID
        '
        Me.cmdGetID.CommandText = "SELECT ISNULL(MAX(ID), 1) + 1 AS ID FROM dbo.RSVP"
        Me.cmdGetID.Connection = Me.conn

    End Sub

#End Region

    ''' <summary>
    ''' Init runs before Load and control events, so conn, cmdGetID and cmdInsert are ready when
    ''' btnSubmit_Click fires.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        ' Returns if any validator failed, so nothing is written for an incomplete form.
        If Not Page.IsValid Then Exit Sub

        ' One reply at a time, so that no two read the same next ID.
        SyncLock idLock
            'Let's start adding the id.
            conn.Open()
            ' Returns one row holding the highest ID plus one. On an empty table ISNULL turns the
            ' missing maximum into 1, giving 2; with a maximum of 7, RSVPid becomes 8.
            dreader = cmdGetID.ExecuteReader()

            dreader.Read()
            RSVPid = CInt(dreader("ID"))

            conn.Close()


            'Let's insert the data.
            conn.Open()
            Try
                With cmdInsert
                    ' The insert stays inside the lock, so the next request reads a maximum that
                    ' already includes this row.
                    .Parameters("@id").Value = RSVPid

                    .Parameters("@name").Value = txtName.Text
                    .Parameters("@address").Value = txtAddress.Text
                    .Parameters("@city").Value = txtCity.Text
                    .Parameters("@comments").Value = txtComments.Text
                    .Parameters("@numberattending").Value = txtNumberAttending.Text
                    ' The timestamp comes from the web server's clock.
                    .Parameters("@rsvpdate").Value = Now()
                End With
                cmdInsert.ExecuteNonQuery()
            Finally
                ' Closes the connection even if the insert throws; the exception still propagates,
                ' so no redirect follows.
                conn.Close()
            End Try
        End SyncLock

        ' A count such as 3 leads to the thank-you page; 0 or a negative count leads to the sorry
        ' page.
        If CDbl(txtNumberAttending.Text) > 0 Then
            Response.Redirect("thankyou.htm")
        Else
            Response.Redirect("sorry.htm")
        End If

    End Sub
End Class
