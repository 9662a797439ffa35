' Accepts an anonymous web form post for an institution, stores it as a file in one or more
' folders, and writes an HTML response page. Main sets up the shared request globals, calls
' ProcessPost, and then renders either a success worksheet or an error page based on the status
' that ProcessPost returns. ProcessPost reads prefixed parameters and checks the poster's host
' through isAllowedIP. It then resolves or creates the destination folders, translates the post to
' XML, and saves one copy per folder. Class fields carry state between these steps: isAllowedIP
' sets AddFolders, and ProcessPost fills PrimaryFolderID, TrackingID, MyResponseTime and MyMessage
' for Main to read afterwards.
Imports System.Xml
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core

Public Class SILWebPost
  ''' <summary>
  ''' Created by Main before ProcessPost runs; every other method reaches the request, session,
  ''' database, user and engines through it, so none of them may be called before Main initializes
  ''' it.
  ''' </summary>
  Dim siGlobs As SILGlobals
  Dim objTran As T_Webpost2XML
  Dim MyXML As String
  Dim MyPath As String
  Dim TempName As String
  Dim TempValue As String
  Dim TempInstID As String
  Dim TempFolderID As String
  Dim TempFolderName As String
  Dim TempAddFolderIDs As String
  Dim TempAddFolderNames As String
  Dim TempEmail As String
  Dim TempLanguage As String
  ''' <summary>
  ''' Starts empty, so the audit entry and Main's lookups still get a value when no folder was
  ''' resolved; SqlID turns the empty value into -1 there.
  ''' </summary>
  Dim PrimaryFolderID As String = String.Empty
  ''' <summary>
  ''' The primary folder is added first, followed by each verified or created additional folder;
  ''' each entry receives its own saved copy of the post.
  ''' </summary>
  Dim DestFolderIDs As New ArrayList
  Dim UserName As String
  Dim TrackingID As Integer
  Dim MySQL As String
  ''' <summary>
  ''' Set as soon as a save has been attempted in any folder, which stops ProcessPost from writing
  ''' its own fallback audit entry.
  ''' </summary>
  Dim Audited As Boolean
  Dim ReferURL As String
  Dim ReferIP As String
  Dim PostIP As String
  Dim PostAgent As String
  Dim AppName As String
  Dim FuncName As String
  Dim FuncFrag As String
  Dim FuncError As String
  Dim ErrorString As String
  Dim boolTemp As Boolean
  Dim MyHTML As String
  Dim errcode As Integer
  Dim AgentBrand As String
  Dim AgentVersion As String
  Dim Comment As String
  Dim FileSize As String
  Dim OrigFileName As String
  Dim OSBrand As String
  Dim OSVersion As String
  Dim MySubject As String
  Dim MyMessage As String
  Dim MyFileText As String
  Dim MyResponseTime As String
  Dim MyResponsePath As String
  ''' <summary>
  ''' Set only by isAllowedIP when the matching host rule has value 2, so isAllowedIP must run
  ''' before folder names are resolved or missing folders are never created.
  ''' </summary>
  Dim AddFolders As Boolean

  ' Only plain numbers are placed into SQL text
  Private Shared Function SqlID(ByVal Value As String) As String
    ' A missing or empty value becomes -1, which matches no row in the ID lookups.
    If Value Is Nothing OrElse Value.Length = 0 Then Return "-1"
    For Each ch As Char In Value
      ' Any non-digit, a minus sign included, rejects the whole value: "12" stays "12", while "1
      ' 2" or "-3" gives "-1".
      If ch < "0"c OrElse ch > "9"c Then Return "-1"
    Next
    Return Value
  End Function

  ' Quotes in text values are doubled before they are placed into SQL text
  Private Shared Function SqlText(ByVal Value As String) As String
    ' For example, O'Brien becomes O''Brien, so the name stays inside the single-quoted SQL
    ' literal.
    Return Replace(Value, "'", "''")
  End Function

  ''' <summary>
  ''' Returns the status that Main renders: 40 when the post was stored and nothing worse was
  ''' recorded, otherwise the code set by the failing step. Steps run in order: institution,
  ''' language, host permit, institution user, primary folder, additional folders, translation,
  ''' double-post check, and save.
  ''' </summary>
  Function ProcessPost() As Integer
    Dim NewFileID As Integer
    AppName = "webpost.aspx:"
    FuncName = AppName & "Main:"
    ' Starts at the success value 40; failing steps replace it, either directly or through
    ' WorseOf, and the later stages run only while IsWorseThan(FuncError, 40) is false.
    FuncError = 40
    MySQL = "SELECT ID FROM institutions WHERE DefaultInst = '1'"
    ' The default institution applies when no instid or orgid parameter arrives; an empty or ERROR
    ' result leaves 0, which the check further down rejects as an invalid institution.
    TempInstID = siGlobs.objWrap.GetValue(MySQL, "")
    If TempInstID = "" Or InStr(TempInstID, "ERROR") > 0 Then TempInstID = "0"
    ' The cleaned referrer is written into the notes of auto-created folders.
    ReferURL = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
    ReferURL = SILUtility.XHTMLClean(ReferURL, True)
    ReferIP = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
    ' Used for the host permit check, the saved file and the audit entry.
    PostIP = siGlobs.objUser.IPAddress
    PostAgent = siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT")
    PostAgent = SILUtility.XHTMLClean(PostAgent, True)
    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Referrer is " & ReferIP)

    'pick up information from the querystring
    For counter As Integer = 0 To siGlobs.MyRequest.QueryString.Count - 1
      TempName = siGlobs.MyRequest.QueryString.GetKey(counter)
      ' Keys without one of the two prefixes are skipped, and the key is tested against Nothing
      ' before StartsWith is called on it.
      If TempName IsNot Nothing AndAlso (TempName.StartsWith("silock:") Or TempName.StartsWith("valvovex_")) Then
        TempValue = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get(TempName), True)
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MyRequest.QueryString(" & TempName & ")=" & TempValue)
        ' Mid strips either accepted prefix, "silock:" (7 characters) or "valvovex_" (9). For example
        ' "valvovex_FolderID" gives "folderid". StartsWith is case-sensitive, so only the key after
        ' the prefix matches in any case.
        Select Case LCase(Mid(TempName, If(TempName.StartsWith("silock:"), 8, 10)))
          Case "instid"
            TempInstID = TempValue
          Case "orgid" 'organization is the old name for institutions, so we'll support both for now
            TempInstID = TempValue
          Case "foldername"
            TempFolderName = TempValue
          Case "folderid"
            TempFolderID = TempValue
          Case "email"
            TempEmail = TempValue
          Case "language"
            TempLanguage = TempValue
          Case "additionfolderids" 'a list of additional folders that receive the post
            TempAddFolderIDs = TempValue
          Case "additionalfoldernames" 'a list of additional folders that receive the post
            TempAddFolderNames = TempValue
        End Select
      End If
    Next
    'pick up information from the form
    For counter As Integer = 0 To siGlobs.MyRequest.Form.Count - 1
      ' The form is read after the query string, so a form key that repeats a query-string key
      ' overrides its value.
      TempName = siGlobs.MyRequest.Form.GetKey(counter)
      If TempName IsNot Nothing AndAlso (TempName.StartsWith("silock:") Or TempName.StartsWith("valvovex_")) Then
        TempValue = SILUtility.XHTMLClean(siGlobs.MyRequest.Form.Get(TempName), True)
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MyRequest.Form(" & TempName & ")=" & TempValue)
        Select Case LCase(Mid(TempName, If(TempName.StartsWith("silock:"), 8, 10)))
          Case "instid"
            TempInstID = TempValue
          Case "orgid" 'organization is the old name for institutions, so we'll support both for now
            TempInstID = TempValue
          Case "foldername"
            TempFolderName = TempValue
          Case "folderid"
            TempFolderID = TempValue
          Case "email"
            TempEmail = TempValue
          Case "language"
            TempLanguage = TempValue
          Case "additionfolderids" 'a list of additional folders that receive the post
            TempAddFolderIDs = TempValue
          Case "additionalfoldernames" 'a list of additional folders that receive the post
            TempAddFolderNames = TempValue
        End Select
      End If
    Next
    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Parameters:ReferURL=" & ReferURL & " ReferIP=" & ReferIP & " PostIP=" & PostIP & " PostAgent=" & PostAgent & " InstID=" & TempInstID & " FolderName=" & TempFolderName & " FolderID=" & TempFolderID & " ")
    ' An empty ID becomes 0, so only the ID "0" reaches the Else branch at the end, which logs a
    ' user error as an anonymous user.
    If TempInstID = "" Then TempInstID = "0"
    If Not (TempInstID = "0" Or TempInstID = "") Then
      'Set language if specified
      If TempLanguage <> "" Then
        'make sure it's allowed by this institution.
        Dim sLang As String = siGlobs.objWrap.GetValue("SELECT LangsOrgAllowed FROM Institutions WHERE ID='" & SqlID(TempInstID) & "';", "LangsOrgAllowed")

        'if allowed by inst then set language
        If siGlobs.objUtility.ItemIsInString(sLang, ","c, TempLanguage) Then
          ' TempLanguage must appear in the comma-separated LangsOrgAllowed list of the
          ' institution; an unlisted or unknown language leaves the current language unchanged.
          siGlobs.objI11N.SetLang(TempLanguage)
        End If

      End If

      ' Val reads only a leading number, so "12abc" gives 12 and plain text gives 0; the
      ' objUser.InstID check below decides whether the institution was accepted.
      siGlobs.objUser.ActAsAnonymousInInst(CInt(Val(TempInstID)))
      ' This call also sets AddFolders, which the folder-name branches below depend on.
      If isAllowedIP(PostIP) Then
        If siGlobs.objUser.InstID > 0 Then
          UserName = siGlobs.objUser.Username

          ' Looked up once and passed unchanged to every FolderAdd call below, for both the
          ' primary and the additional folders.
          Dim anonFolderID As String = siGlobs.objWrap.GetValue("SELECT ID FROM folders WHERE FolderType=119 AND InstID='" & SqlID(TempInstID) & "'", "")

          ' An explicit folder ID takes priority over a folder name and must belong to a type-19
          ' folder in the same institution.
          If TempFolderID <> "" Then
            FuncFrag = FuncName & "Verifying Folder ID (" & TempFolderID & "):"
            If siGlobs.objWrap.Exists("SELECT 1 FROM Folders WHERE ID='" & SqlID(TempFolderID) & "' AND FolderType='19' AND InstID='" & SqlID(TempInstID) & "';", False) Then
              siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncFrag & "OK, ID is Valid")
            Else
              ' A bad ID is cleared rather than replaced by a name lookup, and the status is
              ' lowered to at worst 20.
              errcode = 2056
              ErrorString = "Invalid Folder ID: " & TempFolderID
              siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncFrag & "Failed")
              TempFolderID = ""
              FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 20)
            End If
          Else
            FuncFrag = FuncName & "Processing Folder Name '" & TempFolderName & "': "
            If TempFolderName <> "" Then
              ' Exact name match among the type-19 folders of this institution; an empty result
              ' means no such folder exists.
              TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE Name='" & SqlText(TempFolderName) & "' AND FolderType='19' AND InstID='" & SqlID(TempInstID) & "';", "ID")
              If TempFolderID = "" Then
                If AddFolders Then
                  Dim strNotes As String = "WebPost folder created automatically for a new web form at " & ReferURL
                  ' FolderAdd returns the new folder's ID as text, and 0 means it could not be
                  ' created, as the next check shows.
                  TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, SILFolder.TypeWebpost _
                                                                          , 5, "", strNotes, True, anonFolderID, True, False, False _
                                                                          , 2, False)
                  If CDbl(TempFolderID) = 0 Then
                    errcode = siGlobs.objEngine.ErrorCode
                    ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                    siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                    FuncError = 20
                  Else
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
                  End If
                Else
                  ' A missing folder on a host without the add-folders rule counts as a user error
                  ' (30).
                  FuncError = 30
                  errcode = 2020
                  ErrorString = "This host is not allowed to auto-create folder '" & TempFolderName & "'."
                End If
              End If
            Else
              ' Neither an ID nor a name was given, which is a user error.
              errcode = 2100
              ErrorString = "Invalid Folder Name, cannot be blank."
              siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncFrag & "Failed")
              FuncError = 30
            End If
          End If
          ' PrimaryFolderID is always the first entry of DestFolderIDs; the additional folders are
          ' resolved only after it.
          If Not siGlobs.objUtility.IsWorseThan(FuncError, 40) Then
            PrimaryFolderID = TempFolderID
            DestFolderIDs.Add(PrimaryFolderID)

            ' When both lists are given, the IDs are used and the names are ignored. Entries are
            ' split on ";", so "12;15" leads to two checks.
            If TempAddFolderIDs <> "" Then
              Dim arrFolders() As String = Split(TempAddFolderIDs, ";")
              For counter As Integer = 0 To UBound(arrFolders)
                TempFolderID = arrFolders(counter)
                FuncFrag = FuncName & "Verifying Additional Folder ID (" & TempFolderID & "):"
                ' An invalid additional ID is logged and dropped without touching FuncError, so
                ' one bad entry does not fail the whole post.
                If siGlobs.objWrap.Exists("SELECT 1 FROM Folders WHERE ID='" & SqlID(TempFolderID) & "' AND FolderType='19' AND InstID='" & SqlID(TempInstID) & "';", False) Then
                  siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncFrag & "OK, ID is Valid")
                  DestFolderIDs.Add(TempFolderID)
                Else
                  siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncFrag & "Failed")
                End If
              Next
            ElseIf TempAddFolderNames <> "" Then
              ' Failures in this loop only set ErrorString and log; FuncError and errcode keep
              ' their values. An empty entry, such as the middle one in "a;;b", is logged as a
              ' blank name.
              Dim arrFolders() As String = Split(TempAddFolderNames, ";")
              For counter As Integer = 0 To UBound(arrFolders)
                TempFolderName = arrFolders(counter)
                FuncFrag = FuncName & "Processing Additional Folder Name '" & TempFolderName & "': "
                If TempFolderName <> "" Then
                  TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE Name='" & SqlText(TempFolderName) & "' AND FolderType='19' AND InstID='" & SqlID(TempInstID) & "';", "ID")
                  If TempFolderID = "" Then
                    If AddFolders Then
                      Dim strNotes As String = "WebPost folder created automatically for a new web form at " & ReferURL
                      TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, SILFolder.TypeWebpost _
                                                                              , 5, "", strNotes, True, anonFolderID, True, False, False _
                                                                              , 2, False)
                      If CDbl(TempFolderID) = 0 Then
                        ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                        siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                      Else
                        ' Unlike the primary folder, a created additional folder is added to the
                        ' list only when creation succeeded.
                        DestFolderIDs.Add(TempFolderID)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
                      End If
                    Else
                      ErrorString = "This host is not allowed to auto-create folders."
                      siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                    End If
                  Else
                    DestFolderIDs.Add(TempFolderID)
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncFrag & "OK")
                  End If
                Else
                  ErrorString = "Invalid Folder Name, cannot be blank."
                  siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncFrag & "Failed")
                End If
              Next
            End If
          End If
          If Not siGlobs.objUtility.IsWorseThan(FuncError, 40) Then
            FuncFrag = FuncName & "Translate WebForm:"
            If DestFolderIDs.Count <> 0 Then
              ' The translator reads the posted form through siGlobs; Translate returns 40 on
              ' success, and BufferOut then holds the translated text.
              objTran = New T_Webpost2XML(siGlobs)
              If objTran.Translate = 40 Then
                MyFileText = objTran.BufferOut
                siGlobs.objDebug.LogLarge(DebugLevels.DebugL06VerboseVariableDump, "Translated XML: " & MyFileText)

                'Read this raw data into an XMLDoc and do other checks
                Dim MyXMLDoc As XmlDocument
                Try
                  ' Wrapped in a root element so that text with several top-level elements still
                  ' parses; the parsed document serves only as a well-formedness check and is not
                  ' used afterwards.
                  MyXMLDoc = Core.Xml.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("root", MyFileText))
                Catch ex As XmlException
                  MyXMLDoc = Nothing
                  ErrorString = "Could Not Translate Web Form To Valid XML: " & ex.Message
                  siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & "Failed, Problem Occurred During Translation:")
                  siGlobs.objDebug.Log(DebugLevels.dlComments, ex.Message & vbCrLf & ex.StackTrace)
                  FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 20)
                End Try

                If MyXMLDoc IsNot Nothing Then
                  ' Holds the character count as text, which CLng converts for FileSaveBuffer.
                  FileSize = Len(MyFileText)
                  ' The hash of the translated text, together with the joined folder list,
                  ' identifies a post for the double-post check.
                  Dim strHash As String = siGlobs.objCrypt.DMZHashOfString(objTran.BufferOut)
                  ' Double post detection
                  If Not (strHash = siGlobs.objSession.GetValue("MyPostHash") And Join(DestFolderIDs.ToArray, "") = siGlobs.objSession.GetValue("MyPostFolderIDs")) Then
                    siGlobs.objUtility.DetectBrowser(PostAgent, AgentBrand, AgentVersion, OSBrand, OSVersion, False)
                    For Each MyFolderID As String In DestFolderIDs
                      ' One save per destination folder; FuncError is overwritten by each call, so
                      ' the returned status is that of the last folder saved. NewFileID is read
                      ' after the call as the new file's ID.
                      FuncError = siGlobs.objEngine.fileEngine.FileSaveBuffer(Integer.Parse(MyFolderID), AgentBrand, AgentVersion, "5", "4", Comment, CLng(FileSize), OrigFileName, PostIP, objTran.BufferOut, NewFileID, False, False)
                      ErrorString = siGlobs.objEngine.ErrorDescription
                      ' Set even when the save fails, so the fallback audit entry at the end is
                      ' skipped once any save was tried.
                      Audited = True

                      If FuncError = 40 Then
                        ' The session keeps the values of the latest successful save, and later
                        ' posts are compared against them.
                        siGlobs.objSession.SetValue("MyPostHash", strHash)
                        siGlobs.objSession.SetValue("MyPostFolderIDs", Join(DestFolderIDs.ToArray, ""))
                        siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, FuncName & "Posted Web Form in Folder (FileID=" & NewFileID & " FolderID=" & MyFolderID & " InstID=" & TempInstID & ")")
                        Dim objFold As New SILFolder()
                        objFold.RepopGivenFolder(siGlobs.objWrap, CInt(MyFolderID), -1)
                        ' Only the primary folder supplies the tracking ID, response time, subject
                        ' and message; the other folders are notified with an empty subject and
                        ' message.
                        If MyFolderID = PrimaryFolderID Then
                          TrackingID = NewFileID
                          MyResponseTime = objFold.ResponseTime
                          ' A response type of 0 forces a response time of 0, which Main treats as
                          ' a redirect.
                          If objFold.ResponseType = 0 Then MyResponseTime = 0
                          MyResponsePath = objFold.ResponsePath
                          ' Must come after TrackingID is set, because ProcessMessage puts
                          ' TrackingID into the XML it merges.
                          MySubject = ProcessMessage(siGlobs.objUtility.GetSubstrForLang(objFold.ResponseSubject), MyFileText)
                          MySubject = ConvertNBSP(MySubject)
                          MyMessage = ProcessMessage(siGlobs.objUtility.GetSubstrForLang(objFold.ResponseText), MyFileText)
                          MyMessage = ConvertNBSP(MyMessage)
                          siGlobs.objEngine.folderEngine.FolderSendImmediateNewWebPostNotes(MyFolderID, NewFileID, TempEmail, objTran.BufferOut, siGlobs.objUtility.NonWebFormat(MySubject, True), siGlobs.objUtility.NonWebFormat(MyMessage, True), True)
                        Else
                          siGlobs.objEngine.folderEngine.FolderSendImmediateNewWebPostNotes(MyFolderID, NewFileID, TempEmail, objTran.BufferOut, "", "", False)
                        End If
                        objFold = Nothing
                      End If
                    Next
                  Else
                    ErrorString = "Double Post Rejected"
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncFrag & "Failed, double post detected and rejected")
                    FuncError = 20
                  End If
                End If
              Else
                ErrorString = "Could Not Translate Web Form To XML"
                siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & "Failed, Problem Occurred During Translation")
                FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 20)
              End If
              objTran = Nothing
            Else
              ErrorString = "No valid folders specified"
              siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & "Failed, No valid folders specified")
              FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 20)
            End If
          End If
        Else
          siGlobs.objUser.ActAsAnonymous()
          ErrorString = "Invalid Inst ID: '" & TempInstID & "'"
          siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & "User did not provide InstID value")
          FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 30)
        End If
      Else
        ErrorString = "Not allowing webposts from host " & PostIP
        FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 30)
      End If
    Else
      siGlobs.objUser.ActAsAnonymous()
      ErrorString = "Invalid or blank Inst ID: '" & TempInstID & "'"
      siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & "User did not provide InstID value")
      FuncError = siGlobs.objUtility.WorseOf(CInt(FuncError), 30)
    End If
    ' Only the failure codes are logged here; a status of 40 adds no log line.
    Select Case FuncError
      Case 30
        siGlobs.objDebug.Log(DebugLevels.dlComments, FuncName & "Failed Due to User Error (" & ErrorString & ")")
      Case 20
        siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "Failed Due to Application Error (" & ErrorString & ")")
      Case 10
        siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "Failed and Corrupted Data (" & ErrorString & ")")
    End Select
    If Not Audited Then
      If ErrorString = "" And siGlobs.objUtility.isValidEmail(TempEmail, True) Then ErrorString = "Sent email response to '" & TempEmail & "'."
      ' Written only when no save was attempted. It records action 1016 with the error text and
      ' errcode, or, when there is no error and the email address is valid, a note that a response
      ' was sent.
      siGlobs.objEngine.LogAuditLong(CType(1016, AuditLogActions.File), TempInstID, "Anonymous", PrimaryFolderID, siGlobs.objWrap.GetValue("SELECT FolderPath FROM Folders WHERE ID='" & SqlID(PrimaryFolderID) & "'", ""), "0", "", "", "", PostIP, errcode, "", OrigFileName, "", "", ErrorString, "", "", "", 0, "", "", "", "")
    End If
    Return CInt(FuncError)
  End Function

  ''' <summary>
  ''' Example: the template "Thanks [name]" becomes a stylesheet that reads the name element from
  ''' the X root built below, so the result is "Thanks " followed by the posted name.
  ''' </summary>
  Function ProcessMessage(ByRef MsgSpec As String, ByRef MsgContents As String) As String
    'this function takes a pre-defined text message and sets it up as an XSL string which is merged with the XML representation of the posted form
    'the custom xsl string uses the variables returned in the xml from the post
    Dim strCustomXSL As String
    Dim strCustomXML As String
    Dim strFileText As String
    ' A missing or blank template falls back to message 80000 of the current language.
    If MsgSpec Is Nothing Then
      ' If there is no subject or message send back default value...
      ProcessMessage = siGlobs.objI11N.GetMsg(80000)
    ElseIf Trim(MsgSpec) = "" Then
      ProcessMessage = siGlobs.objI11N.GetMsg(80000)
    Else
      ProcessMessage = MsgSpec
    End If
    'add the values that the custom xslt tags may refer to into the xml
    strCustomXML = "<X>" & MsgContents & "<time>" & Now() & "</time>" & SILUtility.MakeTag("trackingid", CStr(TrackingID)) & SILUtility.MakeTag("instname", siGlobs.objUser.InstName) & SILUtility.MakeTag("orgname", siGlobs.objUser.InstName) & "</X>"

    ' The XML built above carries the institution name under both instname and orgname, so either
    ' tag works in a template.
    strCustomXSL = ConvertSpecToXSL(ProcessMessage)
    'merge the xml and custom xsl to form standard HTML text
    strFileText = siGlobs.objUtility.XMerge2(strCustomXML, strCustomXSL)
    strFileText = siGlobs.objUtility.StripXMLHead(strFileText)
    ProcessMessage = siGlobs.objUtility.ExpandKruftTags(strFileText, True)
  End Function

  Function ConvertSpecToXSL(ByVal MsgSpec As String) As String
    Dim TempXSL As String = String.Empty
    Dim TempTag As String = String.Empty
    Dim InTags As String = False
    Dim MyNum As String = CStr(Len(MsgSpec))
    Dim c As String
    Dim I As Integer
    For I = 1 To CInt(MyNum)
      c = Mid(MsgSpec, I, 1)
      Select Case c
        Case "["
          InTags = True
          TempTag = ""
        Case "]"
          InTags = False
          If LCase(TempTag) = "p" Then
            TempXSL = TempXSL & "###P###"
          Else
            TempXSL = TempXSL & "<xsl:value-of select='/*/" & LCase(TempTag) & "'/>"
          End If
        Case " "
          ' A space directly after "]" becomes &#160;, because a whitespace-only text node between
          ' two xsl:value-of elements is dropped from an XSLT stylesheet. A space in the first or
          ' last position is kept as is.
          If I > 1 And I < MyNum And Not CBool(InTags) Then
            If Mid(MsgSpec, I - 1, 1) = "]" Then
              TempXSL = TempXSL & "&#160;"
            Else
              TempXSL = TempXSL & c
            End If
          Else
            TempXSL = TempXSL & c
          End If
        ' Only carriage returns are converted; a line feed is copied as text, so a CR LF pair
        ' becomes ###BR### followed by the line feed.
        Case vbCr
          TempXSL = TempXSL & "###BR###"
        Case Else
          ' Characters between "[" and "]" collect into the tag name; text after a "[" that is
          ' never closed is not written to the output.
          If InTags Then
            TempTag = TempTag & c
          Else
            TempXSL = TempXSL & c
          End If
      End Select
    Next
    ' The string ends with the closing quote and a version attribute, so the concatenation below
    ' yields the XSLT namespace declaration followed by version='1.0'.
    Dim XSLNamespace As String = "http://www.w3.org/1999/XSL/Transform' version='1.0"
    TempXSL = "<?xml version='1.0' standalone='yes'?>" & vbCrLf & "<xsl:stylesheet xmlns:xsl='" & XSLNamespace & "'>" & vbCrLf & "<xsl:template match='/'>" & TempXSL & "</xsl:template></xsl:stylesheet>"
    Return TempXSL
  End Function

  Function ConvertNBSP(ByRef MyString As String) As String
    ' Convert &nbsp to ascii 32
    Dim MyTemp As String = MyString
    ' Searches a lower-cased copy, so "&NBSP;" matches as well; LCase keeps the length, so the
    ' positions are valid in the original string.
    Dim MyStart As String = InStr(LCase(MyTemp), "&nbsp")
    Do While MyStart > 0
      ' Six characters are replaced, which assumes "&nbsp;" with its semicolon: "a&nbsp;b" gives
      ' "a b". Without the semicolon, the character after "&nbsp" is lost. The match is
      ' case-insensitive.
      MyTemp = Mid(MyTemp, 1, MyStart - 1) & " " & Mid(MyTemp, MyStart + 6)
      MyStart = InStr(LCase(MyTemp), "&nbsp")
    Loop
    ConvertNBSP = MyTemp
  End Function

  ''' <summary>
  ''' Defaults to allow. Permit rows of the institution with PermitID 1 are read in ascending
  ''' priority, and the first row whose host matches the IP or its reverse-resolved name decides:
  ''' rule 2 allows and sets AddFolders, rule 1 allows, rule 0 denies.
  ''' </summary>
  Private Function isAllowedIP(ByRef MyIP As String) As Boolean
    isAllowedIP = True

    Dim MySQL As String
    Dim objRSp As ADORecordset = Nothing
    Dim MyRule As Object
    ' A failed reverse lookup leaves an empty name, which limits the check to IP matching.
    Dim MyHost As String = siGlobs.objSNIUtil.ReverseIPLookup(MyIP)
    If MyHost Is Nothing Then
      MyHost = String.Empty
    End If

    MySQL = "SELECT * FROM hostpermits WHERE InstID='" & SqlID(TempInstID) & "' AND PermitID='1' ORDER BY PRIORITY ASC"
    siGlobs.objWrap.DoReadQuery(MySQL, objRSp, False, True)
    If Not objRSp.EOF Then ' Use rules in specific institution
      While Not objRSp.EOF
        If siGlobs.objUtility.isIPincluded(MyIP, Trim(objRSp.Item("Host").Value)) Or (MyHost <> "" And siGlobs.objUtility.isHostnameIncluded(MyHost, Trim(objRSp.Item("Host").Value))) Then
          MyRule = objRSp.Item("Rule").Value
          ' A matching row with any other rule value is passed over, and the scan continues with
          ' the next priority.
          If MyRule = 2 Then
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "isAllowedIP: Found Allow (add folders) rule for host " & MyHost & " (" & MyIP & "), ALLOWWITHFOLDERS")
            AddFolders = True
            Exit While
          ElseIf MyRule = 1 Then
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "isAllowedIP: Found Allow rule for host " & MyHost & " (" & MyIP & "), ALLOW")
            Exit While
          ElseIf MyRule = 0 Then
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "isAllowedIP: Found Deny rule for host " & MyHost & " (" & MyIP & "), DENY")
            isAllowedIP = False
            Exit While
          End If
        End If
        objRSp.MoveNext()
      End While
      ' The recordset is cleaned up in both branches; the following log line is written after the
      ' loop ends, whether or not a rule matched.
      objRSp.CleanUp()
      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "isAllowedIP: Found no rules applying to host " & MyHost & " (" & MyIP & "), default is ALLOW")
    Else 'no INST specific permits
      objRSp.CleanUp()
      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "isAllowedIP: Found no rules for InstID " & TempInstID & ", default is ALLOW")
    End If
  End Function

  ''' <summary>
  ''' Entry point that receives the page's request, response, session and application objects; the
  ''' globals are initialized before ProcessPost, since every step uses siGlobs.
  ''' </summary>
  Public Sub Main(ByRef parmRequest As System.Web.HttpRequest, ByRef parmResponse As System.Web.HttpResponse, ByRef parmSession As System.Web.SessionState.HttpSessionState, ByRef parmApplicationState As System.Web.HttpApplicationState)
    siGlobs = New SILGlobals
    siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
    siGlobs.InitVariables(True)
    FuncError = ProcessPost()
    Select Case FuncError
      Case 40
        'build the XML "worksheet"
        MySQL = "SELECT ResponsePath FROM Folders WHERE ID='" & SqlID(PrimaryFolderID) & "';"
        ' The primary folder's response path is used first, falling back to the institution's
        ' FormResponsePath when it is blank; both go through GetSubstrForLang.
        MyPath = siGlobs.objUtility.GetSubstrForLang(siGlobs.objWrap.GetValue(MySQL, ""))
        If Trim(MyPath) = "" Or MyPath Is Nothing Then ' Blank response path
          MySQL = "SELECT FormResponsePath FROM Institutions WHERE ID='" & siGlobs.objUser.InstID & "';"
          MyPath = siGlobs.objUtility.GetSubstrForLang(siGlobs.objWrap.GetValue(MySQL, ""))
        End If
        ' A response time of "0", which is also set when the folder's ResponseType is 0, sends a
        ' redirect to MyPath and ends the response instead of rendering the worksheet.
        If MyResponseTime = "0" Then 'RESPONSE TIME SPECIAL CASE:0=REDIRECT
          siGlobs.MyResponse.Redirect(MyPath)
          siGlobs.MyResponse.End()
        End If
        MyXML = MyXML & SILUtility.MakeTag("ResponsePath", MyPath)
        ' A message containing "/>" holds markup, so a placeholder goes into the worksheet and the
        ' message is put into the HTML after XMerge, without passing through MakeTag and the
        ' stylesheet.
        If InStr(MyMessage, "/>") > 0 Then
          MyXML = MyXML & SILUtility.MakeTag("Message", "###MyMessage###")
        Else
          MyXML = MyXML & SILUtility.MakeTag("Message", MyMessage)
        End If
        MyXML = MyXML & SILUtility.MakeTag("ResponseTime", MyResponseTime)
        MyXML = MyXML & SILUtility.MakeTag("TrackingID", CStr(TrackingID))
        MyXML = MyXML & SILUtility.MakeTag("FolderID", PrimaryFolderID)
        ' The worksheet carries the banner path, or "0" when the folder has none.
        If siGlobs.objEngine.folderEngine.FolderBannerExists(CInt(PrimaryFolderID)) Then
          MyXML = MyXML & SILUtility.MakeTag("FolderBanner", siGlobs.objEngine.folderEngine.FolderBannerPath(CInt(PrimaryFolderID)))
        Else
          MyXML = MyXML & SILUtility.MakeTag("FolderBanner", "0")
        End If
        MyXML = MyXML & SILUtility.MakeTag("InstStylesheet", siGlobs.objUser.InstStylesheetFile)
        MyXML = MyXML & siGlobs.objUser.XMLIdentity("")
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webpost25.xsl")
        If InStr(MyMessage, "/>") > 0 Then
          MyHTML = Replace(MyHTML, "###MyMessage###", MyMessage)
        End If
      ' Each failure code gets its own message prefix and is rendered with the shared error
      ' stylesheet; a status outside 40, 30, 20 and 10 leaves MyHTML empty.
      Case 30
        MyMessage = "A user error occurred while accepting this file: " & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")
      Case 20
        MyMessage = "An internal error occurred while accepting this file: " & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")
      Case 10
        MyMessage = "A severe internal error occurred while accepting this file: " & ErrorString
        MyXML = siGlobs.objUser.XMLIdentity("") & SILUtility.MakeTag("Message", MyMessage)
        MyXML = SILUtility.MakeTag("Worksheet", MyXML)
        MyHTML = siGlobs.objUtility.XMerge(MyXML, "webposterror25.xsl")
    End Select
    ' The globals are cleaned up before the page text is written.
    siGlobs.CleanupVariables()
    siGlobs.MyResponse.Write(MyHTML)
  End Sub
End Class
