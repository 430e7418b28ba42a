' Builds a loose tag tree over XML-like template text that need not be well formed, and maps
' positions in that tree back to the unmodified text. BuildTree first swaps each non-empty comment
' and CDATA section for a short placeholder tag, recording every length change in the shared
' offset list. The recursive Parse then walks the cleansed text with anchored regular expressions
' and turns each tag into a WADTLSimpleParseToken under the token that is currently open. Close
' tags are matched against the chain of open tokens, while unmatched or unterminated constructs
' become tokens of their own and tokens left open are force-closed and flagged, so none of these
' stop the parse. EnhanceAll then pulls name, type and index attributes from bi-prefixed tags, and
' the lookup methods use them to find the tree token that corresponds to a given WADTLToken.
Imports System
Imports System.Collections
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.CodeDom

Imports com.sap.bi.et.wad.wadconst
Imports com.sap.bi.et.common.appl

''' <summary>
''' Keeps the result of the last BuildTree call in shared fields: the token tree, the offset list,
''' and the cleansed text whose positions the tokens use. Write, and every token position lookup,
''' depend on BuildTree having run first.
''' </summary>
Friend Class WADTLSimpleParse
    Friend Shared ParseTreeRoot As WADTLSimpleParseToken
    Friend Shared OffsetList As New WADTLOffsetList()
    Friend Shared CleansedText As String

    ''' <summary>
    ''' Parses the children of iParent from iPos until the text ends or a close tag is matched for
    ''' iParent or one of its ancestors. It returns the position after the consumed text and sets
    ''' eParent to where it stopped: the node that a close tag closed, the deepest token still open
    ''' when the text ran out, or iParent. Callers compare eParent with the token they opened to
    ''' decide whether to go on at their level or unwind further.
    ''' </summary>
    Private Shared Function Parse(iText As String, iPos As Integer, iParent As WADTLSimpleParseToken, ByRef eParent As WADTLSimpleParseToken) As Integer
        Dim Found As Boolean = False

        'Search via regExp for parse contructs.
        Dim m As Match
        ' Rounds that begin at LastDetectPos are counted in DoneCount; from the third such round
        ' on, one character is skipped before matching.
        Dim LastDetectPos As Integer = 0
        Dim DoneCount As Integer = 0
        ' Loopcounter counts consecutive rounds that end without moving past LastPos; the fallback
        ' step below also uses it to decide when to step over a bare '<'.
        Dim Loopcounter As Integer = 0
        Dim LastPos As Integer = -1

        While iPos < iText.Length
            Found = False
            'Reset Last DetectPos in case of next round without a parse detect at the previous pos
            If iPos <> LastDetectPos Then
                DoneCount = 0
            Else
                DoneCount += 1
            End If
            If DoneCount > 2 Then
                iPos += 1 'to avoid multiuple calls of parse at the same positon
            End If
            ' Skips leading whitespace by the difference between the rest of the text and its
            ' TrimStart form, e.g. 3 for "   <a>".
            iPos += (iText.Substring(iPos).Length - iText.Substring(iPos).TrimStart.Length)
            'Skip processing instructions. Do not store them in the tag tree, we assume that we just process closed
            'XML-Snippets without processing instruction and that we must retain all instructions during saving.
            m = Regex.Match(iText.Substring(iPos), "^<\?[^<?>]+\?>")
            ' Only one processing instruction is skipped per round, and whitespace after it is not
            ' skipped before the tag checks below run.
            If m.Success Then
                iPos += m.Length
            End If
            '(?<opening></(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>)
            '1. Close tags 
            If Not Found Then
                ' Every pattern is anchored with ^ at iPos, so m.Index is always 0. Group 2 is the
                ' prefix without its colon and group 3 the local name; each is an empty string
                ' when absent.
                m = Regex.Match(iText.Substring(iPos), "^</(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>")
                If m.Success Then
                    ' FindClose looks at iParent first, then its ancestors. A match closes that
                    ' node and force-closes every node in between, so one misplaced close tag can
                    ' end several open elements.
                    Dim Anchor As WADTLSimpleParseToken = iParent.FindClose(m.Groups(2).Value, m.Groups(3).Value, iPos, iPos + m.Length)
                    ' A close tag with no open partner becomes a NoOpen child, and parsing goes on
                    ' at this level.
                    If Anchor Is Nothing Then
                        'Skip 
                        iParent.AddChild(New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.NoOpen, iPos, iPos + m.Length))
                        iPos += m.Length
                        Found = True
                    Else
                        eParent = Anchor
                        ' Returning at once lets each recursive level above see that eParent is
                        ' not its own token and unwind until the level of the closed node
                        ' continues after the close tag.
                        Return iPos + m.Length
                    End If
                End If
            End If

            '2. Full tags '(?<tag><(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*/>)
            If Not Found Then
                ' Self-closing tags are tried before open tags because the open-tag pattern would
                ' also accept "<a/>", since '/' is allowed in its attribute part.
                m = Regex.Match(iText.Substring(iPos), "^<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*/>")
                If m.Success Then
                    iParent.AddChild(New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.Inline, m.Index + iPos, m.Index + iPos + m.Length))
                    iPos += m.Index + m.Length
                    Found = True
                End If
            End If

            '3. Open tags (my_opening_tag = '<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>)')
            If Not Found Then
                m = Regex.Match(iText.Substring(iPos), "^<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>")
                If m.Success Then
                    ' The token is attached before recursing so that FindClose, called deeper
                    ' down, can reach it through the Parent chain. Its Endpos is the end of the
                    ' opening tag until a close tag moves it.
                    Dim lOpenToken As WADTLSimpleParseToken = New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.Opened, m.Index + iPos, m.Index + iPos + m.Length)
                    iParent.AddChild(lOpenToken)
                    Dim endparent As WADTLSimpleParseToken
                    ' Example: for "<a><b></a>", the call that parses b's children meets "</a>" at
                    ' 6. FindClose closes a (TailStart 6, Endpos 10) and force-closes b with end
                    ' 5. The call that opened b sees eParent a rather than b and returns 10, and
                    ' the call that opened a sees its own token closed and goes on at 10.
                    Dim endpos As Integer = Parse(iText, iPos + m.Index + m.Length, lOpenToken, endparent)
                    ' A different node means the close tag matched an ancestor above the new
                    ' token; a token still without a close tag means the text ran out inside it.
                    ' Return at once so the caller keeps unwinding.
                    If endparent IsNot lOpenToken OrElse lOpenToken.TailStart = -1 Then
                        ' Debug check that the stop node lies on the new token's ancestor chain,
                        ' either at or above it, or below it.
                        Log.Debug.Assert(lOpenToken.IsParent(endparent) OrElse endparent.IsParent(lOpenToken))
                        eParent = endparent
                        Return endpos
                    End If
                    iPos = endpos
                    Found = True
                End If
            End If

            '4. Inven tags (my_opening_tag = '<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>)')
            If Not Found Then
                ' A tag cut off by another '<' before any '>' becomes an Inline token whose span
                ' includes that '<', e.g. "<a x=1<" out of "<a x=1<b/>"; parsing then resumes on
                ' the '<'.
                m = Regex.Match(iText.Substring(iPos), "^<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*<")
                If m.Success Then
                    iParent.AddChild(New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.Inline, m.Index + iPos, m.Index + iPos + m.Length))
                    'Continue parsing at the (inofficila) terminating < - but put it back also
                    iPos += m.Index + m.Length - 1
                    Found = True
                End If
            End If

            '5. Close tags inventended: '^</(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*<')
            If Not Found Then
                m = Regex.Match(iText.Substring(iPos), "^</(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*<")
                If m.Success Then
                    ' Handled like step 1, except that the end stops before the trailing '<' so
                    ' that the next round starts on it.
                    Dim Anchor As WADTLSimpleParseToken = iParent.FindClose(m.Groups(2).Value, m.Groups(3).Value, iPos, iPos + m.Length - 1)
                    If Anchor Is Nothing Then
                        'Skip 
                        iParent.AddChild(New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.NoOpen, iPos, iPos + m.Length - 1))
                        iPos += m.Length - 1
                        Found = True
                    Else
                        eParent = Anchor
                        Return iPos + m.Length - 1
                    End If
                End If
            End If
            '-----------------------------------
            '-- Variants of the unprefixed tags
            If Not Found Then
                ' Testen
                ' Full unprefixed '(?<tag><(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*/>)
                If Not Found Then
                    ' The unprefixed variants accept tag text whose '<' is not at iPos, such as
                    ' "a/>" or "b x=1>".
                    m = Regex.Match(iText.Substring(iPos), "^(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*/>")
                    If m.Success Then
                        iParent.AddChild(New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.Inline, m.Index + iPos, m.Index + iPos + m.Length))
                        iPos += m.Index + m.Length
                        Found = True
                    End If
                End If

                '        '3. Open tags (my_opening_tag = '<(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>)')
                If Not Found Then
                    m = Regex.Match(iText.Substring(iPos), "^(([A-Za-z0-9_]+):)?([A-Za-z0-9_]+)[^<>]*>")
                    If m.Success Then
                        Dim lOpenToken As WADTLSimpleParseToken = New WADTLSimpleParseToken(OffsetList, iParent, m.Groups(2).Value, m.Groups(3).Value, WADTLSimpleParseToken.WADTLTokenType.Opened, m.Index + iPos, m.Index + iPos + m.Length)
                        iParent.AddChild(lOpenToken)
                        Dim endparent As WADTLSimpleParseToken
                        ' Same recursion and unwinding as in step 3.
                        Dim endpos As Integer = Parse(iText, iPos + m.Index + m.Length, lOpenToken, endparent)
                        If endparent IsNot lOpenToken OrElse lOpenToken.TailStart = -1 Then
                            Log.Debug.Assert(lOpenToken.IsParent(endparent) OrElse endparent.IsParent(lOpenToken))
                            eParent = endparent
                            Return endpos
                        End If
                        iPos = endpos
                        Found = True
                    End If
                End If

                ''5. Fallback to moving forward
                m = Regex.Match(iText.Substring(iPos), "^[^<]*<")
                ' This step runs even when an unprefixed variant has just matched, and it moves
                ' iPos onto the next '<' without consuming it: "text <a>" matches 6 characters and
                ' gives a step of 5. At a '<' that no pattern accepted, the match is just '<'.
                ' That position is only stepped over once a round has ended without progress
                ' (Loopcounter > 0).
                If m.Success Then
                    If m.Length = 1 And Loopcounter > 0 Then
                        iPos += 1
                    Else
                        'Skip all conecutive ascii chars.
                        iPos += m.Length - 1
                    End If
                Else
                    'Bail ouft. No more potential tag openers
                    eParent = iParent
                    ' No '<' remains, so nothing further can form a tag. Enclosing open tokens
                    ' keep TailStart -1, which makes each enclosing call return as well.
                    Return iText.Length
                End If
            End If

            'Check for endless loop
            If iPos <= LastPos Then
                ' More than ten rounds in a row without moving past LastPos are reported through
                ' Log.Debug, and iPos is set past the end. This ends this loop and also the
                ' BuildTree loop, since the returned value is then beyond the length.
                Loopcounter += 1
                If Loopcounter > 10 Then
                    Log.Debug.Fail("ENdless loop in parsing? ")
                    iPos = iText.Length + 1
                End If
            Else
                Loopcounter = 0
            End If
            LastPos = iPos
        End While
        ' iPos can be iText.Length + 1 here after the loop guard.
        eParent = iParent
        Return iPos
    End Function

    ''' <summary>
    ''' Order matters. Comments are replaced before CDATA, so CDATA-like text inside a comment goes
    ''' with the comment. EnhanceAll runs last because it renames bi tags that FindClose must still
    ''' compare in their written form.
    ''' </summary>
    Friend Shared Sub BuildTree(iText As String)
        ' The same list object is cleared rather than replaced, so tokens of an earlier tree that
        ' still hold it map positions with the new deltas.
        OffsetList.Clear()
        CleansedText = CleanseCDATA(CleanseComments(iText, OffsetList), OffsetList)
        ParseTreeRoot = New WADTLSimpleParseToken(WADTLSimpleParseToken.cRoot)
        ' The one-argument root constructor sets no offset list, so it is attached here for
        ' TrueStartPos and TrueEndPos.
        ParseTreeRoot.mOffsetList = OffsetList
        Dim eParent As WADTLSimpleParseToken
        Dim pos As Integer = 0
        ' eParent keeps the stop node of the last Parse call. Empty text skips the loop and leaves
        ' eParent Nothing.
        While pos < CleansedText.Length
            pos = Parse(CleansedText, pos, ParseTreeRoot, eParent)
        End While
        ' When the text ran out inside open tags, eParent is the deepest token still open. It and
        ' each ancestor below the root are marked ForcedClose and Inconsistent, with the text
        ' length as their end.
        If eParent IsNot Nothing AndAlso eParent IsNot ParseTreeRoot Then
            'EScapde from wrong sub tree with anomalies
            eParent.ForceCloseUpTo(ParseTreeRoot, CleansedText.Length)
        End If

        ParseTreeRoot.Endpos = CleansedText.Length
        ParseTreeRoot.EnhanceAll(CleansedText)
    End Sub

    ''' <summary>
    ''' Replaces each comment with the 10-character "&lt;comment/&gt;" and records the length change
    ''' at its index. A 20-character comment at index 5 gives AddDelta(5, 10); the 8-character
    ''' "&lt;!--a--&gt;" gives -2, making the text longer; a 10-character comment records nothing.
    ''' "&lt;!----&gt;" stays in place because the pattern needs at least one character inside.
    ''' </summary>
    Private Shared Function CleanseComments(iText As String, iOffsetList As WADTLOffsetList) As String
        Const ReplacementString As String = "<comment/>"
        Dim lcomment As Match
        Dim lresult As String = iText
        Dim lregExpr As New Regex("<!--(((?!-->).)+)-->", RegexOptions.Singleline)
        Dim ldiff As Integer
        lcomment = lregExpr.Match(iText)
        While lcomment IsNot Nothing AndAlso lcomment.Success
            'Cleansed text: Replace comment with string of equal length (thus maintaining the geometry of the parse tree pointers
            '.. arbitrary shift,  one could also remove it or just put a space for cells.
            lresult = lresult.Substring(0, lcomment.Index) & ReplacementString & lresult.Substring(lcomment.Index + lcomment.Length)
            ldiff = lcomment.Length - ReplacementString.Length
            If ldiff <> 0 Then
                'Add new ofset differential to Offsetlist
                iOffsetList.AddDelta(lcomment.Index, ldiff)
            End If
            ' Searching again from the replaced index is enough: the placeholder cannot match, and
            ' text before it is unchanged.
            lcomment = lregExpr.Match(lresult, lcomment.Index)
        End While
        Return lresult
    End Function

    ''' <summary>
    ''' Does the same for CDATA sections, using the 8-character "&lt;CDATA/&gt;", on text already
    ''' cleansed of comments. Its indices therefore refer to that text, and AddDelta shifts the
    ''' comment entries behind each section into the new coordinates.
    ''' </summary>
    Private Shared Function CleanseCDATA(iText As String, iOffsetList As WADTLOffsetList) As String
        Const ReplacementString As String = "<CDATA/>"
        Dim lcomment As Match
        Dim lresult As String = iText
        Dim lregExpr As New Regex("<!\[CDATA\[(((?!\]\]>).)+)\]\]>", RegexOptions.Singleline)
        Dim ldiff As Integer
        lcomment = lregExpr.Match(iText)
        While lcomment IsNot Nothing AndAlso lcomment.Success
            'Cleansed text: Replace comment with string of equal length (thus maintaining the geometry of the parse tree pointers
            '.. arbitrary shift,  one could also remove it or just put a space for cells.
            'Replace comment
            lresult = lresult.Substring(0, lcomment.Index) & ReplacementString & lresult.Substring(lcomment.Index + lcomment.Length)
            ldiff = lcomment.Length - ReplacementString.Length
            If ldiff <> 0 Then
                'Add new ofset differential to Offsetlist
                iOffsetList.AddDelta(lcomment.Index, ldiff)
            End If

            lcomment = lregExpr.Match(lresult, lcomment.Index)
        End While
        Return lresult
    End Function

    ''' <summary>
    ''' Writes the indented tree with each token's text, then the offset list as "position:delta"
    ''' pairs.
    ''' </summary>
    Friend Shared Sub Write(iTW As TextWriter)
        ParseTreeRoot.Write(0, CleansedText, iTW)

        Dim lstr As String = OffsetList.DumpToString()
        iTW.WriteLine(lstr)
    End Sub
