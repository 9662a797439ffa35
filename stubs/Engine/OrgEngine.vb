' STAND-IN for the product's organisation sub-engine (objEngine.orgEngine), which is not part of
' this code: the organisations (institutions table) and their host permits (hostpermits table).
Namespace ValvoVex.DMZ.ClassLib

  Partial Public Class SILEngine
    Private m_orgEngine As OrgEngine
    Public ReadOnly Property orgEngine As OrgEngine
      Get
        If m_orgEngine Is Nothing Then m_orgEngine = New OrgEngine(Me, siGlobs)
        Return m_orgEngine
      End Get
    End Property
  End Class

  Partial Public Class OrgEngine
    Inherits SubEngine

    Public Sub New(parentEngine As SILEngine, globals As SILGlobals)
      MyBase.New(parentEngine, globals)
    End Sub

    Public Function InstDefaultID() As String
      Return CStr(If(Wrap.Scalar("SELECT ID FROM institutions WHERE DefaultInst=1"), "0"))
    End Function

    ''' <summary>The organisation's ID when it exists, else the default organisation's.</summary>
    Private Function InstOrDefault(instID As Object) As String
      If IsNumeric(instID) AndAlso Wrap.Scalar("SELECT ID FROM institutions WHERE ID=@p0", CInt(instID)) IsNot Nothing Then Return CStr(CInt(instID))
      Return InstDefaultID()
    End Function

    ''' <summary>One column of an organisation's row; Nothing when there is no such row or column.</summary>
    Public Function InstGetField(instID As Integer, field As String) As Object
      If Not Text.RegularExpressions.Regex.IsMatch(If(field, ""), "^\w+$") Then Return Nothing
      Dim table As DataTable = Wrap.Query("SELECT * FROM institutions WHERE ID=@p0", instID)
      If table.Rows.Count = 0 OrElse Not table.Columns.Contains(field) Then Return Nothing
      Dim value As Object = table.Rows(0)(field)
      Return If(TypeOf value Is DBNull, Nothing, value)
    End Function

    ''' <summary>The security banner shown before sign-on (0: the default organisation's).</summary>
    Public Function InstGetDefaultInstSecInfo(instID As Integer) As String
      Return CStr(If(Wrap.Scalar("SELECT SecBanner FROM institutions WHERE ID=@p0", CInt(InstOrDefault(instID))), ""))
    End Function

    Public Function InstGetIDFromHostname(hostname As String) As String
      Return CStr(If(Wrap.Scalar("SELECT ID FROM institutions WHERE Hostname<>'' AND Hostname=@p0", If(hostname, "")), ""))
    End Function

    ''' <summary>&lt;Org&gt; with what a client may see before sign-on ("" or unknown: the default organisation).</summary>
    Public Function InstGetInstPublicInfoXML(instID As String, doc As XmlDocument, lang As String) As XmlNode
      Dim table As DataTable = Wrap.Query("SELECT ID, Name, Hostname, AllowPassChangeRequests, MOTD, LangOrgDefault FROM institutions WHERE ID=@p0", CInt(InstOrDefault(instID)))
      Dim org As XmlElement = doc.CreateElement("Org")
      If table.Rows.Count = 0 Then Return org
      For Each col As DataColumn In table.Columns
        Dim item As XmlElement = doc.CreateElement(col.ColumnName)
        item.InnerText = SILDBWrap.MakeNonNull(table.Rows(0)(col), "")
        If col.ColumnName = "LangOrgDefault" AndAlso Not String.IsNullOrEmpty(lang) Then item.InnerText = lang
        org.AppendChild(item)
      Next
      Return org
    End Function

    ''' <summary>&lt;SAMLEntities&gt; with the loaded organisation's identity providers (InstGetSAMLEntities), a client's sign-on choices.</summary>
    Public Function InstGetSAMLEntitiesXML(includeSP As Boolean, enabledOnly As Boolean, doc As XmlDocument) As XmlNode
      Dim list As XmlElement = doc.CreateElement("SAMLEntities")
      For Each idp As Authentication.Federated.IdPInformation In InstGetSAMLEntities(includeSP, enabledOnly).OfType(Of Authentication.Federated.IdPInformation)()
        list.AppendChild(idp.ToXML(doc, False))
      Next
      Return list
    End Function

    ''' <summary>The organisations: ID, Name, Hostname, DefaultInst, filtered on the name.</summary>
    Public Function InstListQuick(filter As String, sortColumn As String, sortOrder As String, s4 As String) As String
      Dim sql As String = "SELECT ID, Name, Hostname, DefaultInst FROM institutions"
      If Not String.IsNullOrEmpty(filter) Then sql &= " WHERE Name LIKE @p0"
      sql &= " ORDER BY " & If(LCase(sortColumn) = "id", "ID", "Name") & If(LCase(sortOrder) = "desc", " DESC", " ASC")
      Return UserEngine.TableXml(Wrap.Query(sql, "%" & filter & "%"), "Orgs", "Org")
    End Function

    Private Function SetColumn(instID As Object, column As String, value As Object) As Boolean
      If Not IsNumeric(instID) OrElse Wrap.Scalar("SELECT ID FROM institutions WHERE ID=@p0", CInt(instID)) Is Nothing Then
        Return Fail(2850, "Unknown organization '" & CStr(instID) & "'.")
      End If
      Wrap.Execute("UPDATE institutions SET " & column & "=@p1 WHERE ID=@p0", CInt(instID), value)
      Return True
    End Function

    Public Function InstChangeMOTD(instID As String, motd As String) As Boolean
      Return SetColumn(instID, "MOTD", If(motd, ""))
    End Function

    Public Function InstChangeScheme(instID As String, schemeID As String) As Boolean
      If Not IsNumeric(schemeID) OrElse Wrap.Scalar("SELECT ID FROM schemes WHERE ID=@p0", CInt(schemeID)) Is Nothing Then Return Fail(2850, "Unknown scheme '" & schemeID & "'.")
      Return SetColumn(instID, "SchemeID", CInt(schemeID))
    End Function

    Private Shared ReadOnly Settings As String() = {"Name", "Hostname", "SecBanner", "MOTD", "LangOrgDefault", "AllowPassChangeRequests", "Authmethod", "MessageUI",
      "PassLength", "PassStrength", "TempUserOpts", "DefaultHomeFolderPath", "DefaultFTPCertRequired", "DefaultSSHCertRequired"}

    ''' <summary>Sets up to three settings given as name, value pairs.</summary>
    Public Function InstChangeSettings(instID As Integer, name1 As String, value1 As String, name2 As String, value2 As String, name3 As String, value3 As String) As Boolean
      Dim pairs As String() = {name1, value1, name2, value2, name3, value3}
      For i As Integer = 0 To 4 Step 2
        If String.IsNullOrEmpty(pairs(i)) Then Continue For
        Dim column As String = Array.Find(Settings, Function(s) String.Equals(s, pairs(i), StringComparison.OrdinalIgnoreCase))
        If column Is Nothing Then Return Fail(2850, "Unknown setting '" & pairs(i) & "'.")
        If Not SetColumn(instID, column, If(pairs(i + 1), "")) Then Return False
      Next
      Return True
    End Function

#Region "Host permits"

    ''' <summary>
    ''' Adds a host permit of the caller's organisation: permitID (kind of access the rule is
    ''' for), host (IP, range or host name), rule (0 deny, 1 allow, 2 allow and add folders),
    ''' priority (lowest first; empty = last), comment.
    ''' </summary>
    Public Function InstAddHostAccess(permitID As String, host As String, rule As String, priority As String, comment As String, s6 As String) As String
      If String.IsNullOrEmpty(host) OrElse Not IsNumeric(rule) Then Return Fail(2850, "A host permit needs a host and a rule.")
      Dim inst As Integer = siGlobs.objUser.InstID
      If Not IsNumeric(priority) Then priority = CStr(If(Wrap.Scalar("SELECT MAX(Priority) + 1 FROM hostpermits WHERE InstID=@p0 AND PermitID=@p1", inst, Val(permitID)), 1))
      Return CStr(Wrap.Insert("INSERT INTO hostpermits (InstID, PermitID, Host, Rule, Priority, Comment) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                              inst, CInt(Val(permitID)), host.Trim(), CInt(rule), CInt(priority), If(comment, "")))
    End Function

    Public Function InstDeleteHostAccess(permitID As String, id As String) As Boolean
      If Wrap.Execute("DELETE FROM hostpermits WHERE ID=@p0 AND InstID=@p1 AND PermitID=@p2", Val(id), siGlobs.objUser.InstID, Val(permitID)) = 0 Then
        Return Fail(2850, "No host permit '" & id & "'.")
      End If
      Return True
    End Function

    Public Function InstListHostAccess(permitID As String, scope As String) As String
      Dim sql As String = "SELECT ID, PermitID, Host, Rule, Priority, Comment FROM hostpermits WHERE InstID=@p0"
      If scope <> "all" OrElse IsNumeric(permitID) Then sql &= " AND PermitID=@p1"
      Return UserEngine.TableXml(Wrap.Query(sql & " ORDER BY PermitID, Priority", siGlobs.objUser.InstID, Val(permitID)), "HostPermits", "HostPermit")
    End Function

    ''' <summary>Swaps the priorities of two host permits.</summary>
    Public Function InstSwapHostAccess(permitID As String, id1 As String, id2 As String) As Boolean
      Dim sql As String = "SELECT Priority FROM hostpermits WHERE ID=@p0 AND InstID=@p1 AND PermitID=@p2"
      Dim p1 As Object = Wrap.Scalar(sql, Val(id1), siGlobs.objUser.InstID, Val(permitID))
      Dim p2 As Object = Wrap.Scalar(sql, Val(id2), siGlobs.objUser.InstID, Val(permitID))
      If p1 Is Nothing OrElse p2 Is Nothing Then Return Fail(2850, "No host permit '" & If(p1 Is Nothing, id1, id2) & "'.")
      Wrap.Execute("UPDATE hostpermits SET Priority=@p1 WHERE ID=@p0", Val(id1), p2)
      Wrap.Execute("UPDATE hostpermits SET Priority=@p1 WHERE ID=@p0", Val(id2), p1)
      Return True
    End Function

#End Region

  End Class

End Namespace
