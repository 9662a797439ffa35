' Flattens the request's query-string and form variables into a run of elements built with
' SILUtility.MakeTag, with query-string entries first and form entries after them. Construct it
' with a SILGlobals whose MyRequest and objDebug are ready, call Translate, then read BufferOut.
' Each value of a repeated name becomes its own element under the lower-cased name, with its text
' passed through XHTMLClean and trimmed. Names starting with silock: or valvovex_, in any case,
' are dropped, except for the two email names, which are emitted as an element named email.
Imports Microsoft.VisualBasic
Imports System
Imports ValvoVex.DMZ.ClassLib.SILGlobals
Imports ValvoVex.DMZ.ClassLib
Imports ValvoVex.DMZ.ClassLib.SILUtility
Imports ValvoVex.DMZ.Core.SystemSettings

Public Class T_Webpost2XML

    Private siGlobs As ValvoVex.DMZ.ClassLib.SILGlobals
    ''' <summary>
    ''' BufferOut stays Nothing until Translate assigns the assembled elements.
    ''' </summary>
    Public BufferOut As String
    Private ObjName As String

    Public Sub New(ByRef MyGlobs As ValvoVex.DMZ.ClassLib.SILGlobals)
        siGlobs = MyGlobs
        ObjName = "T_Webpost2XML."
    End Sub

    Public Function Translate() As Integer
        Dim ThisSub As String
        Dim RetVal As Integer
        ' RetVal starts at 40 and nothing below changes it, so the success branch of the final
        ' check is the one taken.
        RetVal = 40
        ThisSub = ObjName & "Translate:"
        siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisSub & "Parameters:(none)")
        Dim XMLBuffer As String
        XMLBuffer = ""

        'look for valvovex query and form variables and convert them to XML
        'do QueryString first, then extend with Form collection variables sequentially
        Dim Vname As String
        Dim V As String
        Dim Vbase As String
        Dim i As Integer
        Dim Vals() As String
        Dim Idx As Integer
        Dim RetCount As Integer
        For i = 0 To siGlobs.MyRequest.QueryString.Count - 1
            Vname = siGlobs.MyRequest.QueryString.GetKey(i)
            Vals = siGlobs.MyRequest.QueryString.GetValues(Vname)
            ' Names beginning with "silock:" or "valvovex_", in any case, are not copied under their
            ' own name.
            If LCase(Mid(Vname, 1, 7)) <> "silock:" And LCase(Mid(Vname, 1, 9)) <> "valvovex_" Then
                ' The element name is the lower-cased variable name. For example, ?Name=a&Name=b
                ' yields two elements named name, holding a and b in that order.
                Vbase = LCase(Vname)
                'now pick apart the QueryString entries
                If Not Vals Is Nothing Then
                    For Idx = 0 To UBound(Vals)
                        V = Vals(Idx)
                        V = Trim(XHTMLClean(V, True))
                        XMLBuffer = XMLBuffer & SILUtility.MakeTag(Vbase, V)
                        ' RetCount is never reset between variables, so the count logged for each
                        ' variable is a running total across all query variables so far.
                        RetCount = RetCount + 1
                    Next
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisSub & "Retrieved " & RetCount & " values of query variable " & Vname)
                End If
            Else
                ' of the variables that start with VALVOVEX_ or SILOCK:, only the email is kept
                If LCase(Vname) = "silock:email" Or LCase(Vname) = "valvovex_email" Then
                    ' Item joins repeated values with commas, so this one email element holds all
                    ' of them, and unlike the other values it is not trimmed.
                    XMLBuffer = XMLBuffer & SILUtility.MakeTag("email", XHTMLClean(siGlobs.MyRequest.QueryString.Item(Vname), True))
                End If

                siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisSub & "Skipped MIDMZ query variable:" & Vname)
            End If
        Next

        ' The form loop keeps its own running counter, separate from RetCount, and also never
        ' resets it between variables.
        Dim FormRetCount As Integer
        For i = 0 To siGlobs.MyRequest.Form.Count - 1
            Vname = siGlobs.MyRequest.Form.GetKey(i)
            Vals = siGlobs.MyRequest.Form.GetValues(Vname)
            ' Here the Nothing check wraps the prefix test, so a form name with no values is
            ' neither copied nor logged as skipped.
            If Not Vals Is Nothing Then
                If LCase(Mid(Vname, 1, 7)) <> "silock:" And LCase(Mid(Vname, 1, 9)) <> "valvovex_" Then
                    Vbase = LCase(Vname)
                    'now pick apart the Form entries
                    For Idx = 0 To UBound(Vals)
                        V = Vals(Idx)
                        V = Trim(XHTMLClean(V, True))
                        XMLBuffer = XMLBuffer & SILUtility.MakeTag(Vbase, V)
                        FormRetCount = FormRetCount + 1
                    Next
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisSub & "retrieved " & FormRetCount & " values for form variable:" & Vname)
                Else
                    If LCase(Vname) = "silock:email" Or LCase(Vname) = "valvovex_email" Then
                        ' As with the query string, Item returns all values of a repeated email
                        ' name joined by commas.
                        V = siGlobs.MyRequest.Form.Item(Vname)
                        XMLBuffer = XMLBuffer & SILUtility.MakeTag("email", XHTMLClean(V, True))
                    End If
                    siGlobs.objDebug.Log(DebugLevels.DebugL06VerboseVariableDump, ThisSub & "Skipped MIDMZ form variable:" & Vname)
                End If
            End If
        Next

        BufferOut = XMLBuffer

        If RetVal = 40 Then
            siGlobs.objDebug.Log(DebugLevels.dlEveryCall, ThisSub & "Returned Valid XML")
        Else
            siGlobs.objDebug.Log(RetVal, ThisSub & "Failed")
        End If
        Translate = RetVal

    End Function

End Class