End Class '*** WADTLSimpleParse

''' <summary>
''' One node of the tag tree. Its positions index the cleansed text, and TrueStartPos and TrueEndPos
''' translate them back to the original text through the offset list.
''' </summary>
Public Class WADTLSimpleParseToken
    Friend Prefix, TagName As String
    ''' <summary>
    ''' Inline covers self-closing and unterminated tags. Openclosed is an open tag whose close was
    ''' found, and Opened is one still waiting. ForcedClose is a tag ended by a mismatched close tag
    ''' or by the end of the text, and NoOpen is a close tag with no open partner.
    ''' </summary>
    Friend Enum WADTLTokenType
        Inline = 1
        Openclosed = 2
        Opened = -1
        ForcedClose = -3
        NoOpen = -4
        Root = 5
    End Enum
    Friend TokenType As WADTLTokenType
    Friend Children As ArrayList
    Friend Parent As WADTLSimpleParseToken
    ''' <summary>
    ''' Startpos is where the matched tag text begins. Endpos is the end of the opening tag, or the
    ''' end of the close tag once one is found. TailStart is where the close tag starts, or -1 while
    ''' none was seen.
    ''' </summary>
    Friend Startpos, Endpos, TailStart As Integer
    ''' <summary>
    ''' Set only by ForceCloseUpTo.
    ''' </summary>
    Friend Inconsistent As Boolean
    Friend Const cRoot As String = "!root"
    Friend mOffsetList As WADTLOffsetList

    ' Info accumulation
    Friend Id As String
    ''' <summary>
    ''' For bi tags, Enhance fills this with the short tag name, or with the type or name attribute.
    ''' </summary>
    Friend alternativeTagName As String
    Public ReadOnly Property DetailedTagName() As String
        Get
            ' In Visual Basic, Nothing compares equal to String.Empty, so an unset value also
            ' falls back to TagName.
            If alternativeTagName <> String.Empty Then
                Return alternativeTagName
            Else
                Return TagName
            End If
        End Get
    End Property
    ''' <summary>
    ''' NonIdAttribute holds the type or name attribute that isMatch compares with a WADTLToken's
    ''' NameType; IndexAttribute holds the index attribute of bi:param.
    ''' </summary>
    Friend NonIdAttribute As String
    Friend IndexAttribute As String

    Friend ReadOnly Property TrueStartPos() As Integer
        Get
            ' Needs mOffsetList, which tokens get from the constructor and the root gets from
            ' BuildTree.
            Return mOffsetList.CleansedPosToOrgPos(Startpos)
        End Get
    End Property

    Friend ReadOnly Property TrueEndPos() As Integer
        Get
            Return mOffsetList.CleansedPosToOrgPos(Endpos)
        End Get
    End Property

    ''' <summary>
    ''' TailStart defaults to -1, which Parse reads as "no close tag yet" when deciding to unwind.
    ''' </summary>
    Friend Sub New(iOffsetList As WADTLOffsetList, iParent As WADTLSimpleParseToken, _
        iPrefix As String, iTagName As String, iTokenType As WADTLTokenType, _
        iStartpos As Integer, iEndpos As Integer, Optional iTailStart As Integer = -1)
        Parent = iParent
        Startpos = iStartpos
        Prefix = iPrefix
        TagName = iTagName
        TokenType = iTokenType
        Endpos = iEndpos
        TailStart = iTailStart
        mOffsetList = iOffsetList
    End Sub

    Friend Sub New(iRoot As String)
        ' Builds the root only; BuildTree fills in its Endpos and mOffsetList afterwards.
        Log.Debug.Assert(iRoot = cRoot)
        Prefix = ""
        TagName = cRoot
        Startpos = 0
        TokenType = WADTLTokenType.Root
    End Sub


    ''' <summary>
    ''' Children is created on first use, so leaf tokens keep Nothing and callers check for that.
    ''' </summary>
    Friend Sub AddChild(iNode As WADTLSimpleParseToken)
        If Children Is Nothing Then
            Children = New ArrayList()
        End If
        Children.Add(iNode)
        iNode.Parent = Me

    End Sub

    ''' <summary>
    ''' Matching compares the prefix and local name as written. The root's name "!root" cannot
    ''' appear in a parsed close tag, so the root never matches, and at the top level every close
    ''' tag becomes NoOpen.
    ''' </summary>
    Friend Function FindClose(iPrefix As String, iTagName As String, iEndStartPos As Integer, iEndEndPos As Integer) As WADTLSimpleParseToken
        'Is this the one?
        If Prefix = iPrefix AndAlso TagName = iTagName Then
            TailStart = iEndStartPos
            Endpos = iEndEndPos
            TokenType = WADTLTokenType.Openclosed
            Return Me
        End If
        If Parent IsNot Nothing Then
            Dim ltraverse As WADTLSimpleParseToken = Parent
            While ltraverse IsNot Nothing
                If ltraverse.Prefix = iPrefix AndAlso ltraverse.TagName = iTagName Then
                    ltraverse.TailStart = iEndStartPos
                    ltraverse.Endpos = iEndEndPos
                    ltraverse.TokenType = WADTLTokenType.Openclosed
                    ' Nodes from this one up to, but not including, the matched ancestor end one
                    ' character before its close tag.
                    ForceCloseUpTo(ltraverse, iEndStartPos - 1)
                    Return ltraverse
                End If
                ltraverse = ltraverse.Parent
            End While
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For short-named bi tags, TagName becomes the long name from WADShortNames.def and the short
    ''' name moves to alternativeTagName. Tags without the bi prefix, and bi tags not listed below,
    ''' keep Id and the attribute fields unset.
    ''' </summary>
    Friend Sub Enhance(iText As String)

        If TagName = cRoot Then
            'Do nothing
        ElseIf Prefix = "bi" AndAlso WADShortNames.def.ContainsKey(TagName) Then
            alternativeTagName = TagName
            TagName = WADShortNames.def(TagName)
            Id = GetAttribute(iText, "name")
        ElseIf Prefix = "bi" Then
            Select Case TagName
                Case "item", "data_provider"
                    alternativeTagName = GetAttribute(iText, "type")
                    Id = GetAttribute(iText, "name")
                Case "command"
                    alternativeTagName = GetAttribute(iText, "type")
                    NonIdAttribute = alternativeTagName
                Case "param"
                    alternativeTagName = GetAttribute(iText, "name")
                    IndexAttribute = GetAttribute(iText, "index")
                    NonIdAttribute = alternativeTagName
                Case "attribute"
                    NonIdAttribute = GetAttribute(iText, "name")
                Case Else
                    'ByDefault No Id
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Pre-order walk over the whole subtree; it must run after positions are final, since
    ''' GetAttribute reads the token spans.
    ''' </summary>
    Friend Sub EnhanceAll(iText As String)
        Enhance(iText)
        If Children IsNot Nothing Then
            For Each item As WADTLSimpleParseToken In Children
                item.EnhanceAll(iText)
            Next
        End If

    End Sub

    Friend Function GetAttribute(iText As String, iAttrName As String) As String
        Dim m As Match

        ' Only the first tag in the token's span is searched. The value needs matching quotes, no
        ' spaces around '=', and only letters, digits and '_'; otherwise the result is Nothing. \b
        ' stops "xname=" from matching "name". Group 1 is the quote and group 2 the value, e.g.
        ' name on '<bi:item name="T1">' gives "T1".
        m = Regex.Match(iText.Substring(Me.Startpos, Me.Endpos - Me.Startpos), "^<[^><]*\b" & iAttrName & "=(?<quot>(""|'))([A-Z0-9_a-z]+)(\k<quot>)")
        If m.Success Then
            Return m.Groups(2).Value
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' True when the argument is this node or any of its ancestors, found by walking Parent links.
    ''' </summary>
    Friend Function IsParent(iPotentialParent As WADTLSimpleParseToken) As Boolean

        'Workaround
        If Me Is iPotentialParent Then Return True
        'Desired
        If Parent Is Nothing Then
            Return False
        Else
            Return Parent.IsParent(iPotentialParent)
        End If


    End Function

    ''' <summary>
    ''' Marks this node and each ancestor below iTopNode. If iTopNode is not on the chain, the walk
    ''' goes up to and includes the root.
    ''' </summary>
    Friend Sub ForceCloseUpTo(iTopNode As WADTLSimpleParseToken, iEndPos As Integer)
        If Me Is iTopNode Then Return
        Endpos = iEndPos
        TailStart = iEndPos
        TokenType = WADTLTokenType.ForcedClose
        Inconsistent = True  'Set flag
        If Parent IsNot Nothing Then
            Parent.ForceCloseUpTo(iTopNode, iEndPos)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Dim lstr As String
        lstr = Prefix & ":" & TagName & "[" & Startpos & "|" & Endpos & "|" & TokenType.ToString() & "]"
        lstr &= "{" & Id & "/" & alternativeTagName & "/} "
        Return lstr
    End Function

    Private Sub Write(iTW As TextWriter)
        Dim lstr As String
        lstr = Prefix & ":" & TagName & "[" & Startpos & "|" & Endpos & "|" & TokenType.ToString() & "]"
        iTW.Write(lstr)
        iTW.Write("{" & Id & "/" & alternativeTagName & "/} ")


    End Sub

    ''' <summary>
    ''' Writes iIndent + 1 spaces, since the loop starts at 0. Inline tokens show their whole text;
    ''' others show at most 40 characters, and at least 1, followed by their children or "[EMPTY]"
    ''' and a closing line. Empty iText skips Substring.
    ''' </summary>
    Friend Sub Write(iIndent As Integer, iText As String, ls As TextWriter)
        Dim i As Integer
        For i = 0 To iIndent
            ls.Write(" ")
        Next
        Select Case TokenType
            Case WADTLTokenType.Inline
                Write(ls)
                If iText <> String.Empty Then
                    ls.WriteLine(iText.Substring(Me.Startpos, Me.Endpos - Me.Startpos).Replace(vbCrLf, ""))
                Else
                    ls.WriteLine()
                End If
                Return
            Case Else 'Monotone open/closed write
                Write(ls)
                If iText <> String.Empty Then
                    ls.WriteLine(iText.Substring(Me.Startpos, Math.Max(1, Math.Min(Me.Endpos - Me.Startpos, 40))).Replace(vbCrLf, ""))
                Else
                    ls.WriteLine()
                End If
                If (Children Is Nothing OrElse Children.Count = 0) Then
                    ls.WriteLine("[EMPTY]")
                Else
                    For Each child As WADTLSimpleParseToken In Me.Children
                        child.Write(iIndent + 1, iText, ls)
                    Next
                End If
                For i = 0 To iIndent
                    ls.Write(" ")
                Next
                ls.WriteLine("</" & Prefix & ":" & TagName & " >")
        End Select
    End Sub

    ''' <summary>
    ''' Returns the matching token only when exactly one exists in the subtree; none, or several,
    ''' give Nothing.
    ''' </summary>
    Friend Function GetUniqueIDedTag(iTLToken As WADTLToken) As WADTLSimpleParseToken
        Dim lCount As Integer
        Dim lResult As WADTLSimpleParseToken = GetUniqueIDedTag(iTLToken.ID, iTLToken.Prefix, iTLToken.Localname, lCount)
        If lCount = 1 Then Return lResult Else Return Nothing

    End Function

    Private Function GetUniqueIDedTag(iID As String, iPrefix As String, iTagName As String) As WADTLSimpleParseToken
        Dim lCount As Integer
        Dim lResult As WADTLSimpleParseToken = GetUniqueIDedTag(iID, iPrefix, iTagName, lCount)
        If lCount = 1 Then Return lResult Else Return Nothing
    End Function

    ''' <summary>
    ''' Counts matches in pre-order into acount, which starts at 0, and returns the first match. A
    ''' query for "attribute" resets acount to 0 and returns Nothing. Since Visual Basic compares
    ''' Nothing equal to an empty string, tokens without an Id match an empty iID.
    ''' </summary>
    Private Function GetUniqueIDedTag(iID As String, iPrefix As String, iTagName As String, ByRef acount As Integer) As WADTLSimpleParseToken
        Dim lFirstFoundToken As WADTLSimpleParseToken = Nothing
        'Cut out returning attribute
        If iTagName = "attribute" Then
            acount = 0
            Return Nothing
        End If
        If Me.Id = iID AndAlso Me.TagName = iTagName AndAlso Me.Prefix = iPrefix Then
            lFirstFoundToken = Me
            acount += 1
        End If
        If Children IsNot Nothing Then
            For Each child As WADTLSimpleParseToken In Children
                Dim lfoundtoken As WADTLSimpleParseToken = child.GetUniqueIDedTag(iID, iPrefix, iTagName, acount)
                If lfoundtoken IsNot Nothing AndAlso lFirstFoundToken Is Nothing Then
                    lFirstFoundToken = lfoundtoken
                End If
                ' With two matches, uniqueness is already ruled out, so the search stops here.
                If acount > 1 Then Return lFirstFoundToken
            Next
        End If
        Return lFirstFoundToken
    End Function

    ''' <summary>
    ''' Returns the first match in pre-order, whatever the count.
    ''' </summary>
    Private Function GetFirstIDedTag(iID As String, iPrefix As String, iTagName As String) As WADTLSimpleParseToken
        Dim lcount As Integer
        Return GetUniqueIDedTag(iID, iPrefix, iTagName, lcount)
    End Function


    ' Kind of unreliable latest look => Use thorw away code above
    Friend Function GetBestMatchingUniqueIDedTag(iTLToken As WADTLToken) As WADTLSimpleParseToken
        ' Collects every match without stopping early. Several matches are reported through
        ' Log.Trace and give Nothing.
        Dim lCount As Integer
        Dim resulttoken As WADTLSimpleParseToken
        Dim resultList As ArrayList
        resulttoken = GetMatchingIDedTags(iTLToken.ID, iTLToken.Prefix, iTLToken.Localname, resultList, lCount)
        If lCount = 1 Then
            Return resulttoken
        ElseIf lCount = 0 Then
            Return Nothing
        Else
            'lots matching
            'Try getting a match. Get seond thing from roottoken of sibling, aka basetoken
            Log.Trace.Fail("NIY")
            Return Nothing
        End If
    End Function


    Private Function GetMatchingIDedTags(iID As String, iPrefix As String, iTagName As String, ByRef iArrayList As ArrayList, ByRef acount As Integer) As WADTLSimpleParseToken
        Dim lFirstFoundToken As WADTLSimpleParseToken = Nothing
        'Cut out returning attribute
        If iTagName = "attribute" Then
            acount = 0
            Return Nothing
        End If
        If Me.Id = iID AndAlso Me.TagName = iTagName AndAlso Me.Prefix = iPrefix Then
            lFirstFoundToken = Me
            ' The list is created on the first match, so it stays Nothing when nothing matches.
            If iArrayList Is Nothing Then
                iArrayList = New ArrayList(5)
            End If
            iArrayList.Add(Me)
            acount += 1
        End If
        If Children IsNot Nothing Then
            Dim ftoken As WADTLSimpleParseToken
            For Each child As WADTLSimpleParseToken In Children
                ftoken = child.GetMatchingIDedTags(iID, iPrefix, iTagName, iArrayList, acount)
                If ftoken IsNot Nothing AndAlso lFirstFoundToken Is Nothing Then
                    lFirstFoundToken = ftoken
                End If
            Next
        End If
        Return lFirstFoundToken
    End Function

    ''' <summary>
    ''' NoSibling counts from 1, but only among children with the token's prefix and local name. The
    ''' child at that count must pass isMatch; if it fails, Nothing is returned without trying later
    ''' siblings. For children a, b, a, a NoSibling of 2 picks the third child.
    ''' </summary>
    Friend Function GetViaNthSibling(iTLToken As WADTLToken) As WADTLSimpleParseToken
        Dim looped As Integer
        If Children IsNot Nothing Then
            For Each child As WADTLSimpleParseToken In Children
                If child.Prefix = iTLToken.Prefix AndAlso child.TagName = iTLToken.Localname Then
                    looped += 1
                    If looped = iTLToken.NoSibling Then
                        If child.isMatch(iTLToken) Then
                            Return child
                        Else
                            Return Nothing
                        End If
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

    Private Function isMatch(iTLToken As WADTLToken) As Boolean
        ' A matching non-empty Id gives True at once. Otherwise False comes only from differing
        ' NonIdAttribute and NameType values that are both non-empty. So Id "A" against ID "B"
        ' with an empty NonIdAttribute still returns True.
        If Me.Prefix = iTLToken.Prefix AndAlso Me.TagName = iTLToken.Localname Then
            If Me.Id <> String.Empty AndAlso Me.Id = iTLToken.ID Then
                Return True
            Else
                If Me.NonIdAttribute <> String.Empty AndAlso iTLToken.NameType <> String.Empty AndAlso Me.NonIdAttribute <> iTLToken.NameType Then
                    Return False
                Else
                    Return True
                End If
            End If
        End If
        Return False

    End Function

    Friend Function GetViaNthChild(iTLToken As WADTLToken) As WADTLSimpleParseToken
        ' NoChild counts from 1 over all children, whatever their names. A NoChild of 0, as an
        ' empty count gives, matches no child.
        If Children IsNot Nothing AndAlso Children.Count >= iTLToken.NoChild AndAlso iTLToken.NoChild >= 1 Then
            Dim child As WADTLSimpleParseToken = CType(Children(iTLToken.NoChild - 1), WADTLSimpleParseToken)
            If child.Prefix = iTLToken.Prefix AndAlso child.TagName = iTLToken.Localname Then
                If child.isMatch(iTLToken) Then
                    Return child
                Else
                    Return Nothing
                End If
            End If

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike GetViaNthSibling, a same-named child that fails isMatch does not end the search.
    ''' </summary>
    Friend Function GetViaAnyChild(iTLToken As WADTLToken) As WADTLSimpleParseToken
        If Children IsNot Nothing Then
            For Each child As WADTLSimpleParseToken In Children
                If child.Prefix = iTLToken.Prefix AndAlso child.TagName = iTLToken.Localname Then
                    If child.isMatch(iTLToken) Then
                        Return child
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function

