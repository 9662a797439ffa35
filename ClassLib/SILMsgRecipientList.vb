Namespace ValvoVex.DMZ.ClassLib

  ''' <summary>The recipients of a package as msgEngine.MsgGetRecipientListFromString finds them.</summary>
  Public Class SILMsgRecipientList
    Inherits List(Of SILMsgRecipientList.Recipient)

    Public Class Recipient
      ''' <summary>"user", "group" or "email" (an address with no user).</summary>
      Public Kind As String = "user"
      Public Name As String = ""
      Public Username As String = ""
      Public FullName As String = ""
      Public Email As String = ""
      ''' <summary>"to", "cc" or "bcc".</summary>
      Public Field As String = "to"
    End Class

    ''' <summary>
    ''' Writes one Recipient element per entry, in list order, with no enclosing root element, so an
    ''' empty list gives "". The Type tag carries Kind. Kind and Field are written as they are,
    ''' while the name, user name, full name and address go through XHTMLClean.
    ''' </summary>
    Public Function ToXMLString() As String
      Dim sb As New Text.StringBuilder()
      For Each r As Recipient In Me
        sb.Append("<Recipient>")
        SILUtility.MakeTag(sb, "Type", r.Kind)
        SILUtility.MakeTag(sb, "Name", SILUtility.XHTMLClean(r.Name))
        SILUtility.MakeTag(sb, "Username", SILUtility.XHTMLClean(r.Username))
        SILUtility.MakeTag(sb, "FullName", SILUtility.XHTMLClean(r.FullName))
        SILUtility.MakeTag(sb, "Email", SILUtility.XHTMLClean(r.Email))
        SILUtility.MakeTag(sb, "Field", r.Field)
        sb.Append("</Recipient>")
      Next
      Return sb.ToString()
    End Function

  End Class

End Namespace
