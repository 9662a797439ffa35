Imports System.IO
Imports Xunit

Public Class AjaxTests

  ''' <summary>A signed-on user (password "pw") of the default organisation; answers his login name.</summary>
  Private Shared Function SignedOn(web As Web, Optional extraSql As String = "") As String
    Dim name As String = SignonTests.MakeUser("pw", extraSql)
    ' Signs on without an OrgID, so the user belongs to organisation 1. Reading the body makes the
    ' sign-on finish before the caller goes on.
    Web.Text(web.Post("/human.aspx", "Transaction", "signon", "LoginName", name, "Password", "pw"))
    Return name
  End Function

  <Fact>
  Public Sub AddressBookListsTheEntriesWithLoginNamesOnlyForUniqueFullNames()
    Dim web As New Web()
    Dim owner As String = SignedOn(web)
    Dim unique As String = SignonTests.MakeUser("x")
    ' Two users share RealName 'Twin Name', so that full name is not unique. Only the first one's
    ' name is kept for the address book.
    Dim twin As String = SignonTests.MakeUser("x", "UPDATE users SET RealName='Twin Name' WHERE Username=@p0")
    SignonTests.MakeUser("x", "UPDATE users SET RealName='Twin Name' WHERE Username=@p0")
    ' Entries and owner are Usernames, which are the login name prefixed with "1-" in organisation
    ' 1.
    Web.Sql("INSERT INTO addressbook (Owner, EntryType, Entry) VALUES (@p0, 'user', @p1), (@p0, 'user', @p2)", "1-" & owner, "1-" & unique, "1-" & twin)
    Dim json As String = Web.Text(web.Get("/ajax.aspx?Transaction=useraddressbooklist"))
    ' A unique full name comes with its login name. The shared one gets an empty loginname.
    Assert.Contains("{""type"":""user"",""id"":""1-" & unique & """,""fullname"":""Real " & unique & """,""email"":"""",""loginname"":""" & unique & """}", json)
    Assert.Contains("{""type"":""user"",""id"":""1-" & twin & """,""fullname"":""Twin Name"",""email"":"""",""loginname"":""""}", json)
    ' Where full names must be unique anyway, no login name is given.
    Try
      ' Finally restores the flag on organisation 1, so other tests see the default even when the
      ' assertion fails.
      Web.Sql("UPDATE institutions SET RequireUniqueFullNames=1 WHERE ID=1")
      Assert.Contains("""fullname"":""Real " & unique & """,""email"":"""",""loginname"":""""}", Web.Text(web.Get("/ajax.aspx?Transaction=useraddressbooklist")))
    Finally
      Web.Sql("UPDATE institutions SET RequireUniqueFullNames=0 WHERE ID=1")
    End Try
    ' Another user's address book is not the caller's to read.
    Assert.Equal("", Web.Text(web.Get("/ajax.aspx?Transaction=useraddressbooklist&Arg01=1-" & unique)))
    ' Without a session the list comes back empty too, with no error text.
    Assert.Equal("", Web.Text(New Web().Get("/ajax.aspx?Transaction=useraddressbooklist")))
  End Sub

  <Fact>
  Public Sub WizardMetadataGivesTheHomeFolderAndTheWritableFolders()
    Dim web As New Web()
    ' HomeFolderPath becomes "/Home/" plus the Username, that is "/Home/1-<name>".
    Dim name As String = SignedOn(web, "UPDATE users SET HomeFolderPath=CONCAT('/Home/', Username) WHERE Username=@p0")
    ' @p1 is the Username. The home and drop folders belong to the user, and the 'other' folder
    ' belongs to someone else and must be left out of the list.
    Web.Sql("INSERT INTO folders (InstID, Name, FolderPath, Owner) VALUES (1, @p0, CONCAT('/Home/', @p1), @p1), (1, CONCAT('drop', @p0), CONCAT('/drop', @p0), @p1), (1, CONCAT('other', @p0), CONCAT('/other', @p0), 'somebody')", name, "1-" & name)
    Dim home As Long = CLng(Web.Sql("SELECT ID FROM folders WHERE FolderPath=@p0", "/Home/1-" & name))
    Dim drop As Long = CLng(Web.Sql("SELECT ID FROM folders WHERE FolderPath=@p0", "/drop" & name))
    Dim json As String = Web.Text(web.Get("/ajax.aspx?Transaction=wizardmetadata"))
    ' The JSON must open with the home folder, fields in the order Id, Name and FolderPath, and
    ' then the folder list.
    Assert.StartsWith("{""HomeFolder"":{""Id"":" & home & ",""Name"":""" & name & """,""FolderPath"":""/Home/1-" & name & """},""FolderList"":[", json)
    Assert.Contains("{""Id"":" & drop & ",""Name"":""drop" & name & """,""FolderPath"":""/drop" & name & """}", json)
    Assert.DoesNotContain("other" & name, json)
  End Sub

  <Fact>
  Public Sub CspReportIsLoggedAndAnsweredWithNothing()
    Dim web As New Web()
    Dim marker As String = Guid.NewGuid().ToString("N")
    ' Reports go to the csp-report path under ajax.aspx, with the application/csp-report content
    ' type.
    Dim post As Func(Of String, System.Net.Http.HttpResponseMessage) = Function(body) web.Client.PostAsync(Web.BaseUrl & "/ajax.aspx/csp-report", New System.Net.Http.StringContent(body, Text.Encoding.UTF8, "application/csp-report")).Result
    Dim response As System.Net.Http.HttpResponseMessage = post("{""csp-report"":{""blocked-uri"":""https://" & marker & "/x.js""}}")
    Assert.Equal(System.Net.HttpStatusCode.OK, response.StatusCode)
    Assert.Equal("", Web.Text(response))
    ' Even a body that is not JSON gets an empty answer.
    Assert.Equal("", Web.Text(post("{not json " & marker)))
    ' The marker makes the lines written by this run unique within the shared debug.log.
    Dim log As String = File.ReadAllText(Path.Combine(Web.Root, "src", "App_Data", "data", "logs", "debug.log"))
    ' A parsed report is logged one property at a time. A body that cannot be parsed is logged
    ' whole after "csp-report: ".
    Assert.Contains("CSP-property: blocked-uri https://" & marker & "/x.js", log)
    Assert.Contains("csp-report: {not json " & marker, log)
  End Sub

  <Fact>
  Public Sub ViewAddrBookPageIsForSignedOnUsers()
    Dim web As New Web()
    Dim name As String = SignedOn(web)
    Dim page As String = Web.Text(web.Get("/viewaddrbook.aspx?Arg01=1-" & name))
    ' The page shows the owner given in Arg01 and loads its list from the ajax address book call.
    Assert.Contains("<span id=""owner"">1-" & name & "</span>", page)
    Assert.Contains("ajax.aspx?Transaction=useraddressbooklist", page)
    Assert.Equal("You are not signed on.", Web.Text(New Web().Get("/viewaddrbook.aspx")))
  End Sub

End Class