End Class

'''Helper classes
Friend Class WADTLOffsetList
    Inherits ArrayList
    'Store offest deltas in this to directly determine pril teger.
    '.. this mostly avoid mapping costs and allows the use of taglists for findings and writes.
    Friend Sub AddDelta(iOffset As Integer, iDelta As Integer)
        'Adjust offsets after th insertullminclusive
        Dim lcount As Integer
        ' First moves entries lying after iOffset into the new, shorter text's coordinates. For
        ' example, with a comment entry (50, 10), a 28-character CDATA section at 20 adds a delta
        ' of 20: the entry becomes (30, 10), and (20, 20) is inserted before it.
        For lcount = 0 To Me.Count - 1
            If Me(lcount).Position > iOffset Then
                Me(lcount).Position -= iDelta
            End If
        Next
        ' Keeps entries sorted by Position. An entry already at iOffset takes in the delta, and a
        ' position past every entry is appended at the end.
        For lcount = 0 To Me.Count - 1
            If Me(lcount).Position = iOffset Then
                Me(lcount).Delta += iDelta
                Return
            ElseIf Me(lcount).Position > iOffset Then
                Me.Insert(lcount, New WADTLDelta(iOffset, iDelta))
                Return
            End If
        Next

        Me.Add(New WADTLDelta(iOffset, iDelta))

    End Sub

    Friend Function DumpToString() As String
        Dim lstr As String = ""
        For lcount As Integer = 0 To Me.Count - 1
            lstr &= Me(lcount).Position.ToString() & ":" & Me(lcount).Delta.ToString() & "   "
        Next
        Return lstr
    End Function

    ''' <summary>
    ''' Adds the deltas of every entry at or before the position. With (20, 20) and (30, 10), 10
    ''' stays 10, 25 becomes 45 and 35 becomes 65. With a single entry (5, 10), position 5 itself
    ''' maps to 15.
    ''' </summary>
    Friend Function CleansedPosToOrgPos(iCleansedPos As Integer) As Integer
        Dim lcount As Integer
        Dim CondensedDelta As Integer = 0
        For lcount = 0 To MyBase.Count - 1
            If Me(lcount).Position > iCleansedPos Then
                Return iCleansedPos + CondensedDelta
            End If
            CondensedDelta += Me(lcount).Delta
        Next
        Return iCleansedPos + CondensedDelta
    End Function

    ''' <summary>
    ''' Each entry is compared with the original position minus the deltas taken so far. With (20,
    ''' 20) and (30, 10), 65 gives 35 and 45 gives 25.
    ''' </summary>
    Friend Function OrgPosToCleansedPos(iOrgPos As Integer) As Integer
        Dim lcount As Integer
        Dim CondensedDelta As Integer = 0
        For lcount = 0 To MyBase.Count - 1
            If Me(lcount).Position > iOrgPos - CondensedDelta Then
                Return iOrgPos - CondensedDelta
            End If
            CondensedDelta += Me(lcount).Delta
        Next
        Return iOrgPos - CondensedDelta
    End Function

    Default Friend Shadows ReadOnly Property Item(iIndex As Integer) As WADTLDelta
        Get
            ' Typed access to the entries; an element that is not a WADTLDelta makes the cast
            ' fail.
            Return CType(MyBase.Item(iIndex), WADTLDelta)
        End Get
    End Property

End Class

''' <summary>
''' One length change. Position is in cleansed coordinates, and Delta is how much longer the
''' original text was from there on, negative when the placeholder was longer.
''' </summary>
Friend Class WADTLDelta
    Friend Delta As Integer
    Friend Position As Integer

    Friend Sub New(iPos As Integer, iDelta As Integer)
        Position = iPos
        Delta = iDelta
    End Sub
End Class
