' Runs one client transaction and turns its outcome into the text sent back to the client.
' LicensedFeature picks the licence feature the caller must hold. ProcessXMLRequest checks that
' feature and may refuse the deprecated Sync agent, then branches on the lower-cased transaction
' name in siGlobs.Transaction. Each branch reads the siGlobs Arg and Opt fields, turns login names
' and paths into usernames and IDs, checks permissions, and calls an engine; it leaves a payload
' string in Text or sets Me.ErrorCode and Me.ErrorDescription. Download branches instead set
' result and fill objDoc. After the branch, a missing error is taken from the engine and then from
' the user object, and the reply is built either as a siLockResponse envelope or as objDoc's XML.
Option Explicit On

Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.Dto
Imports ValvoVex.DMZ.Application.Contracts.Users
Imports ValvoVex.DMZ.Core

Partial Public Class SILMachine

  ''' <summary>The licence feature the client's transactions need (machine.aspx and machine2.aspx).</summary>
  Friend Shared Function LicensedFeature(siGlobs As SILGlobals) As Integer
    ' The feature number is chosen by the caller, not by the transaction, so every transaction
    ' from the same agent is checked against the same feature.
    Dim featureToCheck As Integer
    ' The brand test comes first, so a listed agent brand gets feature 1 even when it arrives over
    ' the WebApi interface. Only an unlisted brand on WebApi gets 11, and every other unlisted
    ' client gets 2.
    If ListUtility.InList(siGlobs.LicAgentBrand, "ValvoVex DMZ FTP", "ValvoVex DMZ SSH FTP", "ValvoVex DMZ SSH", "ValvoVex Central", "ValvoVex Automation", "MIDMZCheck", "ValvoVex EZ", "ValvoVex Wizard Win", "ValvoVex Wizard Java", "ValvoVex Xfer Win", "ValvoVex Xfer Java", "Outlook Plug-in", "ValvoVex ISAPI", "ValvoVex Sync", "Priveren Gateway") Then
      featureToCheck = 1
    ElseIf siGlobs.InterfaceType() = SILSessionStub.DMZ_Interfaces.WebApi Then
      featureToCheck = 11
    Else
      featureToCheck = 2
    End If
    Return featureToCheck
  End Function

  ''' <summary>
  ''' Returns the full reply text. When result is True the reply is objDoc's OuterXml; otherwise it
  ''' is an XML envelope holding ErrorCode, ErrorDescription and Text. The error-fallback steps at
  ''' the end only act while Me.ErrorCode is 0, so a nonzero code already on this object before the
  ''' call takes priority over engine and user errors.
  ''' </summary>
  Public Function ProcessXMLRequest() As String
    ' Starts at 0 and gathers access-right bits in the two folder-access-add branches. Only one
    ' branch runs per call, so those branches always begin from an empty set.
    Dim dacc As Integer
    Dim ListCount As Integer
    Dim iPathCount As Integer 'ONLY for folderlistrecursive - "holds amount AVAILABLE in parsed xml list"
    ' Payload for the envelope. Many failure paths assign the Boolean False here; implicit
    ' conversion stores that as the string "False", which is what the client then receives inside
    ' Payload.
    Dim Text As String = ""
    ' Becomes True only in the download branches, after objDoc has been replaced by a download
    ' document. This switches the reply from the envelope to objDoc.OuterXml.
    Dim result As Boolean
    Dim flg_Parsed As Boolean
    Dim sFolderID As String = Nothing
    Dim TXList As String = Nothing
    Dim sPathHash As String = Nothing
    Dim objFolder As SILFolder = Nothing
    result = False
    Dim objG As SILGuestPackageInfo
    Dim ErrText As String = Nothing
    Dim featureToCheck As Integer
    ' Starts as a small document so that objDoc is never null. It is only returned when result is
    ' True, and every branch that sets result first assigns objDoc.
    Dim objDoc As System.Xml.XmlDocument = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(SILUtility.MakeTag("Nothing"))
    ' The licence feature is computed before any branch runs, because a failed licence check stops
    ' every transaction, including the unknown ones.
    featureToCheck = LicensedFeature(siGlobs)
    Dim ckey As String
    Dim sUsername As String
    Dim sGroupID As String
    Dim bMsgActionAllowed As Boolean

    ' CheckFeature
    If Not siGlobs.objUtility.FeatureIsValid(featureToCheck, ErrText) Then
      ' ErrText is filled by FeatureIsValid and passed into message 60004, so the client sees the
      ' reason the licence check gave. No branch runs, and Text stays empty.
      ErrorCode = 3400
      ErrorDescription = siGlobs.objI11N.GetMsg(60004, ErrText)

    ' If the deprecated Sync client agent, detect that here and deny it
    ElseIf siGlobs.LicAgentBrand = "ValvoVex Sync" AndAlso SILUtility.StrToBool(RegUtility.GetSILRegValueDef("DisallowSyncClient", "0")) Then
      ' Refused only when the brand matches the Sync agent exactly and the DisallowSyncClient
      ' registry value reads as true through StrToBool. When the value is missing, the default "0"
      ' keeps the agent allowed.
      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ProcessXMLRequest: Sync client agent denied by DisallowSyncClient setting")
      Me.ErrorCode = 2977
      Me.ErrorDescription = String.Format("{0} is not supported.", "ValvoVex Sync")

    Else
      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ProcessXMLRequest - " & siGlobs.Transaction)
      ' Lower-casing makes transaction names case-insensitive. Every Case label below is written
      ' in lower case, so a new label must be lower case too or it can never match.
      ckey = LCase(siGlobs.Transaction)

      Select Case ckey
        Case "blowup" ' (to test fail-safe)
          ' Throws straight out of the method. No envelope is built, and the exception reaches the
          ' caller unhandled by this code.
          Throw New Exception("Fake error thrown by blowup transaction")

        Case "bundledownload"
          ' Passed to ParseXMLList along with ListCount; the count the parser returns is what
          ' BundleDownloadMachine uses to decide how many IDs to read.
          Dim ListIDs(0) As String

          flg_Parsed = False
          ' An empty Arg01 skips parsing and the download entirely. The branch then sets no error,
          ' so the client gets an envelope with an empty payload unless the engine or user object
          ' has an error pending.
          If (siGlobs.Arg01 <> "") Then
            If (Me.ParseXMLList(siGlobs.Arg01, ListIDs, ListCount)) Then
              flg_Parsed = True
            Else
              ' Second attempt for a list that arrived XHTML-escaped: it is unescaped and parsed
              ' again. Only when both attempts fail is error 200 with message 60005 reported.
              TXList = SILUtility.XHTMLUnClean(siGlobs.Arg01)
              If (Me.ParseXMLList(TXList, ListIDs, ListCount)) Then
                flg_Parsed = True
              Else
                Me.ErrorCode = 200
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(60005)
              End If
            End If
            'actually do the work...
            If (flg_Parsed) Then
              ' The bundle document replaces objDoc. result is set only when the engine reports no
              ' error. On failure the envelope is built instead, carrying the engine error copied
              ' in at the end, and the bundle document is dropped.
              objDoc = BundleDownloadMachine(ListIDs, ListCount, siGlobs.Arg02) 'Arg02=ZipFileName
              If siGlobs.objEngine.ErrorCode = 0 Then
                result = True
              End If
            End If
          End If

          siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "END BUNDLEDOWNLOAD CASE")

        Case "fileaddcomment"
          ' The third argument True is passed as a fixed value; the engine's returned string is
          ' the payload as it stands.
          Text = siGlobs.objEngine.fileEngine.FileAddComment(siGlobs.Arg01, siGlobs.Arg02, True)

        Case "filecopy"
          ' Arg02 holds a folder ID and a path hash together; the split fills sFolderID and
          ' sPathHash. A folder ID that is not an integer, such as "abc", is reported as 2850 with
          ' message 60008 naming it, and no copy is attempted.
          SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, sFolderID, sPathHash)
          If Integer.TryParse(sFolderID, Nothing) Then
            ' TryParse above discards its result, so Integer.Parse converts the same text a second
            ' time; it cannot fail here because TryParse has already accepted it.
            Text = siGlobs.objEngine.fileEngine.FileCopy(siGlobs.Arg01, Integer.Parse(sFolderID), sPathHash, siGlobs.Arg03, siGlobs.Arg04, True, False, "")
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, sFolderID)
            Text = False
          End If

        Case "filedelete"
          sFolderID = siGlobs.Arg02
          ' sFolderID is both the input and an output of the split, so after this call it holds
          ' only the folder-ID part of Arg02.
          SILUtility.SplitFolderIDAndPathHash(sFolderID, sFolderID, sPathHash)
          ' An empty folder ID selects the FileDelete overload that takes only the file argument;
          ' otherwise the folder and path hash narrow the delete.
          If sFolderID <> String.Empty Then
            Text = siGlobs.objEngine.fileEngine.FileDelete(siGlobs.Arg01, sFolderID, sPathHash, True, False)
          Else
            Text = siGlobs.objEngine.fileEngine.FileDelete(siGlobs.Arg01, True, False)
          End If

        Case "folderfilelistdelete"
          Dim FileList As ArrayList
          Dim FolderIDList As ArrayList
          ' Both lists come from comma-separated text. The engine takes the folder list first and
          ' the file list second, the reverse of the argument order here.
          FileList = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",")
          FolderIDList = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",")
          Text = siGlobs.objEngine.folderEngine.FolderFileListDelete(FolderIDList, FileList)

        Case "filedownload"
          ' CInt throws on an Arg02 that is not numeric. The value 31 goes to FileDownloadMachine,
          ' and result is set without checking the engine's error code.
          If CInt(siGlobs.Arg02) = 31 Then 'special case for iSend
            objDoc = FileDownloadMachine(siGlobs.Arg01, siGlobs.Arg02)
            result = True
          Else
            ' The array has two slots, but a count of 1 is passed, so only the first slot, holding
            ' Arg01, is meant as a file ID.
            Dim listIDs(1) As String
            listIDs(0) = siGlobs.Arg01
            objDoc = BundleDownloadMachine(listIDs, 1, siGlobs.Arg02)
            ' Exit Select leaves result False, so the envelope is sent with the engine error that
            ' the end of the method copies into Me.ErrorCode.
            If siGlobs.objEngine.ErrorCode <> 0 Then
              Exit Select
            End If
            result = True
          End If

        Case "filegetdetails"
          Text = FileGetDetailsMachine(siGlobs.Arg01)

        Case "filelocalpath"
          ' Arg01 to Arg03 pass straight through; the fourth argument is always Nothing from this
          ' branch.
          Text = siGlobs.objEngine.fileUploadDownloadEngine.FileLocalPath(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, Nothing)

        Case "filemove"
          SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, sFolderID, sPathHash)
          If Integer.TryParse(sFolderID, Nothing) Then
            ' Same folder-ID check as filecopy: a non-integer folder ID gives 2850 with message
            ' 60008 and payload "False" before FileMove is called.
            Text = siGlobs.objEngine.fileEngine.FileMove(siGlobs.Arg01, Integer.Parse(sFolderID), sPathHash, siGlobs.Arg03, siGlobs.Arg04)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, sFolderID)
            Text = False
          End If

        Case "filepathtoid"
          ' siGlobs.Arg01=input filepath
          Text = siGlobs.objEngine.fileEngine.FilePathToID(siGlobs.Arg01)

        Case "filepathtodetails"
          ' siGlobs.Arg01=input filepath
          Dim ret As String = siGlobs.objEngine.fileEngine.FilePathToID(siGlobs.Arg01)

          If ret <> "" Then
            Text = FileGetDetailsMachine(ret)
          Else
            Text = ""
          End If

        Case "filerename"
          SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg02, sFolderID, sPathHash)

          ' The folder ID is passed on as a string from the split, together with the path hash and
          ' the new name in Arg03; -1 and Nothing are fixed arguments.
          Text = siGlobs.objEngine.fileEngine.FileRename(siGlobs.Arg01, sFolderID, sPathHash, siGlobs.Arg03, -1, Nothing)

        Case "fileupload"
          ' Uploads are not served by this method. The branch always returns error 100 with
          ' message 60006 and an empty payload.
          Text = ""
          ErrorCode = 100
          ErrorDescription = siGlobs.objI11N.GetMsg(60006)

        Case "folderaccessaddgroup"
          ' Each right letter in Arg03 adds one bit number to dacc through BitsAdd. Letters are
          ' tested on their own, so order and repeats do not matter. For example "RW" passes bit
          ' numbers 20 and 21. InStr compares case-sensitively by default, so lower-case letters
          ' add nothing, and letters outside the seven listed are ignored.
          If InStr(siGlobs.Arg03, "A") > 0 Then dacc = SILUtility.BitsAdd(dacc, 25)
          If InStr(siGlobs.Arg03, "E") > 0 Then dacc = SILUtility.BitsAdd(dacc, 2)
          If InStr(siGlobs.Arg03, "D") > 0 Then dacc = SILUtility.BitsAdd(dacc, 23)
          If InStr(siGlobs.Arg03, "L") > 0 Then dacc = SILUtility.BitsAdd(dacc, 22)
          If InStr(siGlobs.Arg03, "N") > 0 Then dacc = SILUtility.BitsAdd(dacc, 0)
          If InStr(siGlobs.Arg03, "R") > 0 Then dacc = SILUtility.BitsAdd(dacc, 20)
          If InStr(siGlobs.Arg03, "W") > 0 Then dacc = SILUtility.BitsAdd(dacc, 21)

          ' The folder is resolved before the group, so a bad path is reported with 60008 even
          ' when the group name is also wrong.
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") ' prime the cache
          If Not objFolder Is Nothing Then
            ' sFolderID is reused here to hold the group ID. A value of 0 or below means the group
            ' was not found and gives 2850 with message 60020 naming Arg02.
            sFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg02)
            If CLng(sFolderID) > 0 Then
              ' The folder is identified by its ID text and path hash, taken from the resolved
              ' object rather than from client input.
              Text = siGlobs.objEngine.folderEngine.FolderUserGroupAdd(objFolder.ID.ToString, objFolder.PathHash, sFolderID, dacc, True, False, Nothing, 0)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg02)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderaccessadduser"
          Dim targUsername As String

          ' The same letter-to-bit mapping as folderaccessaddgroup; the two lists must be changed
          ' together to keep group and user rights consistent.
          If InStr(siGlobs.Arg03, "A") > 0 Then dacc = SILUtility.BitsAdd(dacc, 25)
          If InStr(siGlobs.Arg03, "E") > 0 Then dacc = SILUtility.BitsAdd(dacc, 2)
          If InStr(siGlobs.Arg03, "D") > 0 Then dacc = SILUtility.BitsAdd(dacc, 23)
          If InStr(siGlobs.Arg03, "L") > 0 Then dacc = SILUtility.BitsAdd(dacc, 22)
          If InStr(siGlobs.Arg03, "N") > 0 Then dacc = SILUtility.BitsAdd(dacc, 0)
          If InStr(siGlobs.Arg03, "R") > 0 Then dacc = SILUtility.BitsAdd(dacc, 20)
          If InStr(siGlobs.Arg03, "W") > 0 Then dacc = SILUtility.BitsAdd(dacc, 21)

          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") ' prime the cache
          If Not objFolder Is Nothing Then
            ' The client sends a login name, and the engine needs the internal username. An empty
            ' result means no such user and gives message 60001.
            targUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)
            If targUsername <> String.Empty Then
              ' Arg04 is passed through with the rights value. The other flags and the trailing
              ' Nothing, Nothing and 0 are fixed for this transaction.
              Text = siGlobs.objEngine.folderEngine.FolderUserAdd(objFolder.ID.ToString, objFolder.PathHash, targUsername, dacc, siGlobs.Arg04, False, True, False, False, Nothing, Nothing, 0)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderaccessdeletegroup"
          ' Same resolution order as the add-group branch, but no rights are parsed because the
          ' entry is removed.
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") ' prime the cache
          If Not objFolder Is Nothing Then
            sFolderID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg02)
            If CLng(sFolderID) > 0 Then
              ' The final "group" tells FolderUserDelete that the ID is a group; the user-delete
              ' branch passes "user" with a username instead.
              Text = siGlobs.objEngine.folderEngine.FolderUserDelete(objFolder.ID.ToString, objFolder.PathHash, sFolderID, "group")
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg02)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderaccessdeleteuser"
          ' Resolves the folder, then the user's login name, and removes that user's entry from
          ' the folder.
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            Dim targUsername As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)
            If targUsername <> String.Empty Then
              Text = siGlobs.objEngine.folderEngine.FolderUserDelete(objFolder.ID.ToString, objFolder.PathHash, targUsername, "user")
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderaddbypath"
          ' Any value other than "0", "1" or "2", including an empty string, becomes "2". For
          ' example "5" becomes "2", so the CInt below never sees bad text.
          If Not ListUtility.InList(siGlobs.Arg02, "2", "1", "0") Then
            siGlobs.Arg02 = "2"
          End If

          ' The path in Arg01 is created with the normalized mode. The two True/False flags at the
          ' end are the values that separate this branch from mailboxaddbypath.
          Text = siGlobs.objEngine.folderEngine.FolderAddByPath(siGlobs.Arg01, False, CInt(siGlobs.Arg02), Nothing, Nothing, True, False)

        Case "folderadd"
          ' The owner login name is resolved only when one is given. The lookup result replaces it
          ' even when empty, so an unknown owner reaches FolderAdd as an empty string.
          Dim targOwnerUsername As String = siGlobs.Arg05
          If targOwnerUsername <> "" Then
            targOwnerUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(targOwnerUsername)
          End If
          ' The same normalization to "2" as folderaddbypath, applied here to Arg08.
          If Not ListUtility.InList(siGlobs.Arg08, "2", "1", "0") Then
            siGlobs.Arg08 = "2"
          End If
          ' Only folder types "4" and "19" are accepted. Any other type gets error 2020, message
          ' 60011 naming Arg01, and payload "0" rather than "False".
          If ListUtility.InList(siGlobs.Arg03, "4", "19") Then
            ' Arg07 holds the parent's ID and path hash. SILFolder.FromID builds the parent object
            ' that FolderAdd receives.
            SILUtility.SplitFolderIDAndPathHash(siGlobs.Arg07, sFolderID, sPathHash)

            Text = siGlobs.objEngine.folderEngine.FolderAdd(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, targOwnerUsername, _
                                                            siGlobs.Arg06, True, SILFolder.FromID(siGlobs, sFolderID, sPathHash, -1), True, False, False, siGlobs.Arg08, False)
          Else
            ' Not a distribution folder
            ErrorCode = 2020
            ErrorDescription = siGlobs.objI11N.GetMsg(60011, siGlobs.Arg01)
            Text = "0"
          End If

        Case "folderaddvirtualbypath"
          ' The target folder is looked up before Arg03 is normalized; a missing target gives 2850
          ' with message 60008 naming Arg02.
          Dim targetFolder As SILFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg02, False, "")

          If Not ListUtility.InList(siGlobs.Arg03, "2", "1", "0") Then
            siGlobs.Arg03 = "2"
          End If
          If Not targetFolder Is Nothing Then
            ' Arg01 is the new virtual folder's path and targetFolder.ID the folder it points to;
            ' Arg03 has already been forced into "0" to "2".
            Text = siGlobs.objEngine.folderEngine.FolderAddVirtualByPath(siGlobs.Arg01, targetFolder.ID, CInt(siGlobs.Arg03))
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg02)
            Text = False
          End If

        Case "folderaddas2root"
          ' Takes no client arguments; the engine's return value is the payload.
          Text = siGlobs.objEngine.folderEngine.FolderCheckAddRootAS2Folder()

        Case "folderchangemainsettings"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
          If Not objFolder Is Nothing Then
            ' The arguments are not in numeric order: after Arg04 come Arg07, Arg08 and Arg10,
            ' then Arg05. Arg06 and Arg09 are not used. Any change to the client's argument layout
            ' must keep this mapping.
            Text = siGlobs.objEngine.folderEngine.FolderChangeMaintenanceSettings( _
              objFolder.ID, objFolder.PathHash, _
              siGlobs.Arg02, _
              siGlobs.Arg03, _
              siGlobs.Arg04, _
              siGlobs.Arg07, _
              siGlobs.Arg08, _
              siGlobs.Arg10, _
              siGlobs.Arg05, _
              True, _
              0 _
            )
          Else
            ErrorCode = 2020
            ErrorDescription = siGlobs.objI11N.GetMsg(60007)
            Text = False
          End If

        Case "folderchangenotesettings"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
          If Not objFolder Is Nothing Then
            ' Arg02 to Arg05 and Arg07 to Arg10 are passed in order; Arg06 is skipped.
            Text = siGlobs.objEngine.folderEngine.FolderChangeNoteSettings(objFolder.ID, objFolder.PathHash, _
                                                                           siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg07, siGlobs.Arg08, siGlobs.Arg09, siGlobs.Arg10, True, 0)
          Else
            ErrorCode = 2020
            ErrorDescription = siGlobs.objI11N.GetMsg(60007)
            Text = False
          End If

        Case "folderchangesetting"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            ' Arg02 is the setting name and Arg03 its value; the folder is addressed by its
            ' resolved ID text and path hash.
            Text = siGlobs.objEngine.folderEngine.FolderChangeSetting(objFolder.ID.ToString, objFolder.PathHash, siGlobs.Arg02, siGlobs.Arg03)
          Else
            ErrorCode = 2020
            ErrorDescription = siGlobs.objI11N.GetMsg(60007)
            Text = False
          End If

        Case "folderdelete"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            ' Only distribution, web-post or virtual folders may be deleted here; any other type
            ' gets 2020 with message 60009. Or evaluates all three checks, not just until the
            ' first True.
            If objFolder.IsDistrib() Or objFolder.IsWebpost() Or objFolder.IsVirtual() Then
              Text = siGlobs.objEngine.folderEngine.FolderDelete(objFolder.ID, objFolder.PathHash, True, Nothing, Nothing, True)
            Else
              Me.ErrorCode = 2020
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60009)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderfindfiles"
          ' Arg01 to Arg06 pass through unchanged; the engine does all the parsing of the search
          ' terms.
          Text = siGlobs.objEngine.folderEngine.FolderFindFiles(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06)

        Case "folderfindfilesinwildcardpath"
          ' Same as folderfindfiles with an extra empty seventh argument.
          Text = siGlobs.objEngine.folderEngine.FolderFindFilesInWildcardPath(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06, "")

        Case "foldergetdetails"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            ' The details come from the resolved folder object, so the engine does not resolve the
            ' path a second time.
            Text = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(objFolder)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "foldergethome"
          ' Requires a Permission level of at least 30; lower levels get 2020 with message 60014.
          ' Inside, the login name and then the home-folder ID must both resolve, failing with
          ' 60001 and 60013 in turn.
          If siGlobs.objUser.Permission >= 30 Then
            Dim targUsername As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
            If targUsername <> "" Then
              sFolderID = siGlobs.objEngine.userEngine.UserGetHomeFolderID(targUsername)
              If sFolderID <> "" Then
                ' CInt turns the home-folder ID string into the integer overload of
                ' FolderGetDetailsXml.
                Text = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(CInt(sFolderID))
              Else
                Me.ErrorCode = 2850
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(60013, siGlobs.Arg01)
                Text = False
              End If
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
              Text = False
            End If
          Else
            Me.ErrorCode = 2020
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60014)
            Text = False
          End If

        Case "foldergettarget"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
          If Not objFolder Is Nothing Then
            ' Only virtual folders have a target. A non-virtual folder gets 60043, and a caller
            ' without the "xsettings" right on the folder gets 60042.
            If objFolder.IsVirtual() Then
              If siGlobs.objUser.MayXF(objFolder, "xsettings") Then
                ' The details returned are those of the linked folder, LinkID, not of the virtual
                ' folder named in Arg01.
                Text = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(objFolder.LinkID) 'redirect "to" is...
              Else
                Me.ErrorCode = 2850
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(60042)
                Text = False
              End If
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60043)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "foldergetsetting"
          ' FolderPathToID returns the ID as text. A value of 0 or below means the path was not
          ' found (60008). A positive ID under 100000 is refused with 2020 and message 60010. For
          ' example "42" is refused and "100005" is read.
          sFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
          If CLng(sFolderID) > 0 Then
            If CLng(sFolderID) >= 100000 Then
              Text = siGlobs.objEngine.folderEngine.FolderGetSetting(sFolderID, siGlobs.Arg02)
            Else
              Me.ErrorCode = 2020
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60010)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlist"
          'Arg01=ParentFolder
          'Arg02=FoldersToLoadFrom
          'Arg03=FilterFolderContents
          'Arg04=SortKey
          Text = siGlobs.objEngine.folderEngine.FolderListSummaryXml(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, "all", siGlobs.Arg05, True, True)

        Case "folderlistwritable" ' Folders current user can write to
          ' Arg01 to Arg04 pass through; the engine decides which folders count as writable.
          Text = siGlobs.objEngine.folderEngine.FolderListUploadAllowedQuickXML(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04)

        Case "folderlistrecursive"

          ' sPaths and iPathCount are filled only through ParseXMLList. FolderListRecursive receives
          ' them only after a successful parse.
          Dim sPaths() As String = Nothing 'ONLY for folderlistrecursive - "holds parsed xml list"

          ' Reset so a parse failure leaves the flag False and FolderListRecursive is not called.
          flg_Parsed = False

          If (siGlobs.Arg01 <> "") Then
            If (Me.ParseXMLList(siGlobs.Arg01, sPaths, iPathCount)) Then
              flg_Parsed = True
            Else
              TXList = SILUtility.XHTMLUnClean(siGlobs.Arg01)
              If (Me.ParseXMLList(TXList, sPaths, iPathCount)) Then
                flg_Parsed = True
              Else
                Me.ErrorCode = 200
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(60005)
              End If
            End If
          End If

          If (flg_Parsed) Then 'actually do work if encoded data (either way) was sent into function
            ' Reached only after a successful parse. An empty Arg01 sets no error and leaves an
            ' empty payload, while two failed parses have already set error 200.
            Text = siGlobs.objEngine.folderEngine.FolderListRecursive(sPaths, iPathCount, siGlobs.Arg02, siGlobs.Arg03)
          End If

        Case "folderlistshort"
          Text = siGlobs.objEngine.folderEngine.FolderListSummaryXml(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, "all", siGlobs.Arg05, False, True)

        Case "folderlistsubfolders"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            ' Lists only the direct subfolders of the resolved folder, using the "all" filter.
            Text = siGlobs.objEngine.folderEngine.SubFolderListSummaryXml(objFolder, "all", False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlistaccess"
          sFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
          If CLng(sFolderID) > 0 Then
            If CLng(sFolderID) >= 100000 Then
              ' The payload is the user list followed directly by the group list, with no wrapping
              ' element around either.
              Text = siGlobs.objEngine.folderEngine.FolderUserList(CInt(sFolderID)) & _
                     siGlobs.objEngine.folderEngine.FolderGroupList(CInt(sFolderID), "", "", "", "")
            Else
              Me.ErrorCode = 2020
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60010)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderaccessforuser"
          sFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
          ' Folder permissions are built, when needed, before the relationship is looked up.
          ' sFolderID is not checked here, so an unknown path goes to FolderGetRelationship as
          ' whatever FolderPathToID returned.
          siGlobs.objEngine.folderEngine.FolderBuildFolderPermsIfNeeded()
          Text = SILUtility.MakeTag("FolderRelationship", siGlobs.objEngine.folderEngine.FolderUserNiceXMLRelationship(siGlobs.objEngine.folderEngine.FolderGetRelationship(sFolderID)))

        Case "folderlistallfortype"
          Text = siGlobs.objEngine.folderEngine.FolderListAllForType(siGlobs.Arg01)

        Case "folderlistalluploadedsince"
          ' Arg01: a time or date stamp string
          If IsDate(siGlobs.Arg01) Then
            ' The current server time is formatted and sent in DMZStamp ahead of the file list. It
            ' is taken before the query runs.
            Text = "<DMZStamp>" & siGlobs.objUtility.MakeStandardTimeDate(Now) & "</DMZStamp>" & siGlobs.objEngine.fileEngine.FileListNewSince(siGlobs.Arg01)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = "Invalid date stamp"
            Text = False
          End If

        Case "folderlistfilesany"
          ' The leading False is fixed for this transaction; Arg01 to Arg04 follow unchanged.
          Text = siGlobs.objEngine.folderEngine.FolderListFilesAny(False, siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04)

        Case "folderlistfilesin"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") 'prime the cache
          If Not objFolder Is Nothing Then
            ' The second argument False lists all files. The new-files branches below pass True
            ' with an empty filter.
            Text = siGlobs.objEngine.folderEngine.FolderListFilesInXml(objFolder, False, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlistfilesinshort"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") 'prime the cache
          If Not objFolder Is Nothing Then
            ' Arg02 is not used in the short listing; only Arg03 and Arg04 are passed.
            Text = siGlobs.objEngine.folderEngine.FolderListFilesInShort(objFolder, siGlobs.Arg03, siGlobs.Arg04)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlistnewfilesin"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") 'prime the cache
          If Not objFolder Is Nothing Then
            ' The same listing with the new-only flag set and the filter forced to empty. Arg03
            ' and Arg04 still apply.
            Text = siGlobs.objEngine.folderEngine.FolderListFilesInXml(objFolder, True, "", siGlobs.Arg03, siGlobs.Arg04)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlistfreshfilesin"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "") 'prime the cache
          If Not objFolder Is Nothing Then
            ' The same new-only listing with every optional argument empty, so only the folder
            ' path matters.
            Text = siGlobs.objEngine.folderEngine.FolderListFilesInXml(objFolder, True, "", "", "")
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderlistnewuploads"
          ' Arg01 to Arg04 pass through with a fixed empty string and 0.
          Text = siGlobs.objEngine.folderEngine.FolderListNewUploads(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, "", 0)

        Case "folderlistnewwebposts"
          ' Arg01 to Arg04 pass through; there are no extra fixed arguments.
          Text = siGlobs.objEngine.folderEngine.FolderListNewWebPosts(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04)

        Case "folderfilelist" ' Names, sizes and dates
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
          If Not objFolder Is Nothing Then
            ' The folder ID is passed alongside the folder object. Arg02 and Arg03 are the listing
            ' options, and "all" with two Nothings is fixed.
            Text = siGlobs.objEngine.folderEngine.FolderFileList(objFolder.ID, objFolder, siGlobs.Arg02, siGlobs.Arg03, "all", Nothing, Nothing)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderpathtoid"
          ' Arg02 "0": a relative path, "1": a full path.

          Dim bIsFullPath As Boolean = False
          ' Only the exact value "1" selects a full path; anything else, including empty, is
          ' treated as relative.
          If siGlobs.Arg02 = "1" Then
            bIsFullPath = True
          End If

          Text = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, bIsFullPath)

        Case "folderpathtodetails", "folderviewsettings"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")
          If Not objFolder Is Nothing Then
            ' Unlike foldergetdetails, a path that does not resolve gives an empty payload with no
            ' error code.
            Text = siGlobs.objEngine.folderEngine.FolderGetDetailsXml(objFolder)
          Else
            Text = String.Empty
          End If

        Case "folderrelativepathtoid"
          Dim id As String = String.Empty
          Dim pathHash As String = String.Empty

          ' id and pathHash are filled by the call. Only id becomes the payload, and pathHash is
          ' discarded.
          siGlobs.objEngine.folderEngine.FolderRelativePathToID(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, id, pathHash)
          Text = id

        Case "folderrename"
          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, "")  ' prime the cache
          If Not objFolder Is Nothing Then
            ' The resolved folder object is renamed to Arg02; False, -1 and Nothing are fixed
            ' arguments.
            Text = siGlobs.objEngine.folderEngine.FolderRename(objFolder, siGlobs.Arg02, False, -1, Nothing)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60008, siGlobs.Arg01)
            Text = False
          End If

        Case "folderview", "folderviewfiles"
          ' Arg01=ID
          ' Arg02=SortArg
          ' Arg03=DoListNew
          ' Arg05=UsageFlag
          Text = siGlobs.objEngine.folderEngine.FolderViewFiles(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05)

        Case "guestsignon"
          ' The guest package state is read from the session before anything is returned. The
          ' payload starts with the user info and the package XML.
          objG = New SILGuestPackageInfo(siGlobs)
          objG.LoadFromSession()
          Text = siGlobs.objUser.ReturnUserInfoXML(False, False, False) & _
                 objG.ToXMLString()
          ' When the package ID is "0", the message text is left out, so the guest gets only user
          ' and package XML.
          If objG.PkgID = "0" Then Exit Select 'happens if called before the object was inited.
          Text = Text & siGlobs.objEngine.msgEngine.MsgGetMessageForGuest(objG.AccessCode, True)

        Case "guestmsgread"
          objG = New SILGuestPackageInfo(siGlobs)
          objG.LoadFromSession()
          ' Unlike guestsignon there is no package-ID check; the access code from the session is
          ' used as loaded.
          Text = siGlobs.objEngine.msgEngine.MsgGetMessageForGuest(objG.AccessCode, True)

        Case "guestmsgpost" ' guest reply
          objG = New SILGuestPackageInfo(siGlobs)
          objG.LoadFromSession()
          ' The reply text from Arg04 is cleaned first. Only a message that CleanedMessage marks
          ' IsSafe is posted; otherwise IndicateCannotCleanSecMsg is called and Text stays empty.
          Dim cleanMsg As New CleanedMessage(siGlobs.Arg04, True)
          If cleanMsg.IsSafe Then
            Text = siGlobs.objEngine.msgEngine.MsgPostForGuest(objG,
                                                               siGlobs.Arg01,
                                                               cleanMsg,
                                                               siGlobs.Arg09,
                                                               siGlobs.Arg08,
                                                               "")
          Else
            IndicateCannotCleanSecMsg()
          End If

        Case "hostpermitadd"
          ' Arg01 to Arg06 pass through to the organisation engine; this method validates none of
          ' them.
          Text = siGlobs.objEngine.orgEngine.InstAddHostAccess(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06)

        Case "hostpermitdelete"
          ' Arg01 and Arg02 select the host-access entry to remove.
          Text = siGlobs.objEngine.orgEngine.InstDeleteHostAccess(siGlobs.Arg01, siGlobs.Arg02)

        Case "hostpermitlist"
          ' Lists host-access entries for Arg01 with the fixed "all" filter.
          Text = siGlobs.objEngine.orgEngine.InstListHostAccess(siGlobs.Arg01, "all")

        Case "hostpermitswap"
          ' Arg01 to Arg03 pass through unchanged.
          Text = siGlobs.objEngine.orgEngine.InstSwapHostAccess(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03)

        Case "instchangemotd"
          ' Arg01 and Arg02 pass through; the engine's result is the payload.
          Text = siGlobs.objEngine.orgEngine.InstChangeMOTD(siGlobs.Arg01, siGlobs.Arg02)

        Case "instchangescheme"
          Text = siGlobs.objEngine.orgEngine.InstChangeScheme(siGlobs.Arg01, siGlobs.Arg02)

        Case "instchangesettings"
          ' The caller's own InstID is passed first, so these settings always apply to the
          ' signed-on user's organisation, not to one named by the client.
          Text = siGlobs.objEngine.orgEngine.InstChangeSettings(siGlobs.objUser.InstID, siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06)

        Case "instlist"
          ' All four filter arguments are empty, so the engine's unfiltered quick list is
          ' returned.
          Text = siGlobs.objEngine.orgEngine.InstListQuick("", "", "", "")

        Case "liccheck"
          Text = siGlobs.objEngine.sysEngine.SysCheckLicense(siGlobs.Arg01) ' Arg01=eAgentBrand

        Case "loglistnewitems"
          ' Arg01 is the only input; the engine's item list is the payload.
          Text = siGlobs.objEngine.LogListNewItems(siGlobs.Arg01)

        Case "mailboxaddbypath"
          ' Like folderaddbypath, but the mode is fixed at 2 and the last flag is True instead of
          ' False.
          Text = siGlobs.objEngine.folderEngine.FolderAddByPath(siGlobs.Arg01, False, 2, Nothing, Nothing, True, True)

        Case "mailboxdelete"
          ' The same ID rules as foldergetsetting, but an unknown path reports message 60041, and
          ' a positive ID under 100000 reports 60009.
          sFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
          If CLng(sFolderID) > 0 Then
            If CLng(sFolderID) >= 100000 Then
              Text = siGlobs.objEngine.MailboxDelete(sFolderID, True, True, "0", False, Nothing, Nothing)
            Else
              Me.ErrorCode = 2020
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60009)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
            Text = False
          End If

        Case "mailboxlistall"
          ' Lists the caller's own mailboxes; Arg01 is read as a Boolean through StrToBool.
          Text = siGlobs.objEngine.MailboxListXMLForUser(siGlobs.objUser.Username, False, SILUtility.StrToBool(siGlobs.Arg01))

        Case "mailboxrename"
          sFolderID = siGlobs.objEngine.folderEngine.FolderPathToID(siGlobs.Arg01, Nothing, False, False)
          If CLng(sFolderID) > 0 Then
            If CLng(sFolderID) >= 100000 Then
              ' The ID has passed the same checks as mailboxdelete. CInt selects the integer
              ' overload of FolderRename.
              Text = siGlobs.objEngine.folderEngine.FolderRename(CInt(sFolderID), siGlobs.Arg02, False, -1, Nothing)
            Else
              Me.ErrorCode = 2020
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60016)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
            Text = False
          End If

        Case "makerandompassword"
          ' Arg01: the username
          If siGlobs.Arg01 <> "" Then
            ' When the login name does not resolve, Arg01 itself is used as the username. Password
            ' length and strength come from the caller's organisation settings.
            Dim targUsername As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
            If targUsername = "" Then
              targUsername = siGlobs.Arg01
            End If
            Text = siGlobs.objUtility.MakeRandomPassword(targUsername, siGlobs.objUser.InstPassLength, siGlobs.objUser.InstPassStrength)
          Else
            ' The error is set on the engine, not on this object. The fallback after the branch
            ' copies it into Me.ErrorCode, because Me.ErrorCode is still 0 here.
            siGlobs.objEngine.ErrorCode = 2850
            siGlobs.objEngine.ErrorDescription = siGlobs.objI11N.GetMsg(60017)
            Text = ""
          End If ' required args is not empty

        Case "msgdelete"
          '   Arg01: AMSG
          '   Arg02: mailbox
          '   Arg03: mailbox owner

          bMsgActionAllowed = False

          ' bMsgActionAllowed holds the permission result for this case. It stays False unless one of
          ' the branches below grants access.
          Dim myMailbox As String = FixUndefinedArg(siGlobs.Arg02)
          ' Arg02 is the mailbox and Arg03 its owner, both passed through FixUndefinedArg before
          ' use.
          Dim myMailboxOwner As String = FixUndefinedArg(siGlobs.Arg03)

          If myMailboxOwner <> "" Then
            ' A login name that does not resolve is kept as sent; this same pattern is repeated in
            ' msglist, msgmove and msgcheckrecips.
            Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(myMailboxOwner)
            If uthis <> "" Then
              myMailboxOwner = uthis
            Else
              'Just assume that what was sent is the username
            End If
          End If

          If myMailbox = "" Then
            ' With no mailbox given, only the caller's own messages may be deleted. An empty owner
            ' defaults to the caller, and naming another owner without a mailbox is refused.
            If myMailboxOwner = "" Then myMailboxOwner = siGlobs.objUser.Username

            If siGlobs.objUser.IsCurrentUser(myMailboxOwner) Then
              bMsgActionAllowed = True
            End If
          Else
            ' The mailbox path is resolved in the owner's context. It is allowed if the caller
            ' owns it, or if it is the owner's system Drafts folder (SystemType 1, name "Drafts")
            ' and the caller has "sendas" on that owner.
            objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(myMailbox, False, myMailboxOwner)
            If Not objFolder Is Nothing Then
              If objFolder.IsMailbox Then
                If siGlobs.objUser.IsCurrentUser(objFolder.Owner) OrElse
                   (objFolder.SystemType = 1 AndAlso
                    objFolder.Name = "Drafts" AndAlso
                    siGlobs.objUser.MayXUser(objFolder.Owner, siGlobs.objUser.InstID, "sendas", 10)) Then
                  ' The path is replaced by the folder's ID, so MsgDelete gets an ID. When no
                  ' mailbox was given, the value stays empty.
                  myMailbox = objFolder.ID
                  bMsgActionAllowed = True
                End If
              End If
            End If
          End If

          If bMsgActionAllowed Then
            ' Arg01 holds the message IDs and is passed as given; the final True is fixed.
            Text = siGlobs.objEngine.msgEngine.MsgDelete(siGlobs.Arg01, myMailbox, myMailboxOwner, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
            Text = False
          End If

        Case "msggetsettings"
          Text = siGlobs.objEngine.userEngine.UserGetMsgSettingsXML()

        Case "msglist"
          ' The owner's login name is resolved, falling back to the raw value. AndAlso below keeps
          ' a missing folder from being read, and the caller needs "viewmsgs" on the mailbox's
          ' owner.
          Dim myMailboxOwner As String = FixUndefinedArg(siGlobs.Arg02)
          If myMailboxOwner <> "" Then
            Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(myMailboxOwner)
            If uthis <> "" Then
              myMailboxOwner = uthis
            Else
              'Just assume that what was sent is the username
            End If
          End If

          objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(siGlobs.Arg01, False, myMailboxOwner)
          If Not objFolder Is Nothing AndAlso objFolder.IsMailbox AndAlso
             siGlobs.objUser.MayXUser(objFolder.Owner, siGlobs.objUser.InstID, "viewmsgs", 10) Then
            ' The list is taken by folder ID and for the folder's real owner, not for the owner
            ' value the client sent.
            Text = siGlobs.objEngine.msgEngine.MsgList(objFolder.ID, "", "", objFolder.Owner, True, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60041, siGlobs.Arg01)
            Text = False
          End If

        Case "msglistnew"
          ' Arg01 is read as a Boolean through StrToBool; the second argument is fixed at 0.
          Text = siGlobs.objEngine.msgEngine.MsgListNew(SILUtility.StrToBool(siGlobs.Arg01), 0)

        Case "msgmove"
          '   Arg01: Msg ID list
          '   Arg02: Mailbox ID target
          '   Arg03: Folder ID target
          '   Arg04: Mailbox owner
          bMsgActionAllowed = False

          ' The move needs a source mailbox. When it is empty, bMsgActionAllowed stays False and
          ' the move is refused with message 60049.
          Dim myMailbox As String = FixUndefinedArg(siGlobs.Arg02)
          Dim myFolder As String = FixUndefinedArg(siGlobs.Arg03)
          Dim myMailboxOwner As String = FixUndefinedArg(siGlobs.Arg04)

          If myMailboxOwner <> "" Then
            Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(myMailboxOwner)
            If uthis <> "" Then
              myMailboxOwner = uthis
            Else
              'Just assume that what was sent is the username
            End If
          End If

          If myMailbox <> "" Then
            objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(myMailbox, False, myMailboxOwner)
            If Not objFolder Is Nothing Then
              If objFolder.IsMailbox Then
                ' A folder is refused only when it is a system folder named "Drafts" or
                ' "Templates". For example SystemType 1 named "Inbox" passes, SystemType 1 named
                ' "Drafts" is refused, and SystemType 0 named "Drafts" passes.
                If objFolder.SystemType = 0 OrElse
                   (objFolder.Name <> "Drafts" AndAlso objFolder.Name <> "Templates") Then
                  If siGlobs.objUser.MayXUser(objFolder.Owner, siGlobs.objUser.InstID, "sendas", 10) Then
                    myMailbox = objFolder.ID
                    ' After this the owner is the mailbox's real owner, so the target folder below
                    ' is resolved in that owner's context, not in the context the client sent.
                    myMailboxOwner = objFolder.Owner

                    If myFolder = "" Then
                      bMsgActionAllowed = True
                    Else
                      ' An optional target folder must also be a mailbox and pass the same
                      ' Drafts/Templates rule; if it fails, the move is refused.
                      Dim goFolder As SILFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(myFolder, False, myMailboxOwner)
                      If Not goFolder Is Nothing Then
                        If goFolder.IsMailbox Then
                          If goFolder.SystemType = 0 OrElse
                             (goFolder.Name <> "Drafts" AndAlso goFolder.Name <> "Templates") Then
                            myFolder = goFolder.ID
                            bMsgActionAllowed = True
                          End If
                        End If
                      End If
                    End If
                  End If
                End If
              End If
            End If
          End If

          If bMsgActionAllowed Then
            ' Receives the resolved mailbox and folder IDs and the real owner in place of the
            ' client's values.
            Text = siGlobs.objEngine.msgEngine.MsgMove(siGlobs.Arg01, myMailbox, myFolder, myMailboxOwner, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
            Text = False
          End If


        Case "msgaddattchfromexisting"
          ' Get existing message attachments so client can select which to add into new message
          ' Arg01:  packageID
          Text = siGlobs.objEngine.msgEngine.MsgAddAttachmentFromExisting(siGlobs.Arg01)

        Case "msgpost"
          '   Arg01: Subject
          '   Arg02: TO: list separated by commas
          '   Arg03: Message Body
          '   Arg04: Message text to clean
          '   Opt04: Delete msgs from Sent
          '   Opt05: OK to download link in note
          '   Opt06: Notify mail format
          '   Opt07: Send notification
          '   Opt08: From user email address
          ' Arg05: Message Expiration
          ' Arg06: Hidden in Global Address Book (private)
          ' Arg07: cc
          ' Arg08: bcc
          ' Arg09: CustomFields
          ' Arg11: EmbargoUntilDate
          ' Arg12: limit downloads

          Dim sender As String ' what to send as
          Dim recipList As SILMsgRecipientList
          Dim notRecipList As SILMsgRecipientList

          Dim customFieldFolderIDs As List(Of String)
          Dim auth As Boolean = False

          Dim sendNotification As Boolean
          Dim oUsersWithEmail As SILDictionary(Of String, String)

          ' The sender is chosen in one of three ways. An empty Opt08 means the caller, and the
          ' post is authorised. An email address is matched to a user in the caller's
          ' organisation. Anything else is treated as a login name or username and is authorised
          ' only with "sendas".
          sender = FixUndefinedArg(siGlobs.Opt08)
          If sender = "" Then
            sender = siGlobs.objUser.Username
            auth = True
          Else
            If siGlobs.objUtility.isValidEmail(sender, False) Then
              'Find user with this email address in user's institution
              'that they are allowed to post as
              oUsersWithEmail = siGlobs.objEngine.userEngine.UserGetListOfUsersWithEmailAddress(sender, siGlobs.objUser.InstID, True, True)
              Dim foundUser As String = ""
              ' The first user the caller may send as is kept. A second such user resets the
              ' sender to the caller and ends the loop. So zero or several matches both end with
              ' the caller as sender, and this path is always authorised.
              For Each pair As KeyValuePair(Of String, String) In oUsersWithEmail
                If siGlobs.objUser.MayXUser(pair.Key, siGlobs.objUser.InstID, "sendas", 10) Then
                  If foundUser = "" Then
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "SILMachine: MsgPost: Matching incoming email address " & sender & " to valid shared user " & pair.Key)
                    foundUser = pair.Key
                  Else
                    siGlobs.objDebug.Log(DebugLevels.dlWarning, "SILMachine: MsgPost: Another valid shared user " & pair.Key & " matched, after already matching " & foundUser & ". Send as user is invalid.")
                    foundUser = siGlobs.objUser.Username
                    Exit For
                  End If
                End If
              Next
              If foundUser = "" Then
                siGlobs.objDebug.Log(DebugLevels.dlWarning, "SILMachine: MsgPost: Did't match any valid shared users to incoming email address " & sender)
                foundUser = siGlobs.objUser.Username
              End If

              sender = foundUser
              auth = True
            Else
              ' A login name is turned into a username when it resolves; otherwise the text is
              ' used as the username as sent.
              Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(sender)
              If uthis <> "" Then
                sender = uthis
              End If
              If siGlobs.objUser.MayXUser(sender, siGlobs.objUser.InstID, "sendas", 10) Then
                auth = True
              End If
            End If
          End If

          If auth Then
            'Promote sender from virtual object to actual user object.
            siGlobs.objUser.SetSendAsUserInfoIfNec(sender)

            'Encode folder name into ID.
            customFieldFolderIDs = Nothing
            If siGlobs.Arg09 <> "" Then
              ' Arg09 is a comma list of folder paths, and each entry is replaced in place by its
              ' ID. When Arg09 is empty the list stays Nothing, and that is what ListJoin
              ' receives.
              customFieldFolderIDs = New List(Of String)(Split(siGlobs.Arg09, ","))
              For j As Integer = 0 To customFieldFolderIDs.Count - 1
                customFieldFolderIDs(j) = siGlobs.objEngine.folderEngine.FolderPathToID(customFieldFolderIDs(j), Nothing, False, False)
              Next
            End If

            ' Anything other than "1" becomes "0" before StrToBool reads it.
            If siGlobs.Opt07 <> "1" Then siGlobs.Opt07 = "0"

            sendNotification = SILUtility.StrToBool(siGlobs.Opt07)

            ' The notification is turned off when the send-as user has no email in the session or
            ' SendAsUserReceivesNotification is "0", even if the client asked for one.
            If siGlobs.objSession.GetValue("SendAsUserEmail") = "" OrElse _
               siGlobs.objSession.GetValue("SendAsUserReceivesNotification") = "0" Then
              sendNotification = False
            End If

            recipList = New SILMsgRecipientList
            notRecipList = New SILMsgRecipientList()
            ' Parses the To list in Arg02 into recipList and notRecipList. When it fails the
            ' payload is "False", and any error comes from the engine fallback below.
            If siGlobs.objEngine.msgEngine.MsgGetRecipientListFromString(siGlobs.Arg02, recipList, sendNotification, notRecipList, sender) Then

              ' "-1" asks for the default download limit. If the organisation enforces a maximum,
              ' the session's custom limit is used unless it is empty or "0", in which case the
              ' organisation default is used; otherwise the limit is "0". Example: enforcement on,
              ' session value "0", so the organisation default applies.
              If siGlobs.Arg12 = "-1" Then
                If SILUtility.IntToBool(siGlobs.objUser.InstEnforceMaxAttchDownloads) Then
                  Dim ctdl As String = siGlobs.objSession.GetValue("SendAsUserDefaultCustomDownloadLimit")
                  If ctdl = "" OrElse ctdl = "0" Then
                    siGlobs.Arg12 = siGlobs.objUser.InstDefaultOrgMaxDownloads
                  Else
                    siGlobs.Arg12 = ctdl
                  End If
                Else
                  siGlobs.Arg12 = "0"
                End If
              End If

              If siGlobs.Arg05 = "-1" Then
                ' A default expiry is applied only when the organisation's message clean type is
                ' 2. The session's custom expiry wins unless it is empty or "0". Otherwise Arg05
                ' becomes "0".
                If SILUtility.IntToBool((siGlobs.objUser.InstMessagesCleanType = 2)) Then
                  Dim ctxp As String = siGlobs.objSession.GetValue("SendAsUserDefaultCustomMsgExpiration")
                  If ctxp = "" OrElse ctxp = "0" Then
                    siGlobs.Arg05 = siGlobs.objUser.InstDefaultUserCustomMsgExpiration
                  Else
                    siGlobs.Arg05 = ctxp
                  End If
                Else
                  siGlobs.Arg05 = "0"
                End If
              End If

              ' "-1" in Arg08 and Arg11 is turned into "0" before posting.
              If siGlobs.Arg08 = "-1" Then
                siGlobs.Arg08 = "0"
              End If
              If siGlobs.Arg11 = "-1" Then
                siGlobs.Arg11 = "0"
              End If

              ' The message text in Arg04 must pass CleanedMessage; if it fails, nothing is posted
              ' and IndicateCannotCleanSecMsg is called.
              Dim cleanMsg As New CleanedMessage(siGlobs.Arg04, True)
              If cleanMsg.IsSafe Then
                ' Opt04 becomes "1" unless it is exactly "0", and Opt05 becomes "0" unless it is
                ' exactly "1", so the Boolean conversions below see only "0" or "1".
                If siGlobs.Opt04 <> "0" Then siGlobs.Opt04 = "1"
                If siGlobs.Opt05 <> "1" Then siGlobs.Opt05 = "0"

                ' The returned package ID is stored in sFolderID, reused here. A value equal to 0
                ' means the post failed.
                sFolderID = siGlobs.objEngine.msgEngine.MsgPost(
                       siGlobs.Arg01,
                       recipList,
                       siGlobs.Arg03,
                       cleanMsg,
                       siGlobs.objUtility.ListJoin(customFieldFolderIDs, ","),
                       siGlobs.Arg08,
                       siGlobs.Arg07,
                       siGlobs.Arg11,
                       siGlobs.Arg12,
                       siGlobs.Arg05,
                       siGlobs.Arg06,
                       "",
                       False,
                       SILUtility.StrToBool(siGlobs.Opt04),
                       SILUtility.StrToBool(siGlobs.Opt05),
                       Nothing,
                       sendNotification,
                       notRecipList,
                       sender)

                If sFolderID <> 0 Then
                  ' When Opt05 is "1", the reply also carries the notification body in CDATA. Its
                  ' format starts from the session's SendAsUserEmailFormat and is replaced by
                  ' Opt06 when that is numeric.
                  If siGlobs.Opt05 = "1" Then 'beginning of link
                    Dim notifyMyFormat As Integer = siGlobs.objSession.GetValue("SendAsUserEmailFormat")
                    If siGlobs.Opt06 <> "" AndAlso IsNumeric(siGlobs.Opt06) Then
                      notifyMyFormat = siGlobs.Opt06
                    End If

                    ' The sixth argument to MsgGetMessage is True here and False in the plain
                    ' reply below; both replies end with the recipient list XML.
                    Text = siGlobs.objEngine.msgEngine.MsgGetMessage(sFolderID, False, "", sender, False, True, False, False, False) & _
                           SILUtility.MakeCDataTag("NotificationBody", _
                                                   siGlobs.objEngine.msgEngine.MsgGetNewPackageNotification(sFolderID, _
                                                                                                            siGlobs.Arg01, _
                                                                                                            siGlobs.Arg03, _
                                                                                                            recipList, _
                                                                                                            CBool(siGlobs.Opt04), _
                                                                                                            cleanMsg.Value, _
                                                                                                            notifyMyFormat, _
                                                                                                            sender) _
                                                  ) & _
                           SILUtility.MakeTag("RecipientList", recipList.ToXMLString())
                  Else
                    Text = siGlobs.objEngine.msgEngine.MsgGetMessage(sFolderID, False, "", sender, False, False, False, False, False) & _
                           SILUtility.MakeTag("RecipientList", recipList.ToXMLString())
                  End If
                Else
                  ' A package ID of 0 gives payload "False"; any error text comes from the engine
                  ' fallback below.
                  Text = False
                End If
              Else
                IndicateCannotCleanSecMsg()
              End If
            Else
              Text = False
            End If
          Else
            ' A sender the caller may not act as is refused on the engine with 2020 and message
            ' 30489, which the fallback then copies into this object.
            siGlobs.objEngine.ErrorCode = 2020
            siGlobs.objEngine.ErrorDescription = siGlobs.objI11N.GetMsg(30489)
            Text = False
          End If

        Case "msgsaveasdraft"
          '    Arg01: Msg ID
          '    Arg02: Subject
          'Opt01: EncryptionMethod
          'Opt02: File Folder
          'Opt03: List of customfields
          'Opt04: Request Receipt
          'Opt08: The OwnerUsername of MailBox.

          'Arg03: Message Text
          'Arg04: Validated Attachments File List
          'Arg05: Message Expiration
          'Arg07: cc
          'Arg08: bcc
          'Arg09: CustomField
          'Arg10: Notify Sender When Message Expires
          'Arg11: EmbargoUntilDate
          'Arg12: Download Limit

          Dim mailboxOwner As String = FixUndefinedArg(siGlobs.Opt08)
          ' The owner is taken from Opt08 and resolved like the others, keeping the raw value when
          ' the lookup fails. It is passed last to MsgSaveAsDraft.
          If mailboxOwner <> "" Then
            Dim oneUser As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(mailboxOwner)
            If oneUser <> "" Then
              mailboxOwner = oneUser
            End If
          End If

          Dim cleanMsg As New CleanedMessage(siGlobs.Arg04, True)
          If cleanMsg.IsSafe Then
            ' The argument order is Arg01, Arg02, Opt01 to Opt03, Arg03, the cleaned Arg04, Arg09,
            ' Arg08, Arg07, Arg11, Arg12, Arg05, Arg10, Opt04 and then the owner.
            Text = siGlobs.objEngine.msgEngine.MsgSaveAsDraft(siGlobs.Arg01, _
                                                              siGlobs.Arg02, _
                                                              siGlobs.Opt01, _
                                                              siGlobs.Opt02, _
                                                              siGlobs.Opt03, _
                                                              siGlobs.Arg03, _
                                                              cleanMsg, _
                                                              siGlobs.Arg09, _
                                                              siGlobs.Arg08, _
                                                              siGlobs.Arg07, _
                                                              siGlobs.Arg11, _
                                                              siGlobs.Arg12, _
                                                              siGlobs.Arg05, _
                                                              siGlobs.Arg10, _
                                                              siGlobs.Opt04, _
                                                              mailboxOwner)

          Else
            IndicateCannotCleanSecMsg()
          End If

        Case "msgread" ' get msg text for msgread command
          ' _arg02: name of mailbox to read from (optional)
          ' _arg03: user of mailbox to read from (optional)

          bMsgActionAllowed = False
          ' There are three routes. With no mailbox and no owner, access is decided by
          ' MsgCurrentUserCanAccessMessage for the message in Arg01. With an owner only, the
          ' caller needs "viewmsgs" on that owner. With a mailbox, it must be a mailbox whose
          ' owner the caller may view.
          Dim mailboxId As String = FixUndefinedArg(siGlobs.Arg02) 'id of mailbox to read msg from
          Dim mailboxOwner As String = FixUndefinedArg(siGlobs.Arg03)
          If mailboxOwner <> "" Then
            Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(mailboxOwner)
            If uthis <> "" Then
              mailboxOwner = uthis
            End If
          End If

          If mailboxId = "" Then
            If mailboxOwner = "" Then
              bMsgActionAllowed = siGlobs.objEngine.msgEngine.MsgCurrentUserCanAccessMessage(siGlobs.Arg01, False, mailboxOwner, False)
            Else
              bMsgActionAllowed = siGlobs.objUser.MayXUser(mailboxOwner, siGlobs.objUser.InstID, "viewmsgs", 10)
            End If
          Else
            objFolder = siGlobs.objEngine.folderEngine.FolderPathToFolder(mailboxId, False, mailboxOwner)
            If Not objFolder Is Nothing Then
              If objFolder.IsMailbox Then
                If siGlobs.objUser.MayXUser(objFolder.Owner, siGlobs.objUser.InstID, "viewmsgs", 10) Then
                  ' The mailbox path and owner are replaced by the folder's ID and real owner
                  ' before reading.
                  mailboxId = objFolder.ID
                  mailboxOwner = objFolder.Owner
                  bMsgActionAllowed = True
                End If
              End If
            End If
          End If

          If bMsgActionAllowed Then
            ' The message is read with the resolved mailbox and owner. Refusal uses 2850 with
            ' message 60049 naming Arg01.
            Text = siGlobs.objEngine.msgEngine.MsgGetMessage(siGlobs.Arg01, True, mailboxId, mailboxOwner, True, False, True, True, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60049, siGlobs.Arg01)
            Text = False
          End If

        Case "msgsendreceipt"
          ' Arg01 and Arg02 pass through with an empty string and False fixed.
          Text = siGlobs.objEngine.msgEngine.MsgGetSendReceiptXML(siGlobs.Arg01, siGlobs.Arg02, "", False)

        Case "msgrecall"
          ' Arg01 identifies the message; the second argument is fixed empty.
          Text = siGlobs.objEngine.msgEngine.MsgRecall(siGlobs.Arg01, "")

        Case "msgloaddrafttemplate"
          ' Retrieve a standard template, a user's stored template, or a draft for editing
          ' Arg01:  packageID
          Text = siGlobs.objEngine.msgEngine.MsgGetDraftTemplate(siGlobs.Arg01)

        Case "msgsavebody" 'Save what was composed in the text editor box to a temp file
          '     Arg01: Subject
          '     Arg04: Body
          Dim sSubject As String = SILUtility.XHTMLUnClean(siGlobs.Arg01)
          ' Both subject and body are unescaped before they are stored in the session under
          ' MyMsgSubject and MyMsgBody and written to the temp file. Text stays empty, so success
          ' is shown only by the error code.
          Dim sBody As String = SILUtility.XHTMLUnClean(siGlobs.Arg04)

          siGlobs.objSession.SetValue("MyMsgSubject", sSubject)
          siGlobs.objSession.SetValue("MyMsgBody", sBody)

          siGlobs.objEngine.msgEngine.MsgSaveToTempFile(sSubject, sBody)

        Case "msgsetsettings" ' set user msg settings
          ' Arg01 to Arg04 pass through. The payload stays empty, and the outcome reaches the
          ' client only through the engine or user error fallback.
          siGlobs.objEngine.userEngine.UserSetMsgSettings(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04)

        Case "msglistdelete"
          'siGlobs.Arg01 'idlist which is comma sep of msgids.
          Dim idlist As IEnumerable(Of String) = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",").ToArray(GetType(String))
          'siGlobs.Arg02 'fldrlist which is comma sep list of folder ids
          Dim fldrlist As IEnumerable(Of String) = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",").ToArray(GetType(String))
          Text = siGlobs.objEngine.msgEngine.MsgINLISTDelete(idlist, fldrlist)

        Case "msglisttrash"
          'siGlobs.Arg01 'idlist which is comma sep of msgids.
          Dim idlist As IEnumerable(Of String) = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg01, ",").ToArray(GetType(String))
          'siGlobs.Arg02 'fldrlist which is comma sep list of folder ids
          Dim fldrlist As IEnumerable(Of String) = siGlobs.objUtility.DelimitedString2ArrayList(siGlobs.Arg02, ",").ToArray(GetType(String))

          ' The same list handling as msglistdelete, but the messages are moved to trash instead
          ' of deleted.
          Text = siGlobs.objEngine.msgEngine.MsgINLISTTrash(idlist, fldrlist)

        Case "msgcheckrecips"
          ' Returns the recipients that matched no user or more than one user.
          Dim b(2) As String
          Dim listBad As String = String.Empty
          ' Arg02 names the address book owner; it is resolved from a login name, or kept as sent
          ' if it does not resolve.
          Dim myMailboxOwner As String = siGlobs.Arg02
          If myMailboxOwner <> "" Then
            Dim uthis As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(myMailboxOwner)
            If uthis <> "" Then
              myMailboxOwner = uthis
            Else
              'Just assume that what was sent is the username
            End If
          End If

          ' An empty owner means the caller's own address book. Another user's requires sendas
          ' on that user.
          If myMailboxOwner = "" OrElse siGlobs.objUser.MayXUser(myMailboxOwner, siGlobs.objUser.InstID, "sendas", 10) Then
            ' The owner's address book XML is loaded once and reused for every name in the loop
            ' rather than fetched per recipient.
            Dim userListDoc As System.Xml.XmlDocument = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlDocumentFromString(siGlobs.objEngine.userEngine.MsgUserListXML(myMailboxOwner, True, ""))
            If siGlobs.Arg01 <> String.Empty Then
              Dim allNames() As String
              allNames = Split(siGlobs.Arg01, ",")
              For Each onename As String In allNames
                Dim match As Integer = 0
                Dim mytag As String
                ' SplitUserlistEntry returns an array that replaces b. Element 1 is read as the
                ' entry type and element 2 as the name passed to MsgUserLookup.
                b = siGlobs.objUtility.SplitUserlistEntry(onename.Trim)
                mytag = siGlobs.objEngine.msgEngine.MsgUserLookup(b(2), b(1), myMailboxOwner, match, userListDoc)
                ' A recipient is reported when it matches no entry or more than one; exactly one
                ' match is accepted. A group-type entry (checked without regard to case) has
                ' "GROUP:" put before its name, and the matches text goes into Matches.
                If (match = 0) OrElse (match > 1) Then
                  listBad &= "<InvalidRecip><RecipName>" & IIf(LCase(b(1)) = "group", "GROUP:", "") & b(2) & "</RecipName><Matches>" & mytag & "</Matches></InvalidRecip>"
                End If
              Next
            End If
            ' With an empty Arg01 there are no names, and the payload is an empty Results element.
            Text = "<Results>" & listBad & "</Results>"
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60026)
            Text = False
          End If

        Case "userlistsendasusers"
          ' Lists the users the caller may send as; the arguments are fixed.
          Text = siGlobs.objEngine.msgEngine.MsgGetSendAsUserXML("", False)

        Case "reportrun"
          'arg1 is report name
          Dim rid As String
          ' The report name is turned into an ID; 0 or below means not found and gives 2850 with a
          ' literal message naming the report.
          rid = siGlobs.objEngine.reportEngine.ReportNameToID(siGlobs.Arg01)
          If CLng(rid) > 0 Then
            ' The report output is wrapped in CDATA so that it travels as text inside the payload.
            Text = "<![CDATA[" & siGlobs.objEngine.reportEngine.ReportRun(rid) & "]]>"
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = "Unable to locate report '" & siGlobs.Arg01 & "'"
            Text = False
          End If

        ' Wraps the output in CDATA like reportrun, but looks up no report by name; Arg01 to Arg07
        ' go straight to ReportRunCustom.
        Case "reportruncustom"

          'arg 1 rptaddr
          'arg 2 raddbox
          'arg 3 rccbox
          'arg 4 rsubject
          'arg5 szEmailBodyMessage
          'arg6 sLocalFormat
          'arg7 sSendReportOptions

          Text = "<![CDATA[" _
         & siGlobs.objEngine.reportEngine.ReportRunCustom(siGlobs.Arg01, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.Arg05, siGlobs.Arg06, siGlobs.Arg07) & "]]>"

        Case "signon", "samlsignon"
          ' LogSignon's result is stored in Text and then read as a Boolean by the If below. When
          ' it reads false, the payload is that result and no user info is sent.
          Text = siGlobs.objUser.LogSignon(siGlobs.objUser.Username, "", False)

          If Text Then
            ' Force a password change just once: set MustChangePassword when a change is required.
            If siGlobs.objUser.IsRequiredChangePassword() Then
              siGlobs.objUser.MustChangePassword = 1
              siGlobs.objSession.SetValue("MyMustChangePassword", "1")
              ' Single quotes in the username are doubled so that the name stays inside the SQL
              ' string literal.
              siGlobs.objWrap.DoUpdateQuery("UPDATE users SET MustChangePassword='1' WHERE Username='" & Replace(siGlobs.objUser.Username, "'", "''") & "';")
            End If
            ' Text is replaced with user info XML; Arg01 to Arg03 are read as Booleans to choose
            ' which extra parts are included.
            Text = siGlobs.objUser.ReturnUserInfoXML(SILUtility.StrToBool(siGlobs.Arg01), SILUtility.StrToBool(siGlobs.Arg02), SILUtility.StrToBool(siGlobs.Arg03))
          End If

        Case "signoff"
          ' Sign-off is audited except when Arg01 is "noaudit" or the user is a guest. Or
          ' evaluates both sides, so IsGuest always runs.
          If Not (siGlobs.Arg01 = "noaudit" Or siGlobs.objUser.IsGuest()) Then
            Text = siGlobs.objUser.LogSignoff(siGlobs.objUser.Username, siGlobs.objUser.IPAddress)
          End If

          ' The organisation ID is saved before the user is switched to anonymous in that
          ' organisation, and the session is removed only after that switch.
          Dim utokenInst As String = siGlobs.objUser.InstID
          siGlobs.objUser.ActAsAnonymousInInst(utokenInst)
          siGlobs.objUser.RemoveSession()

        Case "signonfailure"
          Dim uname As String = siGlobs.LoginName
          Dim sError As String = Nothing

          ' The organisation is found from the login name, with "0" as the default. A result of
          ' "0" falls back to the organisation engine's default ID.
          Dim utokenInst As String = siGlobs.objUser.DiscoverInstID(uname, "0", sError, False)
          If utokenInst = "0" Then utokenInst = siGlobs.objEngine.orgEngine.InstDefaultID()

          ' When Arg01 is "0", an audit entry is written only if LogInsecureFTPFailedSignons is
          ' "1"; otherwise the branch ends without logging. Any other Arg01 always logs, with the
          ' text that mentions the IP.
          If siGlobs.Arg01 = "0" Then
            If siGlobs.LogInsecureFTPFailedSignons = "1" Then
              ' Arg02 is the only client value in the audit call besides the login name; every
              ' other field is fixed.
              siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FTP_Connection_Not_Established, utokenInst, uname, "", "", "", "", "", "", siGlobs.Arg02, 2417, "FTP", "", "", "", "Insecure FTP is not enabled", "", "", "", 0, "", "", "", "")
            Else
              Exit Select
            End If
          Else
            siGlobs.objEngine.LogAuditLong(AuditLogActions.Security.FTP_Connection_Not_Established, utokenInst, uname, "", _
                                                                                                    "", "", "", "", "", _
                                                                                                    siGlobs.Arg02, _
                                                                                                    2417, _
                                                                                                    "FTP", _
                                                                                                    "", "", "", _
                                                                                                    "Insecure FTP is not enabled for this IP", _
                                                                                                    "", "", "", 0, "", "", "", "")
          End If

        Case "userloginnametousername" ' _arg01=loginname
          Text = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)

        Case "usercheck"
          '  Tells whether user exists.
          Text = UserCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.OrgID)
        Case "sshkeycheck"
          Text = HandleSSHKeyCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.OrgID)
        Case "clientcertcheck" 'called from FTP
          Text = HandleFTPClientCertCheck(siGlobs.LoginName, siGlobs.Arg02, siGlobs.Arg03, siGlobs.Arg04, siGlobs.OrgID)
        Case "useradd"
          ' An empty Arg05 defaults to Arg01. An empty Arg11 is replaced by the organisation's
          ' default home folder path, which is then passed in two argument positions.
          If siGlobs.Arg05 = "" Then siGlobs.Arg05 = siGlobs.Arg01 'username

          Dim sHomeFolderPath As String = siGlobs.Arg11
          If sHomeFolderPath = String.Empty Then sHomeFolderPath = siGlobs.objUser.InstDefaultHomeFolderPath

          ' CInt(Arg07) throws when Arg07 is not numeric. The many fixed arguments after Arg10 are
          ' defaults for this transaction.
          Text = siGlobs.objEngine.userEngine.UserAdd(siGlobs.Arg01, _
                                                      sHomeFolderPath, _
                                                      siGlobs.Arg02, _
                                                      siGlobs.Arg03, _
                                                      siGlobs.Arg09, _
                                                      siGlobs.Arg04, _
                                                      siGlobs.Arg05, _
                                                      siGlobs.Arg06, _
                                                      "1", _
                                                      CInt(siGlobs.Arg07), _
                                                      siGlobs.Arg08, _
                                                      siGlobs.Arg10, _
                                                      sHomeFolderPath, _
                                                      "", _
                                                      "", _
                                                      "", _
                                                      False, _
                                                      "", _
                                                      False, _
                                                      False, _
                                                      3, _
                                                      3, _
                                                      "", _
                                                      "", _
                                                      "", _
                                                      False)

        Case "useraddclone"
          ' The template user is resolved from Arg01. An empty Arg03 defaults to Arg02, and
          ' newUsername starts as Nothing.
          Dim cTemplateUsername As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01) 'Username of template user
          Dim newUsername As String = Nothing

          If siGlobs.Arg03 = "" Then
            siGlobs.Arg03 = siGlobs.Arg02
          End If

          Text = siGlobs.objEngine.userEngine.UserAddClone(cTemplateUsername, _
                                                           siGlobs.Arg02, _
                                                           newUsername, _
                                                           siGlobs.Arg03, _
                                                           siGlobs.Arg04, _
                                                           siGlobs.Arg05, _
                                                           siGlobs.Arg07, _
                                                           siGlobs.Arg08, _
                                                           siGlobs.Arg09, _
                                                           "", _
                                                           Nothing, _
                                                           False, _
                                                           False, _
                                                           3, _
                                                           3, "", _
                                                           "", _
                                                           "")

        Case "useraddaddrbookentry"
          ' Requires a Permission level of at least 30 (else 2020, 60018). An entry starting with
          ' "user:" in any case has its login name resolved. For example "USER:abc" becomes
          ' "user:" followed by abc's username, or "user:abc" when abc does not resolve.
          If siGlobs.objUser.Permission >= 30 Then
            Dim uname As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
            If uname <> "" Then
              Dim aname As String = siGlobs.Arg02
              If aname.ToLower().StartsWith("user:") Then
                Dim sentUser As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(aname.Substring(5))
                If sentUser = "" Then
                  sentUser = aname.Substring(5) 'just pass original along and everything will work as designed
                End If
                aname = "user:" & sentUser
              End If
              Text = siGlobs.objEngine.userEngine.UserAddAddrBookEntry(uname, aname, siGlobs.Arg03)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
              Text = False
            End If
          Else
            Me.ErrorCode = 2020
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60018)
            Text = False
          End If

        Case "useraddtemporary"
          Dim sHandle As String = Nothing
          ' Creates the user with fixed settings, including 6 and "20", and the caller's
          ' organisation. sHandle starts as Nothing and is used after the call as the new user's
          ' handle.
          If siGlobs.objEngine.userEngine.UserAdd(siGlobs.Arg01, _
                                                  sHandle, _
                                                  siGlobs.Arg02, _
                                                  siGlobs.Arg03, _
                                                  siGlobs.Arg09, _
                                                  siGlobs.objUser.InstID, _
                                                  siGlobs.Arg05, _
                                                  siGlobs.Arg01, _
                                                  "1", _
                                                  6, _
                                                  "", _
                                                  "", _
                                                  "", _
                                                  "", _
                                                  "", _
                                                  "20", _
                                                  False, _
                                                  "", _
                                                  False, _
                                                  False, _
                                                  3, _
                                                  3, _
                                                  "", _
                                                  "", _
                                                  "", _
                                                  False) Then

            'always add shared user to tempallusers.
            If siGlobs.objEngine.userEngine.UserAddAddrBookEntry(siGlobs.objUser.Username, "user:" & sHandle, "0") AndAlso
               siGlobs.objEngine.userEngine.UserTempAddToMyGroups(sHandle, "") Then
              ' Only when both the address-book entry and the group additions succeed is the
              ' welcome message considered. It is sent when bit 4 is set in the organisation's
              ' temporary-user options.
              If SILUtility.BitIsSet(siGlobs.objUser.InstTempUserOpts, 4) Then
                siGlobs.objEngine.userEngine.UserSendImmediateWelcomeMessage(sHandle, siGlobs.Arg02, siGlobs.Arg09, siGlobs.objUser.InstLangOrgDefault)
              End If
              ' Exit Select skips the Text = False below, which every failed step falls through
              ' to.
              Text = True
              Exit Select
            End If
          End If
          Text = False

        Case "useraddressbooklist"
          Dim uname As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If uname <> "" Then
            ' The address book is listed for the resolved user; the two False flags are fixed.
            Text = siGlobs.objEngine.userEngine.UserListAddressBook(uname, False, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "useraddressbooklookup"
          ' Arg03 names whose address book to search. It is resolved to a username when possible,
          ' and an empty value means the caller's own.
          Dim alcTarg As String = siGlobs.Arg03
          If alcTarg <> "" Then
            Dim uname As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(alcTarg)
            If uname <> "" Then
              alcTarg = uname
            End If
          End If

          ' Both Arg01 and Arg02 are required (else 60031). Another user's address book also needs
          ' "sendas" on that user (else 60026).
          If siGlobs.Arg01 <> "" AndAlso siGlobs.Arg02 <> "" Then
            If alcTarg = "" OrElse siGlobs.objUser.MayXUser(alcTarg, siGlobs.objUser.InstID, "sendas", 10) Then
              Text = "<Results>" & siGlobs.objEngine.msgEngine.MsgUserLookup(siGlobs.Arg01, siGlobs.Arg02, alcTarg, 0, Nothing) & "</Results>"
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60026)
              Text = False
            End If
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60031)
            Text = False
          End If

        Case "userlistuseraddressbook", "usermyaddressbooklist"

          ' Allow one to get address books of other users, given appropriate permissions.
          ' Arg01: UserName
          ' Arg02: Sort keys

          Dim myUser As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          ' AndAlso skips the permission check when the login name does not resolve, so both cases
          ' give 2850 with message 60026.
          If myUser <> "" AndAlso
             siGlobs.objUser.MayXUser(myUser, siGlobs.objUser.InstID, "sendas", 10) Then 'privilege of sendas has same permission as address book management

            Text = siGlobs.objEngine.userEngine.UserListUserAddressBookXML(myUser, siGlobs.Arg02, "Name", "asc", "all")

          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60026)
            Text = False
          End If


        Case "usercertimport" 'Arg01 - User, Arg02 - Public Cert xhtml escaped
          Dim Username As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If Username <> "" Then
            ' Arg02 holds the certificate text and goes to the engine unchanged.
            Text = siGlobs.objEngine.userEngine.UserCertImportFromString(Username, siGlobs.Arg02)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userkeyimport"
          ' _arg01 = user
          ' _arg02 = pubkey

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          ' Like most user branches that follow, the login name in Arg01 must resolve to a
          ' username; otherwise the branch gives 2850 with message 60001 and payload "False".
          If sUsername <> String.Empty Then
            Text = siGlobs.objEngine.userEngine.UserKeyAdd(sUsername, siGlobs.Arg02)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usercertkeyadd"
          ' _arg01 = username
          ' _arg02 = pubKey
          ' _arg03 = cert

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 is the public key and Arg03 the certificate; the trailing False is fixed.
            Text = siGlobs.objEngine.userEngine.UserCertAdd(sUsername, siGlobs.Arg02, siGlobs.Arg03, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usercertkeylist"
          ' _arg01 = username

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            Text = siGlobs.objEngine.userEngine.UserGetCertKeyDetails(sUsername)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usercertkeyremove"
          ' _arg01 = username
          ' _arg02 = certid

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 identifies the certificate to remove.
            Text = siGlobs.objEngine.userEngine.UserCertDelete(sUsername, siGlobs.Arg02, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userchangepassword"
          ' _arg01=ChgPwUser
          ' _arg03, _arg04: new password values (XHTML escaped)

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 is not used. The second argument is vbNullChar. Arg03 and Arg04 are
            ' XHTML-unescaped before use, and Arg05 follows with fixed values.
            Text = siGlobs.objEngine.userEngine.UserChangePassword( _
          sUsername, vbNullChar, _
          SILUtility.XHTMLUnClean(siGlobs.Arg03), _
          SILUtility.XHTMLUnClean(siGlobs.Arg04), _
          siGlobs.Arg05, -2, "True", False, "", _
          "", 0, "")
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If


        Case "userchangedetails"
          '_arg01=eAuthDictValuesUser_Username

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 is not passed. An empty string takes its place, followed by Arg03 to Arg07
            ' with fixed values in between.
            Text = siGlobs.objEngine.userEngine.UserChangeDetails(sUsername, _
              "", _
              siGlobs.Arg03, siGlobs.Arg04, "1", siGlobs.Arg05, _
              siGlobs.Arg06, _
              siGlobs.Arg07, "1", True, 3)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userchangeemail"
          ' _arg01=eAuthDictValuesUser_Username
          ' _arg02=eAuthDictValuesUser_Email

          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 is the new email address; 1 and True are fixed.
            Text = siGlobs.objEngine.userEngine.UserChangeEmail(sUsername, siGlobs.Arg02, 1, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userchangesecurity"
          ' _arg01=eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 and Arg03 pass through unchanged.
            Text = siGlobs.objEngine.userEngine.UserChangeSecurity(sUsername, siGlobs.Arg02, siGlobs.Arg03, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userchangesetting"
          ' _arg01=eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 is the setting name and Arg03 its value.
            Text = siGlobs.objEngine.userEngine.UserChangeSetting(sUsername, siGlobs.Arg02, siGlobs.Arg03, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userdelete"
          ' _arg01=eAuthDictValuesUser_Username
          ' _arg02= bypassUserStorage

          'Get username by loginname for use
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' Arg02 goes to UserDelete unchanged.
            Text = siGlobs.objEngine.userEngine.UserDelete(sUsername, siGlobs.Arg02)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userdeleteaddrbookentry"
          ' _arg01 - User whose Addressbook will be updated
          ' _arg02 - the address book entry
          ' _arg03 - entry type
          If siGlobs.objUser.Permission >= 30 Then
            Dim uname As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
            If uname <> "" Then
              Dim aname As String = siGlobs.Arg02
              ' Only the exact text "user" triggers the lookup. Unlike the add branch, an
              ' unresolved name is passed on as the empty lookup result rather than as sent.
              If siGlobs.Arg03 = "user" Then
                aname = siGlobs.objEngine.userEngine.UserLoginNameToUsername(aname)
              End If
              Text = siGlobs.objEngine.userEngine.UserDeleteAddrBookEntry(uname, aname, siGlobs.Arg03)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
              Text = False
            End If
          Else
            Me.ErrorCode = 2020
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60019)
            Text = False
          End If

        Case "usergetdetails"
          ' _arg01=eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            Text = siGlobs.objEngine.userEngine.UserGetDetailsXml(sUsername, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usergethomefolder"
          ' _arg01=eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            Text = siGlobs.objEngine.userEngine.UserGetHomeFolder(sUsername)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usergetnewcounts"
          ' The payload is two separate tags, new files first and new messages second.
          Text = SILUtility.MakeTag("NewFilesCount", siGlobs.objEngine.fileEngine.FileCountNew()) & _
                 SILUtility.MakeTag("NewMsgsCount", siGlobs.objEngine.msgEngine.MsgCountNew())

        Case "usergroupadd"
          ' _arg01=$eAuthDictValuesUserGroup_GroupName
          ' _arg02=$eAuthDictValuesUserGroup_Description
          Text = siGlobs.objEngine.userGroupEngine.UserGroupAdd(siGlobs.Arg01, siGlobs.Arg02, "", "")


        Case "usergroupaddaddrbookentry"
          If siGlobs.objUser.Permission >= 30 Then
            Dim groupId As String = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
            ' A group ID of 0 or below means the group was not found; message 60020 names Arg01.
            If CLng(groupId) > 0 Then
              'An entry of the form user:<LoginName> is changed to user:<UserName>
              Dim aname As String = siGlobs.Arg02
              ' The same "user:" rewrite as useraddaddrbookentry.
              If aname.ToLower().StartsWith("user:") Then
                Dim sentUser As String = siGlobs.objEngine.userEngine.UserLoginNameToUsername(aname.Substring(5))
                If sentUser = "" Then
                  sentUser = aname.Substring(5) 'just pass original along and everything will work as designed
                End If
                aname = "user:" & sentUser
              End If

              Text = siGlobs.objEngine.userGroupEngine.UserGroupAddAddrBookEntry(groupId, aname, siGlobs.Arg03)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
              Text = False
            End If
          Else
            Me.ErrorCode = 2020
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60018)
            Text = False
          End If

        Case "usergroupchangemembership"
          ' _arg01=$eAuthDictValuesUserGroup_GroupName
          ' _arg02=$eAuthDictValuesUser_Username
          ' _arg03: 1=make not admin, 2=make admin

          sGroupID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
          If CLng(sGroupID) > 0 Then
            ' Arg03 must be "1" or "2"; any other value gives message 60037. The member's login
            ' name is resolved inline, and an empty result is not checked here.
            Select Case siGlobs.Arg03
              Case "1"
                Text = siGlobs.objEngine.userGroupEngine.UserGroupMemberMakeNotAdmin(sGroupID, siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02))
              Case "2"
                Text = siGlobs.objEngine.userGroupEngine.UserGroupMemberMakeAdmin(sGroupID, siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02))
              Case Else
                Me.ErrorCode = 2850
                Me.ErrorDescription = siGlobs.objI11N.GetMsg(60037)
                Text = False
            End Select
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
            Text = False
          End If

        Case "usergroupchangesetting"
          sGroupID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
          If CLng(sGroupID) > 0 Then
            ' Arg02 and Arg03 are the setting name and value for the resolved group.
            Text = siGlobs.objEngine.userGroupEngine.UserGroupChangeSetting(sGroupID, siGlobs.Arg02, siGlobs.Arg03, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
            Text = False
          End If

        Case "usergroupdelete"
          ' _arg01=eAuthDictValuesUserGroup_GroupName
          sGroupID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
          If CLng(sGroupID) > 0 Then
            ' CInt turns the positive group ID into the integer overload of UserGroupDelete.
            Text = siGlobs.objEngine.userGroupEngine.UserGroupDelete(CInt(sGroupID))
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
            Text = False
          End If

        Case "usergroupdeleteaddrbookentry"
          If siGlobs.objUser.Permission >= 30 Then
            Dim groupId As String = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
            If CLng(groupId) > 0 Then
              Dim aname As String = siGlobs.Arg02
              ' The same exact "user" test and unresolved-name handling as
              ' userdeleteaddrbookentry.
              If siGlobs.Arg03 = "user" Then
                aname = siGlobs.objEngine.userEngine.UserLoginNameToUsername(aname)
              End If
              Text = siGlobs.objEngine.userGroupEngine.UserGroupDeleteAddrBookEntry(groupId, aname, siGlobs.Arg03)
            Else
              Me.ErrorCode = 2850
              Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
              Text = False
            End If
          Else
            Me.ErrorCode = 2020
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60019)
            Text = False
          End If

        Case "usergroupgetdetails"
          ' First we get the group ID of the usergroup sent
          sGroupID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
          ' Check to see if a valid id is returned
          If CLng(sGroupID) > 0 Then
            ' _arg01=$eAuthDictValuesUserGroup_GroupName
            Text = siGlobs.objEngine.userGroupEngine.UserGroupGetQuickDetails(CInt(sGroupID))
          Else
            ' Return an error , if resource not found.
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
            Text = False
          End If


        Case "usergrouplist"
          ' _arg01=TargetColumnName
          ' _arg02=SortOrder - Ascending or Descending
          ' _arg03=ListFilter - GroupName like filter used for searches
          ' _arg04=SearchCriteria
          ' _arg05 = User list length

          Text = siGlobs.objEngine.userGroupEngine.UserGroupListXml(siGlobs.Arg01, _
                                                                    siGlobs.Arg02, _
                                                                    siGlobs.Arg03, _
                                                                    siGlobs.Arg04, _
                                                                    "", _
                                                                    "all", _
                                                                    siGlobs.Arg05)

        Case "usergroupmemberadd"
          ' _arg01=$eAuthDictValuesUserGroup_GroupName
          ' _arg02=$eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)
          If sUsername <> String.Empty Then
            ' The group is passed by name from Arg01, not by ID. Only the member's login name is
            ' resolved.
            Text = siGlobs.objEngine.userEngine.UserGroupMemberAdd(siGlobs.Arg01, sUsername, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usergroupmemberdelete"
          ' _arg01=$eAuthDictValuesUserGroup_GroupName
          ' _arg02=$eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg02)
          If sUsername <> String.Empty Then
            ' The same as usergroupmemberadd, but the member is removed.
            Text = siGlobs.objEngine.userEngine.UserGroupMemberDelete(siGlobs.Arg01, sUsername, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "usergroupmemberlist"
          ' _arg01=$eAuthDictValuesUserGroup_GroupName
          Text = siGlobs.objEngine.userGroupEngine.UserGroupListMembersXml(siGlobs.Arg01, True)

        Case "usergroupnametoid"
          ' Get group ID from group name.
          sGroupID = siGlobs.objEngine.userGroupEngine.UserGroupNameToID(siGlobs.Arg01)
          If CLng(sGroupID) > 0 Then
            ' The group ID text itself is the payload.
            Text = sGroupID
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60020, siGlobs.Arg01)
            Text = False
          End If

        Case "userlist"
          ' The list length is fixed at 1000 on the user object before listing, and it stays set
          ' for the rest of this request.
          siGlobs.objUser.UserListLength = 1000

          ' Every filter is empty and the scope is "all"; only Arg05 comes from the client.
          Text = siGlobs.objEngine.userEngine.UserListXml("all", _
                                                          "", _
                                                          "", _
                                                          "", _
                                                          "", _
                                                          "", _
                                                          "", _
                                                          siGlobs.Arg05)
        Case "userlistadvanced"
          ' Arg02 must pass isValidValueInRange with bounds 5 and 1000 before it becomes the list
          ' length. A failing value such as "4" gets message 30265 with those bounds and an empty
          ' payload.
          If siGlobs.objUtility.isValidValueInRange(siGlobs.Arg02, 5, 1000) Then
            siGlobs.objUser.UserListLength = Integer.Parse(siGlobs.Arg02)

            Text = siGlobs.objEngine.userEngine.UserListXml(siGlobs.Arg01, _
                                                            siGlobs.Arg03, _
                                                            siGlobs.Arg04, _
                                                            siGlobs.Arg05, _
                                                            siGlobs.Arg06, _
                                                            siGlobs.Arg07, _
                                                            "", _
                                                            siGlobs.Arg08)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(30265, 5L, 1000L)
            Text = ""
          End If

        Case "userlistmembergroups"
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' The trailing True is fixed for this listing.
            Text = siGlobs.objEngine.userEngine.UserListMemberGroupsXml(sUsername, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userlistnotmembergroups"
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' The trailing True is fixed for this listing as well.
            Text = siGlobs.objEngine.userEngine.UserListNotMemberGroups(sUsername, True)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "userview"
          ' _arg01=eAuthDictValuesUser_Username
          sUsername = siGlobs.objEngine.userEngine.UserLoginNameToUsername(siGlobs.Arg01)
          If sUsername <> String.Empty Then
            ' The same as usergetdetails but with False as the second argument.
            Text = siGlobs.objEngine.userEngine.UserGetDetailsXml(sUsername, False)
          Else
            Me.ErrorCode = 2850
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60001)
            Text = False
          End If

        Case "versionview"
          ' Only system administrators may see the version. Others get the same 2320 code and
          ' message 60021 as an unknown transaction, so the two cases look identical to the
          ' client.
          If siGlobs.objUser.SysAdmin Then
            Text = Me.Version()
          Else
            Me.ErrorCode = 2320
            Me.ErrorDescription = siGlobs.objI11N.GetMsg(60021, siGlobs.Transaction)
          End If

        Case "wakeup"
          ' Resets the error code, so the engine and user fallbacks below still decide the final
          ' code.
          Me.ErrorCode = 0

        Case Else
          ' Any name without a Case lands here and gets 2320 with message 60021 naming the
          ' transaction as sent.
          Me.ErrorCode = 2320
          Me.ErrorDescription = siGlobs.objI11N.GetMsg(60021, siGlobs.Transaction)
      End Select
    End If


    'Got to the bottom - execute setting error to engine level error.
    If Me.ErrorCode = 0 Then
      ' Fallback order is this object, then the engine, then the user object, and the first
      ' nonzero code wins. Example: this object 0, engine 0, user 2020, so the reply carries 2020
      ' and the user's description.
      Me.ErrorCode = siGlobs.objEngine.ErrorCode
      Me.ErrorDescription = siGlobs.objEngine.ErrorDescription
    End If

    If Me.ErrorCode = 0 Then
      Me.ErrorCode = siGlobs.objUser.ErrorCode
      Me.ErrorDescription = siGlobs.objUser.ErrorDescription
    End If

    'Build Response
    If Not result Then
      ' The envelope is built only when no download document is being returned.
      Dim outstr As System.Text.StringBuilder
      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ProcessXMLRequest: Starting response build")

      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ProcessXMLRequest: Initializing stringbuilder to size " & Len(Text) + 500)
      ' The initial capacity is the payload length plus 500 for the wrapper. Len of an empty or
      ' null Text is 0.
      outstr = New System.Text.StringBuilder(Len(Text) + 500)
      ' The declared encoding is taken from OutputEncoding.WebName, so the XML declaration names
      ' the same encoding object used for output.
      outstr.Append("<?xml version=""1.0"" encoding=""" & OutputEncoding.WebName & """?>" & vbCrLf)
      outstr.Append("<siLockResponse>")
      outstr.Append("<ErrorCode>" & Me.ErrorCode & "</ErrorCode>")
      ' The description and payload are added as they are, so Text must already be valid XML
      ' content or plain text.
      outstr.Append("<ErrorDescription>" & Me.ErrorDescription & "</ErrorDescription>")
      outstr.Append("<Payload>")
      outstr.Append(Text)
      outstr.Append("</Payload>")
      outstr.Append("</siLockResponse>")

      Text = Nothing 'Release this large RAM object ASAP and not have to wait for GC Destructor is activated.

      siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ProcessXMLRequest: Total response length: " & Len(outstr.ToString()))

      ' The function's return value is set by assigning to its name rather than with Return; the
      ' code that follows adds nothing.
      ProcessXMLRequest = outstr.ToString()
    Else
      ' A download reply is the document itself, with no ErrorCode or ErrorDescription elements.
      ProcessXMLRequest = objDoc.OuterXml
    End If

  End Function

End Class
