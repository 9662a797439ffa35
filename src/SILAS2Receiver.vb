Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core
Imports ValvoVex.DMZ.Core.Cryptography
Imports ValvoVex.DMZ.Application.Contracts.FileSystem
Imports ValvoVex.DMZ.Cryptography.Contracts

''' <summary>
''' Handles AS2 posts in two roles picked by Main from the URL: a partner's upload, which
''' ProcessPost streams encrypted into a per-partner folder, and an MDNResponse post that delivers
''' the receipt for a stored upload. The two requests meet through a pending entry keyed by file ID,
''' held either in an application-state table or as files under an AS2MDN directory, as
''' bUseFSForMDNs selects. When the partner asks for a synchronous receipt, ProcessPost registers
''' the entry, then polls once a second until the MDNResponse post stores the receipt, which becomes
''' the reply's body and headers. Main must run first, since it creates siGlobs and the table.
''' </summary>
Public Class SILAS2Receiver

    ''' <summary>
    ''' Number of one-second polls ProcessPost makes for a receipt, so a partner waits at most about
    ''' 100 seconds plus the time of each lookup.
    ''' </summary>
    Private Const AS2_MDN_TIMEOUT_SECS As Integer = 100

    ' Key parts used to derive the MDN file encryption key (placeholders)
    Private Const MDN_KEY_PART1 As Long = 0
    Private Const MDN_KEY_PART2 As Long = 0
    Private Const MDN_KEY_PART3 As Long = 0
    Private Const MDN_KEY_PART4 As Long = 0
    Private Const MDN_KEY_PART5 As Long = 0

    ''' <summary>
    ''' Request context created by Main; every other method reads it, so none of them may be called
    ''' before Main has run InitGlobals.
    ''' </summary>
    Private siGlobs As SILGlobals
    Private objTran As T_Webpost2XML
    Private MyXML As String
    Private MyPath As String
    Private TempName As String
    Private TempValue As String
    Private TempInstID As String
    Private TempFolderID As String
    Private TempFolderName As String
    Private TempAddFolderIDs As String
    Private TempAddFolderNames As String
    Private RootFolder As String
    Private TempEmail As String
    Private TempLanguage As String
    Private PrimaryFolderID As String
    Private DestFolderIDs As New ArrayList
    Private UserName As String
    Private TrackingID As Integer
    Private MySQL As String
    Private ReferURL As String
    Private ReferIP As String
    Private PostIP As String
    Private PostAgent As String
    Private AppName As String
    Private FuncName As String
    Private FuncFrag As String
    ''' <summary>
    ''' Result code of the request, held as a String but set from and compared with integers: 40
    ''' maps to 200 OK in Main, while 30, 20 and 10 map to status 500 responses.
    ''' </summary>
    Private FuncError As String
    ''' <summary>
    ''' ErrorCode and ErrorString are shared by all methods; ProcessPost reads ErrorCode after the
    ''' wait to decide whether to delete the upload and Main reports ErrorString, so helpers clear
    ''' them after failures they only warn about.
    ''' </summary>
    Private ErrorString As String
    Private ErrorCode As Integer
    Private boolTemp As Boolean
    Private MyHTML As String
    Private errcode As Integer
    Private AgentBrand As String
    Private AgentVersion As String
    Private Comment As String
    Private FileSize As String
    Private OrigFileName As String
    Private MySubject As String
    Private MyMessage As String
    Private MyFileText As String
    Private MyResponseTime As String
    Private MyResponsePath As String
    Private RequestMessageID As String

    ''' <summary>
    ''' Chosen once per request in Main. Files under FilesBaseDir can be seen by any process sharing
    ''' that directory, while the application-state table lives in the memory of one application
    ''' instance.
    ''' </summary>
    Private bUseFSForMDNs As Boolean = False
    ''' <summary>
    ''' A new file system object from the factory on each call; ProcessPost uses it to open the
    ''' encrypted data file.
    ''' </summary>
    Private Function GetFileSystem() As IFileSystem
        Return siGlobs.FileSystemFactory.Create()
    End Function
    ''' <summary>
    ''' Registers a FileID as waiting for a receipt; ProcessPost passes "0", the value its polling
    ''' loop reads as not yet answered. Hashtable.Add throws on a duplicate key, so a FileID cannot
    ''' be registered twice while its entry exists.
    ''' </summary>
    Public Sub MDNAdd(ByVal FileID As String, ByVal MDN As String)
        Dim MyStartDate As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN").Add(FileID, MDN)
        ' Elapsed time is measured around the single table call and logged only above one second;
        ' MDNSet, MDNRemove, MDNContains and MDNGet repeat this pattern.
        Dim MySeconds As Double = DateTime.Now.Subtract(MyStartDate).TotalSeconds
        If MySeconds > 1 Then siGlobs.objDebug.Log(DebugLevels.dlComments, "MDNAdd took " & CStr(MySeconds) & " secs")
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "For AS2 FileID " & FileID & " added MDN of length " & Len(MDN) & "; tablesize now=" & siGlobs.MyApplicationState("FileToMDN").Keys.Count)
    End Sub
    ''' <summary>
    ''' File counterpart of MDNAdd: the empty FilePath.tmp file is the pending marker MDNContainsFS
    ''' looks for, and FilePath is where MDNSetFS later puts the encrypted receipt. Returns False
    ''' when either step fails, and ProcessPost then drops the upload.
    ''' </summary>
    Public Function MDNAddFS(ByVal FilePath As String) As Boolean
        Dim TempFilePath As String = FilePath & ".tmp"
        ' A receipt already at FilePath would be taken by MDNGetFS as this upload's answer, and
        ' File.Move in MDNSetFS throws when its target exists, so it is removed first; 40 is
        ' DeleteFileSecure's success result, as the log lines show.
        If File.Exists(FilePath) Then
            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNAddFS: Deleting existing MDN file " & FilePath)
            If 40 <> siGlobs.objUtility.DeleteFileSecure(FilePath, ErrorCode, ErrorString) Then
                siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNAddFS: Error deleting existing MDN file: " & ErrorCode & ": " & ErrorString)
                Return False
            End If
        End If
        Try
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNAddFS: Creating MDN temp file " & TempFilePath)
            ' File.Create makes a zero-length file, or truncates one left from before, and Close
            ' releases the handle at once so MDNSetFS can reopen it.
            File.Create(TempFilePath).Close()
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNAddFS: Successfully created MDN temp file")
        Catch ex As Exception
            siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNAddFS: Error creating MDN temp file: " & ex.ToString())
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Stores the receipt XML through the indexer, which replaces the "0" marker and, unlike Add,
    ''' does not throw for an existing key; MDNGet then returns a value other than "0", which ends
    ''' ProcessPost's wait.
    ''' </summary>
    Public Sub MDNSet(ByVal FileID As String, ByVal MDN As String)
        Dim MyStartDate As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN")(FileID) = MDN
        Dim MySeconds As Double = DateTime.Now.Subtract(MyStartDate).TotalSeconds
        If MySeconds > 1 Then siGlobs.objDebug.Log(DebugLevels.dlComments, "MDNSet took " & CStr(MySeconds) & " secs")
    End Sub
    ''' <summary>
    ''' Writes the receipt encrypted into the FilePath.tmp marker, then renames it to FilePath, so
    ''' MDNGetFS, which checks only FilePath, never sees a half-written file. The rename removes the
    ''' marker, so in this mode a FileID accepts one receipt. Returns False for an empty FileID or
    ''' any failed step.
    ''' </summary>
    Public Function MDNSetFS(ByVal FileID As String, ByVal FilePath As String, ByVal MDN As String) As Boolean
        Dim MyFS As FileStream = Nothing
        Dim boolGood As Boolean = True
        If FileID <> "" Then
            Dim TempFilePath As String = FilePath & ".tmp"
            Try
                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNSetFS: Opening MDN temp file " & TempFilePath)
                ' File.OpenWrite does not truncate; the marker made by MDNAddFS is empty, so the
                ' bytes are written from offset 0.
                MyFS = File.OpenWrite(TempFilePath)
            Catch ex As Exception
                boolGood = False
                siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNSetFS: Error opening MDN temp file for writing: " & ex.ToString())
            End Try

            If (boolGood AndAlso MyFS IsNot Nothing) Then
                Try
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNSetFS: Writing MDN to temp file " & TempFilePath)

                    ' The key string is CGKI.GKIS of the five MDN_KEY_PART constants followed by
                    ' GetOrg0Hash; MDNGetFS builds the same string to decrypt, so the two must
                    ' change together.
                    Dim MyEncryptedAS2 As String = CType(siGlobs.objSNIEncryption, SNIENCRYPTIONLib.ISNIEncryptionAPI).EncryptString(MDN, CGKI.GKIS(MDN_KEY_PART1, MDN_KEY_PART2, MDN_KEY_PART3, MDN_KEY_PART4, MDN_KEY_PART5) & siGlobs.GetOrg0Hash())
                    ' ISO-8859-1 maps each character from 0 to 255 to exactly one byte and back,
                    ' so MDNGetFS recovers the same string with GetString on these bytes.
                    MyFS.Write(System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(MyEncryptedAS2), 0, System.Text.Encoding.GetEncoding("iso-8859-1").GetByteCount(MyEncryptedAS2))
                Catch ex As Exception
                    boolGood = False
                    siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNSetFS: Error writing MDN to temp file: " & ex.ToString())
                End Try

                ' Close runs even after a failed write so the handle is released before the rename
                ' or delete that follows.
                Try
                    MyFS.Close()
                Catch ex As Exception
                    boolGood = False
                    siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNSetFS: Error closing MDN temp file: " & ex.ToString())
                End Try

                If boolGood Then
                    Try
                        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNSetFS: Renaming temp file to " & FilePath)
                        File.Move(TempFilePath, FilePath)
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNSetFS: Completed writing MDN to file: " & FilePath)
                    Catch ex As Exception
                        boolGood = False
                        siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNSetFS: Error renaming MDN file: " & ex.ToString())
                    End Try
                End If

                ' On any failure the temp file is deleted, which also removes the pending marker,
                ' so a retried MDNResponse for this FileID is answered as not pending.
                If Not boolGood Then
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNSetFS: Deleting orphaned temp file " & TempFilePath)
                    If 40 = siGlobs.objUtility.DeleteFileSecure(TempFilePath, ErrorCode, ErrorString) Then
                        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDNSetFS: Successfully deleted orphaned temp file")
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "MDNSetFS: Error deleting orphaned temp file: " & ErrorCode & ": " & ErrorString)
                        ' The cleanup warning is not the caller's error, so the shared fields are
                        ' cleared; Main would otherwise log it as the request's error.
                        ErrorCode = 0
                        ErrorString = ""
                    End If
                End If
            End If
        Else
            boolGood = False
            siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNSetFS: FileID is empty")
        End If
        Return boolGood
    End Function
    ''' <summary>
    ''' Drops the FileID's entry; Hashtable.Remove does nothing for an absent key, so ProcessPost
    ''' can call it whether or not a receipt arrived.
    ''' </summary>
    Public Sub MDNRemove(ByVal FileID As String)
        Dim MyStartDate As DateTime = DateTime.Now
        siGlobs.MyApplicationState("FileToMDN").Remove(FileID)
        Dim MySeconds As Double = DateTime.Now.Subtract(MyStartDate).TotalSeconds
        If MySeconds > 1 Then siGlobs.objDebug.Log(DebugLevels.dlComments, "MDNRemove took " & CStr(MySeconds) & " secs")
    End Sub
    ''' <summary>
    ''' Used by Main's MDNResponse branch to refuse receipts for FileIDs that are not waiting; a key
    ''' counts as present whether it holds "0" or an earlier receipt.
    ''' </summary>
    Public Function MDNContains(ByVal FileID As String) As Boolean
        Dim MyStartDate As DateTime = DateTime.Now
        Dim MyValue As Boolean = siGlobs.MyApplicationState("FileToMDN").Contains(FileID)
        Dim MySeconds As Double = DateTime.Now.Subtract(MyStartDate).TotalSeconds
        If MySeconds > 1 Then siGlobs.objDebug.Log(DebugLevels.dlComments, "MDNContains took " & CStr(MySeconds) & " secs")
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "For AS2 FileID " & FileID & " MDNContains=" & CStr(MyValue) & "; tablesize now=" & siGlobs.MyApplicationState("FileToMDN").Keys.Count)
        Return MyValue
    End Function

    ''' <summary>
    ''' Callers pass the .tmp marker path, not the receipt path, so True means MDNAddFS has run and
    ''' no receipt has yet been renamed into place.
    ''' </summary>
    Public Function MDNContainsFS(ByVal TempFilePath As String) As Boolean
        If File.Exists(TempFilePath) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns "0" while waiting and the receipt XML once MDNSet has run; the Hashtable indexer
    ''' yields Nothing for a missing key instead of throwing.
    ''' </summary>
    Public Function MDNGet(ByVal FileID As String) As String
        Dim MyStartDate As DateTime = DateTime.Now
        Dim MyValue As String = siGlobs.MyApplicationState("FileToMDN")(FileID)
        Dim MySeconds As Double = DateTime.Now.Subtract(MyStartDate).TotalSeconds
        If MySeconds > 1 Then siGlobs.objDebug.Log(DebugLevels.dlComments, "MDNGet took " & CStr(MySeconds) & " secs")
        Return MyValue
    End Function
    ''' <summary>
    ''' Polled by ProcessPost once a second. Returns "0" while no receipt file exists, matching the
    ''' in-memory marker, and an empty string for an empty FileID or a failed read. An existing file
    ''' is read, decrypted with the key MDNSetFS used, and then deleted in every case, so each
    ''' receipt is handed out once.
    ''' </summary>
    Public Function MDNGetFS(ByVal FileID As String, ByVal FilePath As String) As String

        Dim FileText As String = ""
        Dim MyFS As FileStream = Nothing
        Dim boolGood As Boolean = True
        If FileID <> "" Then
            If File.Exists(FilePath) Then

                Try
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNGetFS: Reading from MDN file " & FilePath)
                    MyFS = File.OpenRead(FilePath)
                Catch ex As Exception
                    boolGood = False
                    siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNGetFS: Error opening MDN file: " & ex.ToString())
                End Try
                If boolGood AndAlso MyFS IsNot Nothing Then
                    Dim MyLength As Int32 = CInt(MyFS.Length)
                    Dim MyTotal As Integer = 0
                    Dim MyCount As Int32 = -1
                    Dim FileBuf(MyLength - 1) As Byte
                    Try
                        ' Each Read may return fewer bytes than asked; MyTotal advances the write
                        ' offset and MyLength counts what is left, so the loop ends once every
                        ' byte of the file is in FileBuf.
                        Do
                            MyCount = MyFS.Read(FileBuf, MyTotal, MyLength)
                            If MyCount = 0 Then
                                MyTotal = CType(MyFS.Length, Integer)
                                Exit Do
                            End If
                            If MyCount > 0 Then
                                MyTotal += MyCount
                                MyLength -= MyCount
                            Else
                                Exit Do
                            End If
                        Loop While MyLength > 0
                    Catch ex As Exception
                        boolGood = False
                        siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNGetFS: Error reading from MDN file: " & ex.ToString())
                    End Try

                    ' Decryption runs only when the bytes read match the file length; otherwise
                    ' FileText stays empty, which ProcessPost reports as error 4501.
                    If boolGood AndAlso MyTotal = MyFS.Length Then
                        FileText = CType(siGlobs.objSNIEncryption, SNIENCRYPTIONLib.ISNIEncryptionAPI).DecryptString(System.Text.Encoding.GetEncoding("iso-8859-1").GetString(FileBuf), CGKI.GKIS(MDN_KEY_PART1, MDN_KEY_PART2, MDN_KEY_PART3, MDN_KEY_PART4, MDN_KEY_PART5) & siGlobs.GetOrg0Hash())
                        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNGetFS: Successfully retrieved MDN from file system")
                    Else
                        siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "MDNGetFS: Failed to retrieve MDN from file system")
                    End If
                    Try
                        MyFS.Close()
                    Catch ex As Exception
                        siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "MDNGetFS: Error closing MDN file: " & ex.ToString())
                    End Try
                End If
                ' The file is removed whether or not it could be read; an empty result then ends
                ' ProcessPost's wait with error 4501 rather than polling again.
                siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNGetFS: Deleting MDN file " & FilePath)
                If 40 = siGlobs.objUtility.DeleteFileSecure(FilePath, ErrorCode, ErrorString) Then
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "MDNGetFS: Successfully deleted MDN file from file system")
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "MDNGetFS: Error deleting MDN file: " & ErrorCode & ": " & ErrorString)
                    ' Clearing the fields stops ProcessPost, which deletes the upload when
                    ' ErrorCode is non-zero after the wait, from discarding an upload whose
                    ' receipt was read.
                    ErrorCode = 0
                    ErrorString = ""
                End If
            Else
                ' No file yet: "0" tells the polling loop to keep waiting.
                Return "0"
            End If
        End If

        Return FileText
    End Function
    ''' <summary>
    ''' Receives one AS2 upload: picks the institution from OrgID, finds or creates the partner
    ''' folder named by AS2-From, streams the raw request headers and body into an encrypted data
    ''' file, and finishes the upload record. When a synchronous receipt is requested it registers a
    ''' pending entry, waits for it, and puts the receipt into MyHTML and the response headers.
    ''' Returns 40 on success; Main answers other codes with status 500.
    ''' </summary>
    Public Function ProcessPost() As Integer
        Dim MyFileID As Integer
        Dim MyFolder As SILFolder
        Dim MyFileIDStr As String = String.Empty
        Dim MyMDNDir As String = String.Empty
        Dim MyMDNPath As String = String.Empty
        Dim boolNeedMDN As Boolean = False
        Dim MyFolderID As String
        Dim MyReceivedFileName As String
        Dim MyHeader As String
        Dim MyDescription As String
        Dim MyFileDataFilePath As DataFilePath
        Dim MySizeAllocated As Integer
        Dim MySizeReceived As Integer
        Dim TempString2 As String

        AppName = "AS2Receiver:"
        FuncName = AppName & "ProcessPost:"
        FuncError = 40
        ' The engine's default institution is used unless a valid OrgID query value replaces it
        ' below.
        TempInstID = siGlobs.objEngine.orgEngine.InstDefaultID()

        ReferURL = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
        ReferURL = SILUtility.XHTMLClean(ReferURL, True)
        ReferIP = siGlobs.MyRequest.ServerVariables("HTTP_REFERER")
        PostIP = siGlobs.objUser.IPAddress
        PostAgent = siGlobs.MyRequest.ServerVariables("HTTP_USER_AGENT")
        PostAgent = SILUtility.XHTMLClean(PostAgent, True)

        If (siGlobs.MyRequest.QueryString.Get("OrgID") IsNot Nothing) Then
            TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("OrgID"), True)
            If (TempName <> "") Then
                TempInstID = TempName
                ' OrgID must be numeric and match an Institutions row; any other non-empty value
                ' ends the request with 30, which Main answers with status 500 and this error
                ' text.
                If (IsNumeric(TempName) AndAlso siGlobs.objWrap.Exists("SELECT 1 FROM Institutions WHERE ID='" & TempInstID & "';", False)) Then
                    'valid
                Else
                    ' Unknown OrgID value supplied by the request
                    ErrorString = "Not a valid OrgID"
                    siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                    Return 30
                End If
            End If
        End If

        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Parameters:ReferURL=" & ReferURL & " ReferIP=" & ReferIP & " PostIP=" & PostIP & " PostAgent=" & PostAgent & " InstID=" & TempInstID & " ")

        ' set defaults for the import
        MyReceivedFileName = "AS2 Data"
        MyHeader = "AS2Data"
        MyDescription = ""
        MyFileDataFilePath = Nothing
        MySizeReceived = 0

        ' The rest of the request runs as the anonymous user of that institution, matching the
        ' "Anonymous" actor in the audit entry written later.
        siGlobs.objUser.ActAsAnonymousInInst(CInt(TempInstID))
        ' Get the MDN if specified, else check for a Tag query string
        TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("MDN"), True)
        If (TempName <> "") Then
            MyHeader = "MDN=" & TempName
            ' MyHeader has MDN= to match the posted values, otherwise recipients get confused
        Else
            ' Without an MDN value, a Tag query value becomes the upload's header text; with
            ' neither, "AS2Data" is kept.
            TempName = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("Tag"), True)
            If (TempName <> "") Then
                MyHeader = TempName
            End If
        End If

        ' The folder is located using the FROM header
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "AS2-From:" & siGlobs.MyRequest.Headers("AS2-From"))
        TempFolderName = siGlobs.MyRequest.Headers("AS2-From")
        ' If() turns a missing header into an empty string before Replace, and double quotes are
        ' stripped so a quoted name such as "PartnerA" and an unquoted PartnerA map to the same
        ' folder.
        TempFolderName = If(TempFolderName, "").Replace("""", Nothing)
        TempFolderName = SILUtility.XHTMLClean(TempFolderName, True)
        FuncFrag = FuncName & "Processing Folder Name '" & TempFolderName & "': "
        ' An empty name after cleaning means the post carries no usable AS2-From, so nothing is
        ' stored.
        If (TempFolderName = "") Then
            ErrorString = "Probably not a valid AS2 post"
            siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
            Return 30
        End If
        ' Partner folders are FolderType 28 rows in this institution with the cleaned name;
        ' apostrophes are doubled so the name stays one SQL string literal, and an empty result
        ' means no such folder.
        TempFolderID = siGlobs.objWrap.GetValue("SELECT ID FROM Folders WHERE InstID='" & TempInstID & "' AND FolderType=28 AND Name='" & TempFolderName.Replace("'", "''") & "'", "")
        If (TempFolderID = "") Then
            ' The folder does not exist.  Create it and its parents if necessary
            Dim RootAS2FolderID As String = siGlobs.objEngine.folderEngine.FolderCheckAddRootAS2Folder()
            If (RootAS2FolderID = "0") Then
                errcode = siGlobs.objEngine.ErrorCode
                ErrorString = "Unable to create ROOT AS2 folder: " & siGlobs.objEngine.ErrorDescription
                siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                FuncError = 20
                Return CInt(FuncError)
            End If

            Dim Reason As String = "WebPost folder created automatically for a new AS2 Partner"
            ' FolderAdd returns the new folder ID and 0 on failure; on success the ID is used
            ' exactly as a found one would be.
            TempFolderID = siGlobs.objEngine.folderEngine.FolderAdd(TempFolderName, 0, SILFolder.TypeAS2Partner, 31, "", Reason, True, RootAS2FolderID, True, False, False, 2, False)
            If (TempFolderID = 0) Then
                errcode = siGlobs.objEngine.ErrorCode
                ErrorString = "Unable to create folder " & TempFolderName & ": " & siGlobs.objEngine.ErrorDescription
                siGlobs.objDebug.Log(DebugLevels.dlComments, FuncFrag & ErrorString)
                FuncError = 20
                Return CInt(FuncError)
            End If
            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncFrag & "Created folder ID " & TempFolderID & " for name " & TempFolderName)
        End If

        ' Locate the folder - this is required to add the data
        MyFolderID = TempFolderID
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "FolderID:" & MyFolderID)
        MyFolder = New SILFolder
        ' The folder object is loaded here because FileStartOfUpload and every FileDelete below
        ' take it.
        MyFolder.RepopGivenFolder(siGlobs.objWrap, CInt(MyFolderID), -1)


        ' Add the communications log item into the DB
        ErrorCode = 0
        ' Create the text to go on the comms log
        TempString2 = siGlobs.MyRequest.ServerVariables("ALL_RAW") & vbCrLf
        ' Space reserved for the record: raw header text plus CRLF, plus the declared body length,
        ' since both go into the stored file; 498 header characters and a 2000-byte body reserve
        ' 500 + 2000 = 2500.
        MySizeAllocated = TempString2.Length + siGlobs.MyRequest.ContentLength
        ' Create the log item
        If (siGlobs.objEngine.fileUploadDownloadEngine.FileStartOfUpload(MyFolderID, PostAgent, AgentVersion, 5, 31, MyReceivedFileName, MySizeAllocated, MyHeader, PostIP, MyFileID, MyDescription, MyFileDataFilePath, MyFolder) = 40) Then
            ' continue if returned
            Dim MyCount As Integer = 0
            Dim boolGood As Boolean = True
            MyFileIDStr = MyFileID.ToString()
            Dim BytesRead As Integer
            Dim MyFileSystem As IFileSystem = GetFileSystem()
            ' The data file is addressed by institution, folder and the new file ID, so its
            ' location follows from the record just created.
            Dim MyDataFilePath As New DataFilePath(CInt(TempInstID), CInt(MyFolderID), MyFileIDStr)
            Try
                ' Using closes the encrypted stream even when a read or write throws; the raw
                ' headers go in first and the body after them, so the stored file holds the whole
                ' HTTP message.
                Using objImportStream As EncryptedStream = Encryption.OpenFileForEncryption(MyDataFilePath, MyFileSystem)
                    objImportStream.Write(siGlobs.objUtility.StrToBuf(TempString2), 0, TempString2.Length)
                    MySizeReceived = MySizeReceived + TempString2.Length
                    Dim FileBuf(4096) As Byte
                    Do
                        ' The body is copied in chunks of up to 4096 bytes until Read returns 0;
                        ' MySizeReceived sums header characters and body bytes for
                        ' FileEndUploadGood.
                        BytesRead = siGlobs.MyRequest.InputStream.Read(FileBuf, MyCount, 4096)
                        If BytesRead = 0 Then
                            Exit Do
                        End If
                        MySizeReceived = MySizeReceived + BytesRead
                        objImportStream.Write(FileBuf, 0, BytesRead)
                    Loop
                End Using
            Catch ex As Exception
                boolGood = False
                siGlobs.objDebug.Log(DebugLevels.dlWarning, FuncName & "Error writing AS/2 file: " & ex.Message)
                ErrorCode = 2700
                ErrorString = ex.Message
            End Try
            ' Check if the client broke the connection before transfer completed
            If (Not siGlobs.MyResponse.IsClientConnected) Then
                ' Log the file as being aborted
                FuncError = 30
                ErrorCode = 3201
                ErrorString = "The client disconnected before finishing the upload"
                siGlobs.objDebug.Log(DebugLevels.dlComments, FuncName & ErrorString)
                siGlobs.objEngine.fileEngine.FileDelete(MyFileIDStr, MyFolder, False, True)
                TrackingID = 0
                GoTo ProcessFinished
            End If

            ' if the import fails, delete the file
            If (Not boolGood) Then
                ' If something screwed up, remove the file
                siGlobs.objEngine.fileEngine.FileDelete(MyFileIDStr, MyFolder, False, True)
                TrackingID = 0
            End If


            If (boolGood) Then
                ' Disposition-Notification-To without Receipt-delivery-option asks for a
                ' synchronous receipt returned on this same HTTP response; otherwise boolNeedMDN
                ' stays False and the reply is plain.
                If (siGlobs.MyRequest.Headers("Disposition-notification-to") <> "" And siGlobs.MyRequest.Headers("Receipt-delivery-option") = "") Then
                    boolNeedMDN = True
                    ' The pending entry is registered before FileEndUploadGood, so an MDNResponse
                    ' post that arrives once the upload is finished finds the FileID pending
                    ' instead of being refused.
                    If bUseFSForMDNs Then
                        MyMDNDir = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN")
                        MyMDNPath = FileUtility.ConcatDirs(MyMDNDir, MyFileIDStr & ".mdn")
                        ' If the directory cannot be created no receipt could be waited for in
                        ' file mode, so the upload is abandoned.
                        If Not Directory.Exists(MyMDNDir) Then
                            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "AS2MDN directory doesn't exist. Creating directory...")
                            Try
                                System.IO.Directory.CreateDirectory(MyMDNDir)
                                siGlobs.objDebug.Log(DebugLevels.dlEveryCall, FuncName & "Successfully created directory " & MyMDNDir)
                            Catch ex As Exception
                                FuncError = 30
                                ErrorCode = 3201
                                ErrorString = "Failed to create the MDN folder"
                                siGlobs.objDebug.Log(DebugLevels.dlErrors, FuncName & "Error creating directory " & MyMDNDir & ": " & ex.ToString())
                                siGlobs.objEngine.fileEngine.FileDelete(MyFileIDStr, MyFolder, False, True)
                                TrackingID = 0
                                GoTo ProcessFinished
                            End Try
                        End If
                        If Not MDNAddFS(MyMDNPath) Then
                            FuncError = 30
                            ErrorCode = 3201
                            ErrorString = "Failed to create the MDN file"
                            siGlobs.objEngine.fileEngine.FileDelete(MyFileIDStr, MyFolder, False, True)
                            TrackingID = 0
                            GoTo ProcessFinished
                        End If
                    Else
                        ' The "0" value marks the FileID as waiting; if the key already exists
                        ' MDNAdd throws, and Main's handler answers with status 500.
                        MDNAdd(MyFileIDStr, "0")
                    End If
                End If
                ' FileEndUploadGood receives the counted size and the header text; any result
                ' other than 40 fails this request with 30 and the engine's error, and the receipt
                ' wait below is skipped.
                If (siGlobs.objEngine.fileUploadDownloadEngine.FileEndUploadGood(MyFileID, MyFolderID, MySizeReceived, "", MyReceivedFileName, MyHeader, "", False, 0, "", "", "", "", False, False) <> 40) Then
                    FuncError = 30
                    ErrorCode = siGlobs.objEngine.ErrorCode
                    ErrorString = siGlobs.objEngine.ErrorDescription
                    ' No MDN is waited for: let go of its entry or temp file.
                    If boolNeedMDN AndAlso bUseFSForMDNs Then File.Delete(MyMDNPath & ".tmp")
                    If boolNeedMDN AndAlso Not bUseFSForMDNs Then MDNRemove(MyFileIDStr)
                End If
            Else
                ' The copy failed and the file was already deleted above, so only the result code
                ' is set here.
                FuncError = 20
            End If

        Else
            FuncError = 30
            ErrorCode = 2700
            ErrorString = siGlobs.objEngine.ErrorDescription
        End If

        ' Only a fully stored upload reaches the header dump and the receipt wait.
        If (FuncError = 40) Then
            siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, FuncName & "Created AS2 FileID=" + MyFileIDStr)
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MDN:" & siGlobs.MyRequest.Headers("Receipt-delivery-option"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "AS2-To:" & siGlobs.MyRequest.Headers("AS2-To"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "MIME-Version:" & siGlobs.MyRequest.Headers("MIME-Version"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Disposition-Notification-To:" & siGlobs.MyRequest.Headers("Disposition-Notification-To"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Disposition-Notification-Options:" & siGlobs.MyRequest.Headers("Disposition-Notification-Options"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Content-Type:" & siGlobs.MyRequest.Headers("Content-Type"))
            siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "FileID=" + MyFileIDStr + "&ID=" & siGlobs.MyRequest.Headers("Message-Id"))

            If (boolNeedMDN) Then
                Dim ReceiptMsg As String = ""
                Dim MyMDN As String = ""
                Dim MyHeaders As String = ""
                Dim boolIsConnected As Boolean = True
                Dim i As Integer = 1
                ' Wait for the response
                Do
                    System.Threading.Thread.Sleep(1000)
                    If bUseFSForMDNs Then
                        ReceiptMsg = MDNGetFS(MyFileIDStr, MyMDNPath)
                    Else
                        ReceiptMsg = MDNGet(MyFileIDStr)
                    End If
                    boolIsConnected = siGlobs.MyResponse.IsClientConnected
                    If ReceiptMsg <> "0" OrElse boolIsConnected = False Then
                        Exit Do
                    End If
                    i += 1
                Loop While i <= AS2_MDN_TIMEOUT_SECS
                ' Outcomes are tested in order: disconnect, then the empty-string read failure,
                ' then a receipt; a value still "0" means the wait timed out.
                If Not boolIsConnected Then
                    FuncError = 30
                    ErrorCode = 3201
                    ErrorString = "The client disconnected while waiting for the MDN"
                    siGlobs.objDebug.Log(DebugLevels.dlComments, FuncName & ErrorString)
                ElseIf ReceiptMsg = "" Then
                    ' using the FS MDN lookup failed to locate the receipt
                    FuncError = 30
                    ErrorCode = 4501
                    ErrorString = "Failed to get MDN from the file system"
                    siGlobs.objDebug.Log(DebugLevels.dlComments, FuncName & ErrorString)
                ElseIf ReceiptMsg <> "0" Then
                    ' Main stores receipts as <Receipt><MDN>…</MDN><Headers>…</Headers></Receipt>;
                    ' +5 and +9 skip the opening tags. For "<Receipt><MDN>abc</MDN>", "<MDN>" is
                    ' at 9, the MDN starts at 14, and with "</MDN>" at 17 it is the 3 characters
                    ' "abc".
                    If ReceiptMsg.StartsWith("<Receipt>") Then
                        i = ReceiptMsg.IndexOf("<MDN>") + 5
                        MyMDN = ReceiptMsg.Substring(i, ReceiptMsg.IndexOf("</MDN>") - i)
                        i = ReceiptMsg.IndexOf("<Headers>") + 9
                        MyHeaders = ReceiptMsg.Substring(i, ReceiptMsg.IndexOf("</Headers>") - i)
                    Else
                        ' this shouldn't happen, but to be sure we have a fall back just in case
                        MyMDN = ReceiptMsg
                    End If
                    ' Receipt headers are copied one per line, split at the first colon so values
                    ' may contain colons; lines with no colon or an empty name are skipped, and
                    ' each value passes through CRLFClean before AddHeader.
                    If MyHeaders <> "" Then
                        Dim MyLine As String
                        Dim p As Integer = -1
                        Dim MyName As String
                        Dim MyValue As String
                        Dim MyLines() As String = MyHeaders.Split(vbLf)
                        For Each MyLine In MyLines
                            p = MyLine.IndexOf(":")
                            If (p <> -1) Then
                                ' separate out the name and values from the header, then clean them up and add them
                                MyName = Trim(MyLine.Substring(0, p))
                                MyValue = siGlobs.objUtility.CRLFClean(Trim(MyLine.Substring(p + 1)), True)
                                If MyName <> "" Then
                                    siGlobs.MyResponse.AddHeader(MyName, MyValue)
                                End If
                            End If
                        Next
                    Else
                        ' default headers to handle the receipt
                        siGlobs.MyResponse.AddHeader("AS2-To", siGlobs.objUtility.CRLFClean(siGlobs.MyRequest.Headers("AS2-From"), True))
                        ' From and To are swapped relative to the request because the receipt
                        ' travels back to the sender.
                        siGlobs.MyResponse.AddHeader("AS2-From", siGlobs.objUtility.CRLFClean(siGlobs.MyRequest.Headers("AS2-To"), True))
                        siGlobs.MyResponse.AddHeader("Subject", "Message Disposition Notification")
                        siGlobs.MyResponse.AddHeader("Content-Description", "MIME Message")
                        siGlobs.MyResponse.AddHeader("AS2-Version", "1.1")
                        ' The boundary is the MDN text from character 4 to the next CRLF: for an
                        ' MDN that begins CR, LF, "--XYZ", CR, LF, characters 0 to 3 are CR, LF
                        ' and the two dashes, the next CRLF is at 7, and the boundary is "XYZ".
                        Dim MyBoundary As String = MyMDN.Substring(4, MyMDN.IndexOf(vbCrLf, 4) - 4)
                        MyBoundary = siGlobs.objUtility.CRLFClean(MyBoundary, True)
                        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "Boundary:" & MyBoundary)
                        ' The Content-Type depends only on whether
                        ' Disposition-Notification-Options was sent: absent gives
                        ' multipart/report, present gives multipart/signed with SHA-1, both
                        ' carrying the boundary found above.
                        If siGlobs.MyRequest.Headers("Disposition-Notification-Options") = "" Then
                            siGlobs.MyResponse.AddHeader("Content-Type", "multipart/report; report-type=disposition-notification; boundary=""" & MyBoundary & """")
                        Else
                            siGlobs.MyResponse.AddHeader("Content-Type", "multipart/signed; protocol=""application/pkcs7-signature""; micalg=sha1; boundary=""" & MyBoundary & """")
                        End If
                    End If
                    ' The receipt becomes the response body; clearing the error fields marks the
                    ' request as good for the audit entry, the delete check and the Content-Length
                    ' below.
                    MyHTML = MyMDN
                    ErrorCode = 0
                    ErrorString = ""
                Else
                    siGlobs.objDebug.Log(DebugLevels.dlComments, FuncName & "MDN Response timeout. Deleting FileID:" & MyFileIDStr)
                    ' Timeout: the error code 4500 makes the check below delete the upload, and
                    ' the message names the FileID for the audit entry.
                    FuncError = siGlobs.objUtility.WorseOf(FuncError, 30)
                    ErrorCode = 4500
                    ErrorString = "MDN for FileID " & MyFileIDStr & " not received in time"

                End If
                ' Generate an audit log for the upload
                siGlobs.objEngine.LogAuditLong(AuditLogActions.File.Upload, TempInstID, "Anonymous", MyFolderID, "AS2/" & TempFolderName, MyFileIDStr, MyHeader, "", "", PostIP, ErrorCode, "", "", "", "", ErrorString, "", "", "", 0, "", "", "", "")
                ' Any error left after the wait deletes the upload, so an upload whose receipt was
                ' not delivered is not kept.
                If ErrorCode <> 0 Then
                    siGlobs.objEngine.fileEngine.FileDelete(MyFileIDStr, MyFolder, True, True)
                End If
                ' In memory mode the entry is always removed here; in file mode MDNGetFS has
                ' already deleted any receipt file it read.
                If Not bUseFSForMDNs Then
                    MDNRemove(MyFileIDStr)
                End If
                ' Content-Length is the character count of MyHTML, set only when a receipt is
                ' being returned.
                If ErrorCode = 0 Then siGlobs.MyResponse.AddHeader("Content-Length", CStr(MyHTML.Length))
            Else
                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, FuncName & "No response reqeusted")
            End If

        End If

' Reached normally and by the GoTo jumps for disconnects and receipt-store failures, which skip
' the wait; FuncError is converted back to an integer for Main.
ProcessFinished:
        Return CInt(FuncError)

    End Function


    ''' <summary>
    ''' Entry point for each HTTP request: builds siGlobs, chooses the receipt store, then routes
    ''' POSTs; a raw URL containing "MDNResponse" stores a receipt for the FileID query value, and
    ''' any other POST is an upload for ProcessPost. Other methods get 405, and the result code sets
    ''' the status and body written at the end.
    ''' </summary>
    Public Sub Main(ByRef parmRequest As HttpRequest, ByRef parmResponse As HttpResponse, ByRef parmSession As HttpSessionState, ByRef parmApplicationState As HttpApplicationState)
        Dim MyFilePath As String = String.Empty
        Dim MyFileID As String
        siGlobs = New SILGlobals
        siGlobs.InitGlobals(parmRequest, parmResponse, parmSession, parmApplicationState)
        LogUtility.Logger = siGlobs.objDebug
        siGlobs.InitVariables(True)

        MyHTML = ""
        FuncError = 40

        Try
            Dim systemMode As Integer = 0
            ' AndAlso binds tighter than OrElse, so file mode is chosen when ResiliencyNode parses
            ' to a number above 0 or the ForceFileSystemAS2MDN setting is "1"; an exception from
            ' the setting lookup leaves memory mode in place.
            If Integer.TryParse(siGlobs.ResiliencyNode, systemMode) AndAlso systemMode > 0 _
                OrElse "1" = RegUtility.GetSILRegValue("ForceFileSystemAS2MDN") Then
                bUseFSForMDNs = True
            End If
        Catch ex As Exception 'Regkey doesn't exist
        End Try

        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "-------------------- AS2Receiver.aspx starting -------------")
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Method:" & siGlobs.MyRequest.ServerVariables.Get("REQUEST_METHOD"))
        ' The table is created once per application as a synchronized Hashtable so concurrent
        ' requests can add and read entries; it is created in file mode too.
        If (siGlobs.MyApplicationState IsNot Nothing AndAlso siGlobs.MyApplicationState("FileToMDN") Is Nothing) Then
            siGlobs.MyApplicationState("FileToMDN") = Hashtable.Synchronized(New Hashtable)
            siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "AS2Receiver: Created new FileToMDN table")

        End If

        Try
            If (siGlobs.MyRequest.ServerVariables.Get("REQUEST_METHOD") = "POST") Then
                siGlobs.MyResponse.AddHeader("Content-Type", "text/xml")
                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "URL:" & siGlobs.MyRequest.RawUrl)
                ' Binary InStr is case-sensitive, so only the exact text "MDNResponse" in the raw
                ' URL selects the receipt branch.
                If InStr(siGlobs.MyRequest.RawUrl, "MDNResponse", CompareMethod.Binary) = 0 Then
                    FuncError = ProcessPost()
                Else
                    Dim TempResponse As String
                    Dim boolGood As Boolean
                    Dim objReadXML As XmlReader
                    Dim ResponseMDN As String
                    Dim ResponseHeaders As String
                    siGlobs.MyResponse.AddHeader("Content-Type", "text/xml")
                    ' 1st stage: get the fileID
                    MyFileID = SILUtility.XHTMLClean(siGlobs.MyRequest.QueryString.Get("FileID"), True)
                    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "AS2Receiver: got MDNResponse FileID=" + MyFileID)
                    If (MyFileID = "") Then
                        MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>No FileID</ErrorDescription></siLockResponse>"
                    Else
                        ' get the MDN xml
                        Dim MyExists As Boolean = False
                        ' Pending is checked in the same store ProcessPost wrote to: the .tmp
                        ' marker in file mode, the table key otherwise; this path must name the
                        ' same FilesBaseDir\AS2MDN\<FileID>.mdn file ProcessPost built.
                        If bUseFSForMDNs Then
                            MyFilePath = FileUtility.ConcatDirs(SystemSettings.FilesBaseDir, "AS2MDN", MyFileID & ".mdn")
                            MyExists = MDNContainsFS(MyFilePath & ".tmp")
                        Else
                            MyExists = MDNContains(MyFileID)
                        End If
                        If MyExists Then
                            ' read the MDN xml
                            objReadXML = ValvoVex.DMZ.Core.Xml.GetSafeNonValidatingXmlReader(siGlobs.MyRequest.InputStream)
                            objReadXML.MoveToContent()

                            boolGood = True

                            ResponseMDN = ""
                            ResponseHeaders = ""
                            Do While objReadXML.Read
                                If objReadXML.NodeType = XmlNodeType.Element Then
                                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "Node:" & objReadXML.Name)
                                    If (objReadXML.Name = "MDN") Then
                                        objReadXML.Read()
                                        ResponseMDN = objReadXML.Value.Replace(vbLf, vbCrLf)
                                        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ResponseMDN:" & Left(ResponseMDN, 50))
                                    ElseIf (objReadXML.Name = "ReceiptHeaders") Then
                                        objReadXML.Read()
                                        ResponseHeaders = objReadXML.Value()
                                        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "ResponseHeaders:" & Left(ResponseHeaders, 50))
                                    End If
                                End If
                            Loop

                            ' A receipt is stored only when an MDN element had text; its headers
                            ' may be empty, and ProcessPost then builds default headers.
                            If (ResponseMDN <> "") Then
                                TempResponse = "<Receipt><MDN>" & ResponseMDN & "</MDN><Headers>" & ResponseHeaders & "</Headers></Receipt>"
                                If bUseFSForMDNs Then
                                    boolGood = MDNSetFS(MyFileID, MyFilePath, TempResponse)

                                Else
                                    ' The memory store reports no failure, so boolGood stays True
                                    ' from above.
                                    MDNSet(MyFileID, TempResponse)

                                End If
                                ' Failures go into the XML body with ErrorCode 100 while FuncError
                                ' stays 40, so the poster still gets HTTP 200 and must read the
                                ' body.
                                If boolGood Then
                                    MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>0</ErrorCode><ErrorDescription></ErrorDescription></siLockResponse>"
                                Else
                                    ErrorString = "Failed to write MDN to file system for FileID " & MyFileID
                                    MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"
                                End If
                            Else
                                ErrorString = "Failed to locate an MDN in the request"
                                MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"

                            End If
                        Else
                            ErrorString = "FileID " & MyFileID & " not pending"
                            MyHTML = "<?xml version=""1.0""?><siLockResponse><ErrorCode>100</ErrorCode><ErrorDescription>" & ErrorString & "</ErrorDescription></siLockResponse>"
                        End If
                    End If
                    siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "AS2Receive.aspx returning: " + MyHTML)
                End If
            Else
                'We indicate that this method is not allowed and only POST can go through
                ErrorString = "Method not Supported"
                MyHTML = ErrorString
                siGlobs.MyResponse.StatusCode = 405
            End If

            ' Maps the result code to the response: 40 keeps MyHTML or sends "200 OK" when nothing
            ' was set, 30 shows ErrorString, and 20 and 10 send fixed texts, all three with status
            ' 500.
            Select Case FuncError
                Case 40
                    If (MyHTML = "") Then
                        MyHTML = "200 OK"
                    End If
                Case 30
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 User Error: " & ErrorString
                Case 20
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 Consistency Error"
                Case 10
                    siGlobs.MyResponse.StatusCode = 500
                    MyHTML = "500 Catastrophic Error"
            End Select
            If (ErrorString <> "") Then
                siGlobs.objDebug.Log(DebugLevels.dlComments, "AS2Receiver got error " & ErrorString)
            End If

        Catch ex As Exception
            ' Any exception from either branch ends here with status 500; the exception message
            ' and stack trace are added only when ShowSystemErrorMessages is set, each passed
            ' through XHTMLClean.
            siGlobs.MyResponse.StatusCode = 500
            MyHTML = "<p>Sorry, an error has occurred.  See the debug log for details.</p>"
            If siGlobs.ShowSystemErrorMessages Then
                MyHTML += "<p><tt>" & SILUtility.XHTMLClean(ex.Message, True) & "</tt></p>"
                MyHTML += "<p><pre>" & SILUtility.XHTMLClean(ex.StackTrace, True) & "</pre></p>"
            End If
            siGlobs.objDebug.Log(DebugLevels.dlErrors, "SILAS2Receiver caught exception:")
            siGlobs.objDebug.Log(DebugLevels.dlErrors, ex.Message)
            siGlobs.objDebug.Log(DebugLevels.dlErrors, ex.StackTrace)
        End Try

        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "AS2Receiver Return:" & FuncError)
        siGlobs.objDebug.Log(DebugLevels.dlEveryCall, "------ AS2Receiver exiting -----")
        siGlobs.CleanupVariables()
        ' The body is written last, after logging and cleanup, so every branch above only needs to
        ' set MyHTML.
        siGlobs.MyResponse.Write(MyHTML)

    End Sub


End Class
