' Turns a tag-location path string into a chain of WADTLToken steps and finds the matching node in
' the tree that WADTLSimpleParse builds from text. ParseTLPath splits the path on '/' and reads
' each step with one regular expression. WADTLStrategy1 first jumps to the deepest step with an id
' when the tree holds a unique tag for it. WADTLStrategy2 walks the remaining steps by sibling
' number, child number or any child, backtracking on failure. PositionCursorOnTag rebuilds the
' tree from the control's text before searching, while LocateTagHead searches the tree built last.
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common.appl

Public Class WADTagLocator
#Region "Construction and Init"
  Shared sRegExTLToken As Regex = New Regex("^(([A-Za-z0-9_]*):)?([A-Za-z0-9_]+)\[(\d*)\|(\d*)\|(@id=""([^""]*)"")?\s*(@name=""([^""]*)"")?\s*(@type=""([^""]*)"")?\s*\]$")
#End Region
#Region "Location"
  ''' <summary>
  ''' Returns -1 when no token matches; otherwise it returns a position in the parse tree's cleansed
  ''' text.
  ''' </summary>
  Public Shared Function LocateTagHead(ByVal iPath As String) As Integer
    Dim tok As WADTLSimpleParseToken
    tok = LocateTagToken(iPath, WADTLSimpleParse.ParseTreeRoot)
    If tok Is Nothing Then Return -1
    Return tok.Startpos
  End Function
  Public Shared Function PositionCursorOnTag(ByVal iTLPath As String, ByVal iRTFControl As Windows.Forms.RichTextBox) As WADTLSimpleParseToken
    ' Paths that start with "||" are not searched.
    If iTLPath.StartsWith("||") Then
      Return Nothing
    End If
    WADTLSimpleParse.BuildTree(iRTFControl.Text)
    Dim tok As WADTLSimpleParseToken
    tok = LocateTagToken(iTLPath, WADTLSimpleParse.ParseTreeRoot)
    If Not tok Is Nothing Then
      ' Token positions refer to the cleansed text, so they are mapped back to the control's own
      ' text before selecting.
      iRTFControl.SelectionStart = WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(tok.Startpos)
      iRTFControl.SelectionLength = 5
    End If
    Return tok
  End Function

  Public Shared Function LocateTagToken(ByVal iTLPath As String, ByVal iParseTree As WADTLSimpleParseToken) As WADTLSimpleParseToken
    iTLPath = iTLPath.Trim
    Dim lPath As WADTLToken
    lPath = ParseTLPath(iTLPath)
    If lPath Is Nothing Then Return Nothing
    Return WADTLStrategy1.GetToken(lPath, iParseTree)
  End Function
  ''' <summary>
  ''' Descends to the deepest token whose Startpos..Endpos range, ends included, holds the position.
  ''' If no child holds it, the enclosing token is returned. A position past the tree's end is
  ''' logged and still returns the tree, while one before its start returns Nothing.
  ''' </summary>
  Public Shared Function LocateTagToken(ByVal iCleansedPos As Integer, ByVal iParseTree As WADTLSimpleParseToken) As WADTLSimpleParseToken
    If iParseTree.Startpos <= iCleansedPos AndAlso iParseTree.Endpos >= iCleansedPos Then
      If iParseTree.Children Is Nothing OrElse iParseTree.Children.Count = 0 Then
        Return iParseTree
      End If
      For Each checkchild As WADTLSimpleParseToken In iParseTree.Children
        If checkchild.Startpos <= iCleansedPos AndAlso checkchild.Endpos >= iCleansedPos Then
          Return LocateTagToken(iCleansedPos, checkchild)
        End If
      Next
      Return iParseTree
    Else
      If iParseTree.Endpos < iCleansedPos Then
        Log.Debug.Fail("Past end? ", "")
        Return iParseTree
      End If
      Return Nothing
    End If
  End Function

  Private Shared Function ParseTLPath(ByVal iTLPath As String) As WADTLToken
    Dim sTP1 As String, sTP2 As String
    ' Only the part before the first '/' is read here; the rest is parsed recursively and linked
    ' through next and Parent.
    If iTLPath.IndexOf("/") <> -1 Then
      sTP1 = iTLPath.Substring(0, iTLPath.IndexOf("/"))
      sTP2 = iTLPath.Substring(iTLPath.IndexOf("/") + 1)
    Else
      sTP1 = iTLPath
      sTP2 = Nothing
    End If
    ' Single quotes are turned into double quotes because the pattern only accepts double-quoted
    ' attribute values.
    sTP1 = sTP1.Replace("'"c, """"c)
    Dim bm As Match = sRegExTLToken.Match(sTP1)
    Log.Debug.Assert(bm.Success, "No information provided", "")

    If Not bm.Success Then
      Return Nothing
    End If
    Dim tok As New WADTLToken
    tok.Prefix = bm.Groups(2).Value
    tok.Localname = bm.Groups(3).Value
    ' An empty count is read as 0, which no child or sibling matches.
    Integer.TryParse(bm.Groups(5).Value, tok.NoChild)
    Integer.TryParse(bm.Groups(4).Value, tok.NoSibling)
    tok.ID = bm.Groups(7).Value
    ' @name takes precedence over @type; with neither present, NameType stays Nothing.
    If bm.Groups(9).Value <> String.Empty Then
      tok.NameType = bm.Groups(9).Value
    ElseIf bm.Groups(11).Value <> String.Empty Then
      tok.NameType = bm.Groups(11).Value
    End If

    If Not sTP2 Is Nothing Then
      tok.next = ParseTLPath(sTP2)
      ' One unreadable later step makes the whole path fail.
      If tok.next Is Nothing Then Return Nothing
      tok.next.Parent = tok
    Else
      tok.next = Nothing
    End If
    Return tok
  End Function
#End Region
End Class

''' <summary>
''' One step of a parsed path, linked forward by next and backward by Parent.
''' </summary>
Friend Class WADTLToken
#Region "Public Data"
  Friend Parent As WADTLToken
  Friend [next] As WADTLToken
  Friend Prefix, Localname As String
  Friend NoChild As Integer
  Friend NoSibling As Integer
  Friend AlternativeTagName As String
  Friend NameType As String
  Friend ID As String
  Friend StartPos As Integer = 0 'or current position
  Friend FoundPos As Integer = -1
