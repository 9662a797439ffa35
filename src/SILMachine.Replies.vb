' Builds the XML replies that SILMachine returns, each with a siLockResponse root holding
' ErrorCode and ErrorDescription. Successful downloads also get a Payload element with the file
' contents encoded as base64. Each download machine calls the file engine first and then reads the
' engine's ErrorCode and ErrorDescription to build the skeleton, so the engine call must come
' before the reply is built. FileGetDetailsMachine returns plain text and sets the class's own
' error fields when the lookup fails. InterfaceIsAllowed restricts interface codes 3 and 4 through
' a feature check and an organization field.
Option Explicit On

Imports System
Imports System.Xml
Imports System.IO
Imports System.Text

Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.Core


Partial Public Class SILMachine

#Region "Properties"

#End Region

#Region "Functions"

  ''' <summary>
  ''' Builds the reply as a DOM. Assigning InnerText escapes markup in the code and description, and
  ''' MyErrDesc is only read even though it is passed ByRef.
  ''' </summary>
  Public Function MakeXMLReplySkeleton(ByVal MyErrCode As String,
                                       ByRef MyErrDesc As String
                                      ) As XmlDocument

    Dim MyXMLReply As XmlDocument = New XmlDocument()
    Dim MyXMLElem As XmlElement

    ' DocumentElement is still Nothing here, so InsertBefore with a Nothing reference node appends
    ' the declaration to the empty document, ahead of the root added next.
    MyXMLReply.InsertBefore(MyXMLReply.CreateXmlDeclaration("1.0", OutputEncoding.WebName, Nothing), MyXMLReply.DocumentElement)

    Dim MyXMLRoot As XmlElement = MyXMLReply.CreateElement("siLockResponse")
    MyXMLReply.AppendChild(MyXMLRoot)

    MyXMLElem = MyXMLReply.CreateElement("ErrorCode")
    MyXMLElem.InnerText = MyErrCode
    MyXMLRoot.AppendChild(MyXMLElem)

    MyXMLElem = MyXMLReply.CreateElement("ErrorDescription")
    MyXMLElem.InnerText = MyErrDesc
    MyXMLRoot.AppendChild(MyXMLElem)

    Return MyXMLReply

  End Function ' MakeXMLReplySkeleton()

  ''' <summary>
  ''' Builds the same reply shape as text, without a DOM. The error code is appended as given, while
  ''' the description goes through SILUtility.XHTMLClean.
  ''' </summary>
  Public Function MakeEmptyXMLReply(ByVal MyErrCode As String,
                                    ByVal MyErrDesc As String
                                   ) As String

    Dim MyString As New Text.StringBuilder

    MyString.Append("<?xml version=""1.0"" encoding=""" & OutputEncoding.WebName & """?>" & vbCrLf)
    MyString.Append("<siLockResponse>")

    MyString.Append("<ErrorCode>" & MyErrCode & "</ErrorCode>")
    MyString.Append("<ErrorDescription>" & SILUtility.XHTMLClean(MyErrDesc, True) & "</ErrorDescription>")

    MyString.Append("</siLockResponse>")

    Return MyString.ToString()

  End Function ' MakeEmptyXMLReply()

#End Region

#Region "MACHINES"

#Region " BundleDownloadMachine "

  ''' <summary>
  ''' The Boolean from FileINLISTReadBuffer only sets the level of the closing "End" log entry.
  ''' Whether a Payload is added depends on objEngine.ErrorCode being 0 after the call.
  ''' </summary>
  Function BundleDownloadMachine(ByRef FileID() As String,
                                 ByVal FileIDSize As Integer,
                                 ByVal MyFormat As String
                                ) As XmlDocument

    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "BundleDownloadMachine: Start, FileIDSize=" & FileIDSize)

    Dim MyFileContents As String = String.Empty

    Dim MyFormatNumber As Double = CDbl(MyFormat)

    Dim MyXMLReply As XmlDocument

    Dim LogCode As Integer

    If (siGlobs.objEngine.fileEngine.FileINLISTReadBuffer(FileID, FileIDSize, MyFormat, siGlobs.AgentBrand, siGlobs.AgentVersion, RemoteIP, MyFileContents)) Then
      LogCode = DebugLevels.dlMoreInfo

    Else
      LogCode = DebugLevels.dlWarning

    End If

    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "BundleDownloadMachine: Done with FileINLISTReadBuffer")

    ' The engine's error state must be read after the buffer read so the reply reflects that call.
    MyXMLReply = MakeXMLReplySkeleton(siGlobs.objEngine.ErrorCode, siGlobs.objEngine.ErrorDescription)
    siGlobs.objDebug.Log(DebugLevels.dlMoreInfo, "BundleDownloadMachine: Done with MakeXMLReplySkeleton; siGlobs.objEngine.ErrorCode=" & siGlobs.objEngine.ErrorCode)

    If (siGlobs.objEngine.ErrorCode = 0) Then

      Dim XMLRoot As XmlElement = MyXMLReply.DocumentElement

      Dim XMLPayload As XmlElement = MyXMLReply.CreateElement("Payload")
      XMLRoot.AppendChild(XMLPayload)

      Dim FileContents As XmlElement = MyXMLReply.CreateElement("FileContents")
      FileContents.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")
      ' Marks FileContents as bin.base64 in the Microsoft datatypes namespace declared on the
      ' previous line, so readers know to decode the text.
      FileContents.SetAttribute("dt", "urn:schemas-microsoft-com:datatypes", "bin.base64")
      FileContents.InnerText = SILUtility.MakeBase64String(MyFileContents)
      XMLPayload.AppendChild(FileContents)
    End If

    siGlobs.objDebug.Log(LogCode, "BundleDownloadMachine: End")
    Return MyXMLReply

  End Function ' BundleDownloadMachine

#End Region

#Region " FileDownloadMachine "

  Function FileDownloadMachine(ByVal FileID As String,
                               ByRef MyFormat As String
                              ) As XmlDocument

    Dim MyFileContents As String = String.Empty
    Dim MyRawString As String = String.Empty
    Dim MakeDOSText As Boolean

    ' The format string is compared numerically, so "31" or "31.0" turns on DOS text and "30" does
    ' not; a non-numeric format makes CDbl throw before any file is read.
    MakeDOSText = (CDbl(MyFormat) = 31)

    Dim MyXMLReply As XmlDocument

    Dim IncludeChildren As Boolean = True
    Dim MyFile As New SILFile()
    ' Loads the file record so that its MiscBitField can choose the character encoding handed to
    ' FileReadRaw.
    MyFile.RepopGivenFile(siGlobs, FileID)

    Dim MyEncoding As Text.Encoding = siGlobs.objUtility.MiscBitFieldToCharset(MyFile.MiscBitField)
    ' MyFileContents is the value that gets base64-encoded into the payload when the engine
    ' reports no error.
    siGlobs.objEngine.fileEngine.FileReadRaw(FileID, siGlobs.AgentBrand, siGlobs.AgentVersion, RemoteIP, MyRawString, MakeDOSText, MyEncoding, MyFileContents, IncludeChildren, -1)
    MyXMLReply = MakeXMLReplySkeleton(siGlobs.objEngine.ErrorCode, siGlobs.objEngine.ErrorDescription)

    If (siGlobs.objEngine.ErrorCode = 0) Then

      Dim XMLRoot As XmlElement = MyXMLReply.DocumentElement

      Dim XMLPayload As XmlElement = MyXMLReply.CreateElement("Payload")
      XMLRoot.AppendChild(XMLPayload)

      Dim FileContents As XmlElement = MyXMLReply.CreateElement("FileContents")
      FileContents.SetAttribute("xmlns:dt", "urn:schemas-microsoft-com:datatypes")
      FileContents.SetAttribute("dt", "urn:schemas-microsoft-com:datatypes", "bin.base64")
      FileContents.InnerText = SILUtility.MakeBase64String(MyFileContents)
      XMLPayload.AppendChild(FileContents)
    End If

    Return MyXMLReply

  End Function ' FileDownloadMachine

#End Region

#Region " FileGetDetailsMachine "

  ''' <summary>
  ''' Returns a File tag built from the details dictionary, or an empty string when the lookup
  ''' fails. On failure it sets ErrorCode to 2058 and a localized message that includes FileID.
  ''' </summary>
  Function FileGetDetailsMachine(ByVal FileID As String
                                ) As String

    Dim myHash As SILDictionary(Of String, String) = Nothing
    Dim FileInfo As String = ""
    Dim WasFound As Boolean = False

    If (siGlobs.objEngine.fileEngine.FileGetDetailsHashtable(FileID, myHash)) Then
      WasFound = True

      ' Have to convert the Hashtable into an XML Tag
      '
      FileInfo = SILUtility.MakeTag("File", siGlobs.objUtility.HashTable2XML(myHash))
    End If

    If (Not WasFound) Then
      ErrorCode = 2058
      ErrorDescription = siGlobs.objI11N.GetMsg(60023, FileID)
      FileInfo = ""
    End If

    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, "FileGetDetailsMachine ret '" & FileInfo & "'")

    Return FileInfo

  End Function ' FileGetDetailsMachine

#End Region

#End Region

#Region "Utility Functions"

  ''' <summary>
  ''' Interface codes other than 3 and 4 are always allowed. Codes 3 and 4 are refused when feature
  ''' 9 is invalid or when the organization's MessageUI field equals 2; for example, code 4 with a
  ''' valid feature and MessageUI 1 returns True.
  ''' </summary>
  Function InterfaceIsAllowed(ByVal InterfaceCode As Integer) As Boolean
    If SILUtility.InList(InterfaceCode, 3, 4) Then
      If (Not siGlobs.objUtility.FeatureIsValid(9)) Then
        Return False
      Else
        If (siGlobs.objEngine.orgEngine.InstGetField(CInt(siGlobs.OrgID), "MessageUI") = 2) Then
          Return False
        End If
      End If
    End If
    Return True
  End Function

#End Region

End Class ' SILMachine