#End Region
#Region "Construction and Init"
  Friend ReadOnly Property fullname() As String
    Get
      Return Prefix & ":" & Localname
    End Get
  End Property
  Friend ReadOnly Property HasID As Boolean
    Get
      Return Me.ID <> String.Empty
    End Get
  End Property
#End Region
#Region "getters"
#Region "Getting unique subelements"
  ''' <summary>
  ''' Checks the rest of the chain before this step, so the deepest step with an id wins. For
  ''' a/b[id]/c[id] it returns c, and it returns Nothing when no step has an id.
  ''' </summary>
  Friend Function GetLowestIDed() As WADTLToken
    If Not [next] Is Nothing Then
      Dim nres As WADTLToken
      nres = [next].GetLowestIDed()
      If Not nres Is Nothing Then
        Return nres
      End If
    End If

    If HasID Then
      Return Me
    End If
    Return Nothing
  End Function
#End Region
#Region "Locate text Methods"
  Friend Function LocateViaId(ByVal iText As String) As Boolean
    Return LocateViaStartEqualChild(iText, StartPos)
  End Function
  Friend Function LocateViaStartEqualChild(ByVal iText As String, ByVal iStart As Integer) As Boolean
    Log.Debug.Assert(HasID, "No information provided", "")
    ' Matches the opening tag, with the prefix only when one is set, followed by a name attribute
    ' equal to the escaped id. The search succeeds only when exactly one such tag occurs from
    ' iStart on, and FoundPos then holds its index.
    Dim txstr As String = "<" + If(Prefix = "", "", Prefix + ":") + Localname + "\s+name=""" & Regex.Escape(ID) & """"
    Dim regexp As Regex = New Regex(txstr)
    Dim tmpmc As MatchCollection
    tmpmc = regexp.Matches(iText, iStart)
    If tmpmc.Count = 1 Then
      FoundPos = tmpmc(0).Index
      Return True
    End If
    Return False
  End Function
#End Region
#End Region
#Region "Intraclass Interfaces"
  Public Overrides Function ToString() As String
    Return fullname & "[" & NoChild.ToString & "|" & NoSibling.ToString & "]{" & ID & "/" & NameType & "}"
  End Function
#End Region
End Class

Friend Class WADTLStrategy2
  ''' <summary>
  ''' Returns the node once the path is used up. Otherwise it tries the nth sibling, then the nth
  ''' child, then any child for the current step, and continues with the next step from the first
  ''' candidate that completes the path. If none does, the step is skipped and the next step is
  ''' tried from the same node, while a failing last step gives Nothing.
  ''' </summary>
  Friend Shared Function GetToken(ByVal iTLPath As WADTLToken, ByVal iParseTree As WADTLSimpleParseToken) As WADTLSimpleParseToken
    Dim loopTL As WADTLToken
    Dim loopPT As WADTLSimpleParseToken
    Dim nextPT As WADTLSimpleParseToken
    If iTLPath Is Nothing Then
      Return iParseTree
    End If
    loopTL = iTLPath
    loopPT = iParseTree
    nextPT = loopPT.GetViaNthSibling(loopTL)
    Dim nextres As WADTLSimpleParseToken
    If Not nextPT Is Nothing Then
      nextres = GetToken(loopTL.next, nextPT)
      If Not nextres Is Nothing Then
        Return nextres
      End If
    End If

    nextPT = loopPT.GetViaNthChild(loopTL)
    If Not nextPT Is Nothing Then
      nextres = GetToken(loopTL.next, nextPT)
      If Not nextres Is Nothing Then
        Return nextres
      End If
    End If

    nextPT = loopPT.GetViaAnyChild(loopTL)
    If Not nextPT Is Nothing Then
      nextres = GetToken(loopTL.next, nextPT)
      If Not nextres Is Nothing Then
        Return nextres
      End If
    End If

    If loopTL.next Is Nothing Then
      Return Nothing
    End If
    Return GetToken(loopTL.next, loopPT)
  End Function
End Class
Friend Class WADTLStrategy1
  Friend Shared Function GetToken(ByVal iTLPath As WADTLToken, ByVal iParseTree As WADTLSimpleParseToken) As WADTLSimpleParseToken
    ' When some step has an id and the tree holds a unique tag for it, matching resumes after that
    ' step from that tag; otherwise the whole path is walked from the root.
    Dim tlt As WADTLToken = iTLPath.GetLowestIDed()
    If Not tlt Is Nothing Then
      Dim idTagToken As WADTLSimpleParseToken = iParseTree.GetUniqueIDedTag(tlt)
      If idTagToken IsNot Nothing Then
        Return WADTLStrategy2.GetToken(tlt.next, idTagToken)
      End If
    End If
    Return WADTLStrategy2.GetToken(iTLPath, iParseTree)
  End Function
  Friend Shared Function GetID(ByVal iToken As WADTLToken, ByVal iTokenTree As WADTLSimpleParseToken, ByVal iText As String) As Boolean

  End Function

  ''' <summary>
  ''' Scans the 1-based Collection from its last entry back and returns the index of the first token
  ''' whose id is found exactly once in the text, or -1.
  ''' </summary>
  Friend Function BestTokenPos(ByVal iList As Collection, ByVal iTExt As String) As Integer
    Dim i2 As Integer
    For i2 = iList.Count To 1 Step -1
      If CType(iList(i2), WADTLToken).HasID AndAlso CType(iList(i2), WADTLToken).LocateViaId(iTExt) Then
        Return i2
      End If
    Next
    Return -1
  End Function

End Class
