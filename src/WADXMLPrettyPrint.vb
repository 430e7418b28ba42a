' Pretty-prints an XML document into a RichTextBox, with each part coloured by syntax.
' ApplyTemplates walks the tree depth first, and the Output* methods write indented, escaped
' markup through sw. Before each differently coloured piece they call Sc, which queues a colour
' code with the current output length. FormatXMLInRTFBOX then puts the text into the control,
' CleanseQueue drops queue entries that repeat the previous colour, and PaintControl turns the
' remaining entries into coloured selection runs. Every BI-namespace element is written with a
' "bi:" prefix, and the top-level element gets the standard namespace declarations added.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Xml
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl

Public Class WADXMLPrettyPrint
    ''' <summary>
    ''' Number of spaces added per nesting level. The shared constructor replaces it with the
    ''' registry value.
    ''' </summary>
    Private Shared cIndentingSpaces As Int32 = 4
    Private Shared cInsertBlanks As Boolean = True
    ''' <summary>
    ''' Palette indexed by the cf* colour codes: 1 markup, 2 attribute name, 3 attribute value, 5 BI
    ''' tag, 6 text, 7 comment, 9 namespaces.
    ''' </summary>
    Private Shared cColors As Color() = New Color() {Color.FromArgb(123, 123, 123), Color.FromArgb(0, 0, 0), Color.FromArgb(255, 0, 0), Color.FromArgb(0, 0, 255), Color.FromArgb(0, 0, 0), Color.FromArgb(165, 42, 42), Color.FromArgb(0, 128, 0), Color.FromArgb(169, 169, 169), Color.FromArgb(123, 123, 123), Color.FromArgb(128, 0, 128)}

    ''' <summary>
    ''' Runs once, before the class is first used, so registry changes take effect only after the
    ''' process restarts.
    ''' </summary>
    Shared Sub New()
        cIndentingSpaces = BExRegistryServices.RegistryGetInt("WAD", "IndentingSpaces", 4)
        cInsertBlanks = BExRegistryServices.RegistryGetBool("WAD", "InsertBlanks", True)
    End Sub

    ''' <summary>
    ''' The order is required: building the text fills the colour queue, and the control must hold
    ''' that text before PaintControl selects ranges in it. Painting empties the queue, so each call
    ''' uses a fresh private instance.
    ''' </summary>
    Shared Sub FormatXMLInRTFBOX(ByVal iXMLDoc As XmlDocument, ByVal iRTFControl As Windows.Forms.RichTextBox)
        Dim lPrinter As New WADXMLPrettyPrint
        lPrinter.ApplyTemplates(iXMLDoc, 0)
        iRTFControl.Text = lPrinter.mSW.GetStringBuilder.ToString
        lPrinter.CleanseQueue()
        lPrinter.PaintControl(iRTFControl)
        iRTFControl.Visible = True
    End Sub

    ''' <summary>
    ''' Keeps only the entries whose colour differs from the entry before. Starting at 127, which no
    ''' cf* code uses, makes sure the first entry is always kept. Example: colours 1,1,2,2,1 become
    ''' 1,2,1.
    ''' </summary>
    Private Sub CleanseQueue()
        Dim lAktFarbcode As Byte = 127
        Dim lNewQueue As New Queue
        Console.WriteLine(mColorPos.Count.ToString)
        Dim lColorPos As Colorpos
        While (mColorPos.Count > 0)
            lColorPos = CType(mColorPos.Dequeue, Colorpos)
            If lColorPos.mColor <> lAktFarbcode Then
                lNewQueue.Enqueue(lColorPos)
                lAktFarbcode = lColorPos.mColor
            End If
        End While
        mColorPos = lNewQueue
        Console.WriteLine(mColorPos.Count.ToString)
    End Sub

    ''' <summary>
    ''' Each queue entry marks where a new colour starts. The text from the previous entry up to
    ''' this one is painted in the previous colour, and colour 0 is left unpainted. Offsets come
    ''' from the StringBuilder, so they match the control only if the control keeps the text
    ''' unchanged.
    ''' </summary>
    Private Sub PaintControl(ByVal iControl As Windows.Forms.RichTextBox)
        iControl.SuspendLayout()
        ' Hides the selection while the runs are selected one by one, and restores the caller's
        ' setting afterwards.
        Dim lHideSelection As Boolean = iControl.HideSelection
        iControl.HideSelection = True
        Dim lLastPos As Int32 = 0
        Dim lLastColor As Byte = 0
        Dim lNewPos As Colorpos
        Dim lTextAsString As String = iControl.Text
        While (mColorPos.Count <> 0)
            lNewPos = CType(mColorPos.Dequeue, Colorpos)
            If lLastColor <> 0 Then
                iControl.Select(lLastPos, lNewPos.mPos - lLastPos)
                iControl.SelectionColor = GetColor(lLastColor)
            End If
            lLastColor = lNewPos.mColor
            lLastPos = lNewPos.mPos
        End While
        'remain:
        If lLastPos < lTextAsString.Length Then
            iControl.Select(lLastPos, lTextAsString.Length - lLastPos)
            iControl.SelectionColor = GetColor(lLastColor)
        End If
        iControl.HideSelection = lHideSelection
        iControl.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Codes below 10 index the palette directly. Code 33 (cfLinkValue) has its own fixed colour.
    ''' </summary>
    Private Function GetColor(ByVal iByte As Byte) As Color
        If iByte < 10 Then
            Return cColors(iByte)
        Else
            Select Case iByte
                Case 33
                    Return Color.FromArgb(200, 125, 255)
                Case Else
                    Return cColors(iByte)
            End Select
        End If
    End Function


    Private Sub New()
    End Sub
    ''' <summary>
    ''' The writer wraps mSB, so mSW.GetStringBuilder.Length in Sc is the offset where the next
    ''' write starts.
    ''' </summary>
    Private mSB As New StringBuilder(10000) : Private mSW As New StringWriter(mSB)
    'ColorPos
    Private Structure Colorpos
        Friend mColor As Byte
        Friend mPos As Int32

        Public Sub New(ByVal iColor As Byte, ByVal iPos As Int32)
            mColor = iColor
            mPos = iPos
        End Sub
    End Structure

    ''' <summary>
    ''' A single carriage return serves as the line break. sw turns CRLF into CR so that all breaks
    ''' are one character long.
    ''' </summary>
    Private mLineBreak As String = Chr(13)
    Private Const cfMarkup As Byte = 1
    Private Const cfAttrName As Byte = 2
    Private Const cfAttrValue As Byte = 3
    Private Const cf4 As Byte = 4
    Private Const cfBITag As Byte = 5
    Private Const cfText As Byte = 6
    Private Const cfComment As Byte = 7
    Private Const cf8 As Byte = 8
    Private Const cfNamespaces As Byte = 9
    Private Const cfLinkValue As Byte = 33

    ''' <summary>
    ''' FIFO of Colorpos, filled in output order by Sc, so the offsets only ever grow.
    ''' </summary>
    Private mColorPos As New Queue(500)


#Region "pp"
    ''' <summary>
    ''' Element, comment and text nodes are formatted. Declaration, document, entity-reference and
    ''' whitespace nodes are written raw and keep the current colour. Attributes and processing
    ''' instructions produce no output.
    ''' </summary>
    Public Sub OutputNode(ByVal iXMLNode As XmlNode, ByVal iIndent As Int32)
        Select Case iXMLNode.NodeType
            Case XmlNodeType.Element
                OutputElement(CType(iXMLNode, XmlElement), iIndent)
            Case XmlNodeType.XmlDeclaration
                sw(iXMLNode.OuterXml)
            Case XmlNodeType.CDATA
                sw("<![CDATA[") : sw(CType(iXMLNode, XmlCDataSection).Data) : sw("]]>")
            Case XmlNodeType.Comment
                OutputComment(CType(iXMLNode, XmlComment), iIndent)
            Case XmlNodeType.Document
                sw(iXMLNode.OuterXml)
            Case XmlNodeType.EntityReference
                sw(iXMLNode.OuterXml)
            Case XmlNodeType.SignificantWhitespace
                sw(iXMLNode.OuterXml)
            Case XmlNodeType.Text
                OutputText(CType(iXMLNode, XmlText), iIndent)
            Case XmlNodeType.Whitespace
                sw(iXMLNode.OuterXml)
            Case XmlNodeType.Attribute
                'Nothing
            Case XmlNodeType.ProcessingInstruction
            Case Else
                Log.Debug.Fail("XX", "")
        End Select
    End Sub


    ''' <summary>
    ''' Only elements in the BI namespace get the "bi:" treatment. All other elements keep their own
    ''' qualified name.
    ''' </summary>
    Public Sub OutputElement(ByVal iXMLNode As XmlElement, ByVal iIndent As Int32)
        Select Case iXMLNode.NamespaceURI
            Case "http://xml.sap.com/2005/01/bi/wad/bisp"
                OutputBIElement(iXMLNode, iIndent)
            Case Else
                OutputOtherElement(iXMLNode, iIndent)
        End Select
    End Sub

    ''' <summary>
    ''' The name attribute is uppercased on every BI element except "attribute", e.g. name="item_1"
    ''' is written as "ITEM_1".
    ''' </summary>
    Private Sub OutputBIElement(ByVal iXMLNode As XmlElement, ByVal iIndent As Int32)
        If iXMLNode.LocalName = "attribute" Then
            OutputBIElement(iXMLNode, iIndent, False)
        Else
            OutputBIElement(iXMLNode, iIndent, True)
        End If
    End Sub
    ''' <summary>
    ''' Writes "&lt;bi:" plus the local name, whatever prefix the source used. The name attribute
    ''' always comes first, and every attribute ends with a space, so the tag ends as "... &gt;" or
    ''' "... /&gt;".
    ''' </summary>
    Private Sub OutputBIElement(ByVal iXMLNode As XmlElement, ByVal iIndent As Int32, ByVal iTOUpper As Boolean)
        Indent(iIndent)
        Sc(cfBITag)
        sw("<bi:" & iXMLNode.LocalName)
        sw(" ")
        If iXMLNode.HasAttribute("name") Then
            Sc(cfAttrName) : sw("name") : Sc(cfMarkup) : sw("=""") : Sc(cfAttrValue)
            If iTOUpper Then
                sw(AsAttribute(iXMLNode.GetAttribute("name").ToUpper))
            Else
                sw(AsAttribute(iXMLNode.GetAttribute("name")))
            End If
            Sc(cfMarkup) : sw(""" ")
        End If
        Dim lXMLAttribute As XmlAttribute
        For Each lXMLAttribute In iXMLNode.Attributes
            Select Case True
                ' Any attribute whose local name is "name" is skipped here, because it was already
                ' written first.
                Case lXMLAttribute.LocalName = "name"
                Case lXMLAttribute.Name = "xmlns" Or lXMLAttribute.Prefix = "xmlns"
                    ' Declarations of the three standard namespaces are dropped, because InsertNSP
                    ' writes them once on the top-level element.
                    If Not isStandardNSP(lXMLAttribute.Value) Then
                        Sc(cfAttrName) : sw(lXMLAttribute.Name) : Sc(cfMarkup) : sw("=""") : Sc(cfAttrValue)
                        sw(AsAttribute(lXMLAttribute.Value))
                        Sc(cfMarkup) : sw(""""c) : sw(" "c)
                    End If
                Case Else
                    Sc(cfAttrName) : sw(lXMLAttribute.Name) : Sc(cfMarkup) : sw("=""") : Sc(cfAttrValue)
                    sw(AsAttribute(lXMLAttribute.Value))
                    Sc(cfMarkup) : sw(""" ")
            End Select
        Next
        'close:
        Sc(cfBITag)
        ' Indent 0 means an element written directly under the document, as long as
        ' cIndentingSpaces is not zero.
        If iIndent = 0 Then
            InsertNSP()
        End If
        If HasContentChildren(iXMLNode) Then
            swCloseEndTag()
            ' A single text or comment child, or the children of a jsp element, stay on the same
            ' line as the opening tag.
            If Not HasOnlyOneNode(iXMLNode) Then
                swLineBreak()
            End If
            ApplyTemplates(iXMLNode, iIndent + cIndentingSpaces)
            If Not HasOnlyOneNode(iXMLNode) Then
                Indent(iIndent)
            End If
            Sc(cfBITag)
            sw("</bi:" & iXMLNode.LocalName & ">" & mLineBreak)
        Else
            sw("/>" & mLineBreak)
        End If
    End Sub
    ''' <summary>
    ''' Declares the html, bi and jsp namespaces in the namespace colour, then switches back to the
    ''' markup colour for the closing bracket.
    ''' </summary>
    Private Sub InsertNSP()
        Sc(cfNamespaces)
        sw(" xmlns=""http://www.w3.org/TR/REC-html40"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:jsp=""http://java.sun.com/JSP/Page"" ")
        Sc(cfMarkup)
    End Sub

    ''' <summary>
    ''' Returns true at the first text, comment, element or CDATA child. Other node types, such as
    ''' whitespace, are traced but do not count as content, so &lt;bi:x&gt; &lt;/bi:x&gt; is written
    ''' as an empty element.
    ''' </summary>
    Private Function HasContentChildren(ByVal iXMLNode As XmlNode) As Boolean
        For Each lXMLNode As XmlNode In iXMLNode.ChildNodes
            Select Case lXMLNode.NodeType
                Case XmlNodeType.Text, XmlNodeType.Comment, XmlNodeType.Element, XmlNodeType.CDATA
                    Return True
                Case XmlNodeType.Attribute
                    'nothing
                Case Else
                    Log.Trace.Fail("Strange Nodetype as child: " & CInt(lXMLNode.NodeType) & ": " & lXMLNode.OuterXml, "")
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' A comment always sits on its own line; swLineBreak does not add a second break after one.
    ''' </summary>
    Private Sub OutputComment(ByVal iXMLNode As XmlComment, ByVal iIndent As Int32)
        swLineBreak()
        Sc(cfComment)
        sw("<!--") : sw(EscapingServices.HTMLEncode(iXMLNode.Data)) : sw("-->")
        swLineBreak()
    End Sub

    ''' <summary>
    ''' A text that opens a mixed parent starts on a new line. A lone text child is written inline,
    ''' without indentation or line breaks.
    ''' </summary>
    Private Sub OutputText(ByVal iXMLNode As XmlText, ByVal iIndent As Int32)
        If iXMLNode.ParentNode IsNot Nothing AndAlso iXMLNode.ParentNode.FirstChild Is iXMLNode AndAlso iXMLNode.ParentNode.ChildNodes.Count > 1 Then
            swLineBreak()
        End If
        If iXMLNode.ParentNode Is Nothing OrElse Not HasOnlyOneNode(iXMLNode.ParentNode) Then
            Indent(iIndent)
        End If
        Sc(cfText)
        ' The data is HTML-encoded, then AsText trims it and turns its internal line breaks into
        ' spaces, so it always takes up one line.
        sw(AsText(EscapingServices.HTMLEncode(iXMLNode.Data)))
        If iXMLNode.ParentNode Is Nothing OrElse Not HasOnlyOneNode(iXMLNode.ParentNode) Then
            ' With a parent, one of these two branches always holds, so a text that is not inline
            ' always ends its line. A parentless text never does.
            If iXMLNode.ParentNode IsNot Nothing AndAlso iXMLNode.ParentNode.LastChild Is iXMLNode Then
                swLineBreak()
            Else
                If iXMLNode.NextSibling IsNot Nothing Then
                    swLineBreak()
                End If
            End If
        End If
    End Sub

#Region "Other Element"
    ''' <summary>
    ''' Exactly the URIs that InsertNSP declares, so declarations of these are not written a second
    ''' time.
    ''' </summary>
    Private Function isStandardNSP(ByVal iNSPURI As String) As Boolean
        Return iNSPURI = "http://xml.sap.com/2005/01/bi/wad/bisp" OrElse iNSPURI = "http://www.w3.org/TR/REC-html40" OrElse iNSPURI = "http://java.sun.com/JSP/Page"
    End Function
    ''' <summary>
    ''' Maps a known prefix to its URI. "html" and "h" map to the same URI. An unknown prefix gives
    ''' "urn:unknown", which matches no real namespace.
    ''' </summary>
    Private Function NSPUri(ByVal iPrefix As String) As String
        Select Case iPrefix
            Case "jsp"
                Return "http://java.sun.com/JSP/Page"
            Case "html", "h"
                Return "http://www.w3.org/TR/REC-html40"
            Case "bi"
                Return "http://xml.sap.com/2005/01/bi/wad/bisp"
            Case Else
                Log.Debug.Fail("Unknown prefix: " & iPrefix, "")
                Return "urn:unknown"
        End Select
    End Function
    Private Sub OutputOtherElement(ByVal ixmlNode As XmlElement, ByVal iIndent As Int32)
        Select Case True
            ' After any earlier sibling jsp:expression (not only the one directly before), no
            ' indentation is written, so the element continues the current line.
            Case PrecedingSiblingTest(ixmlNode, "jsp", "expression")
            Case Else
                Indent(iIndent)
        End Select
        Sc(cfMarkup) : sw("<") : sw(ixmlNode.Name) : sw(" ")
        'attributes
        Dim lXMLAttribute As XmlAttribute
        For Each lXMLAttribute In ixmlNode.Attributes
            Select Case True
                Case lXMLAttribute.Name = "xmlns" Or lXMLAttribute.Prefix = "xmlns"
                    If Not isStandardNSP(lXMLAttribute.Value) Then
                        Sc(cfAttrName) : sw(lXMLAttribute.Name) : Sc(cfMarkup) : sw("=""") : Sc(cfAttrValue)
                        sw(AsAttribute(lXMLAttribute.Value))
                        Sc(cfMarkup) : sw(""""c) : sw(" "c)
                    End If
                Case lXMLAttribute.Name = "href" Or lXMLAttribute.Name = "src"
                    ' The values of href and src get the link colour (33) instead of the normal
                    ' attribute-value colour.
                    Sc(cfAttrName) : sw(lXMLAttribute.Name) : Sc(cfMarkup) : sw("=""") : Sc(cfLinkValue)
                    sw(AsAttribute(lXMLAttribute.Value))
                    Sc(cfMarkup) : sw(""""c) : sw(" "c)
                Case Else
                    Sc(cfAttrName) : sw(lXMLAttribute.Name) : Sc(cfMarkup) : sw("=""") : Sc(cfAttrValue)
                    sw(AsAttribute(lXMLAttribute.Value))
                    Sc(cfMarkup) : sw(""""c) : sw(" "c)
            End Select
        Next

        'close
        Sc(cfMarkup)
        If iIndent = 0 Then
            InsertNSP()
        End If

        Select Case True
            ' Inline layout: single text or comment child, or a jsp element with any children. The
            ' element stays on one line unless text follows it.
            Case HasOnlyOneNode(ixmlNode)
                swCloseEndTag()
                ApplyTemplates(ixmlNode, iIndent + cIndentingSpaces)

                ' A comment child ends with a line break, so the closing tag needs indenting to
                ' line up again.
                If ixmlNode.LastChild IsNot Nothing AndAlso ixmlNode.LastChild.NodeType = XmlNodeType.Comment Then
                    Indent(iIndent)
                End If
                Sc(cfMarkup)
                sw("</") : sw(ixmlNode.Name) : swCloseEndTag()
                If NotFollowedByText(ixmlNode) Then
                    swLineBreak()
                End If
            ' Block layout: children start on a new line, and the closing tag sits on its own
            ' indented line.
            Case HasChildElement(ixmlNode)
                swCloseEndTag()
                swLineBreak()
                ApplyTemplates(ixmlNode, iIndent + cIndentingSpaces)
                Indent(iIndent)
                Sc(cfMarkup)
                sw("</") : sw(ixmlNode.Name) : swCloseEndTag()
                swLineBreak()
            ' Mixed text, CDATA or comments without elements: no break after ">". OutputText and
            ' OutputComment insert their own breaks.
            Case HasChildTextOrComment(ixmlNode)
                swCloseEndTag()
                ApplyTemplates(ixmlNode, iIndent + cIndentingSpaces)
                Indent(iIndent)
                Sc(cfMarkup)
                sw("</") : sw(ixmlNode.Name) : swCloseEndTag()
                swLineBreak()
            ' No content children at all, so the element is written self-closing.
            Case True
                sw("/>") : swLineBreak()
        End Select
    End Sub

    ''' <summary>
    ''' Same tests as HasOnlyOneNode, but without the single-child check, e.g.
    ''' &lt;a&gt;x&lt;b/&gt;&lt;/a&gt; gives true here and false there.
    ''' </summary>
    Private Function Complex1(ByVal ixmlNode As XmlNode) As Boolean
        If ixmlNode.FirstChild IsNot Nothing Then
            If ixmlNode.FirstChild.NodeType = XmlNodeType.Text Then
                Return True
            ElseIf ixmlNode.FirstChild.NodeType = XmlNodeType.Comment Then
                Return True
            ElseIf ixmlNode.NodeType = XmlNodeType.Element AndAlso ixmlNode.NamespaceURI = NSPUri("jsp") Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Examples: &lt;span&gt;Hi&lt;/span&gt; gives true, &lt;span&gt;Hi&lt;b/&gt;&lt;/span&gt;
    ''' gives false, and &lt;jsp:x&gt;&lt;a/&gt;&lt;b/&gt;&lt;/jsp:x&gt; gives true because any jsp
    ''' element with a child counts.
    ''' </summary>
    Private Function HasOnlyOneNode(ByVal ixmlNode As XmlNode) As Boolean

        If ixmlNode.FirstChild IsNot Nothing Then
            If ixmlNode.FirstChild.NodeType = XmlNodeType.Text AndAlso ixmlNode.ChildNodes.Count = 1 Then
                Return True
            ElseIf ixmlNode.FirstChild.NodeType = XmlNodeType.Comment AndAlso ixmlNode.ChildNodes.Count = 1 Then
                Return True
            ElseIf ixmlNode.NodeType = XmlNodeType.Element AndAlso ixmlNode.NamespaceURI = NSPUri("jsp") Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Keeps "&lt;/b&gt; tail" on one line when text directly follows the element.
    ''' </summary>
    Private Function NotFollowedByText(ByVal ixmlNode As XmlNode) As Boolean
        If ixmlNode.NextSibling Is Nothing OrElse ixmlNode.NextSibling.NodeType <> XmlNodeType.Text Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans all earlier siblings, not only the one directly before.
    ''' </summary>
    Private Function PrecedingSiblingTest(ByVal ixmlnode As XmlElement, ByVal iNodetype As XmlNodeType) As Boolean
        Dim lPrecedingSibling As XmlNode = ixmlnode.PreviousSibling
        While lPrecedingSibling IsNot Nothing
            If lPrecedingSibling.NodeType = iNodetype Then
                Return True
            End If
            lPrecedingSibling = lPrecedingSibling.PreviousSibling
        End While
        Return False
    End Function
    ''' <summary>
    ''' Matches by local name plus the URI that NSPUri gives for the prefix, so the prefix used in
    ''' the source does not matter.
    ''' </summary>
    Private Function PrecedingSiblingTest(ByVal ixmlNode As XmlElement, ByVal iPrefix As String, ByVal iLocalName As String) As Boolean
        Dim lPrecedingSibling As XmlNode = ixmlNode.PreviousSibling
        While lPrecedingSibling IsNot Nothing
            If lPrecedingSibling.LocalName = iLocalName AndAlso lPrecedingSibling.NamespaceURI = NSPUri(iPrefix) Then
                Return True
            End If
            lPrecedingSibling = lPrecedingSibling.PreviousSibling
        End While
        Return False
    End Function

    Private Function HasChildElement(ByVal iXMLNode As XmlNode) As Boolean
        For Each lXMLNode As XmlNode In iXMLNode.ChildNodes
            If lXMLNode.NodeType = XmlNodeType.Element Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' CDATA counts as text here.
    ''' </summary>
    Private Function HasChildTextOrComment(ByVal iXMLNode As XmlNode) As Boolean
        For Each lXMLNode As XmlNode In iXMLNode.ChildNodes
            Select Case lXMLNode.NodeType
                Case XmlNodeType.Text, XmlNodeType.CDATA
                    Return True
                Case XmlNodeType.Comment
                    Return True
            End Select
        Next
        Return False
    End Function
    ''' <summary>
    ''' Recursion point: each child goes back through OutputNode with the indentation the caller
    ''' chose.
    ''' </summary>
    Private Sub ApplyTemplates(ByVal iXMLNode As XmlNode, ByVal iIndent As Int32)
        Dim lChild As XmlNode
        For Each lChild In iXMLNode.ChildNodes
            OutputNode(lChild, iIndent)
        Next
    End Sub
#End Region

    Private Sub Indent(ByVal iIndent As Int32)
        sw(New String(" "c, iIndent))
    End Sub

    Private Function AsAttribute(ByVal iSTr As String) As String
        ' Escapes quotes, angle brackets and apostrophes; "&" is left as it is. Example: a"b
        ' becomes a&quot;b.
        Return iSTr.Replace("""", "&quot;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("'", "&apos;")
    End Function

    Private Function AsText(ByVal iSTr As String) As String
        iSTr = iSTr.Replace("<", "&lt;").Replace(">", "&gt;")
        ' Trimming happens before the line-break replacement, so only interior CR and LF become
        ' spaces. Since CR and LF are each replaced first, "a" CRLF "b" becomes "a  b" with two
        ' spaces.
        iSTr = iSTr.Trim.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbCr & vbLf, " ")
        Return iSTr
    End Function

#Region "Stream-Methods"
    ''' <summary>
    ''' Collapses the leading and the trailing whitespace run each into one space. Example: LF + "
    ''' ab " + TAB gives " ab ". All-whitespace input gives "", and Nothing or "" is returned
    ''' unchanged.
    ''' </summary>
    Private Function EncodeAsTextAndTrimToOneLeadingTraillingSpace(ByVal iString As String) As String
        If iString Is Nothing Then Return iString
        Dim lLength As Int32 = iString.Length
        If lLength = 0 Then Return iString

        Dim lFirstNewNonWS As Int32 = 0
        Dim lLastNewNonWS As Int32 = lLength - 1 'Index, not length
        'Find First non WS Char:
        While lFirstNewNonWS < lLength AndAlso IsXmlWhiteSpaceForHtml(iString.Chars(lFirstNewNonWS))
            lFirstNewNonWS += 1
        End While
        If lFirstNewNonWS = lLength Then Return ""
        While lLastNewNonWS >= 0 AndAlso IsXmlWhiteSpaceForHtml(iString.Chars(lLastNewNonWS))
            lLastNewNonWS -= 1
        End While
        ' No whitespace at either end, so the input is returned as it is.
        If lFirstNewNonWS = 0 AndAlso lLastNewNonWS = lLength - 1 Then
            'remain
            Return iString
        Else
            Dim lnewText As String = iString.Substring(lFirstNewNonWS, lLastNewNonWS - lFirstNewNonWS + 1)
            If lFirstNewNonWS <> 0 Then lnewText = " " & lnewText
            If lLastNewNonWS <> lLength - 1 Then lnewText = lnewText & " "

            Return lnewText
        End If
    End Function


    ''' <summary>
    ''' Whitespace here means only LF, CR, TAB and space. Other Unicode spaces, such as the no-break
    ''' space, count as content.
    ''' </summary>
    Private Shared Function IsXmlWhiteSpaceForHtml(ByVal c As String) As Boolean
        Select Case c
            Case vbLf, vbCr, vbTab, " "
                Return True
            Case Else
                Return False
        End Select
    End Function
#End Region

#End Region


#Region "swsw"
    ''' <summary>
    ''' CRLF becomes a single CR, so string content uses the same one-character break as mLineBreak.
    ''' </summary>
    Private Sub sw(ByVal iStr As String)
        ' A no-break space is written as "&#160;" so it stays visible. The Char overload below
        ' skips both replacements.
        mSW.Write(iStr.Replace(vbCrLf, vbCr).Replace(ChrW(160), "&#160;"))
    End Sub
    Private Sub sw(ByVal iStr As Char)
        mSW.Write(iStr)
    End Sub
    ''' <summary>
    ''' Builds the whole output as a string on each call to check its end, so repeated breaks
    ''' collapse into one.
    ''' </summary>
    Private Sub swLineBreak()
        If Not mSW.ToString.EndsWith(mLineBreak) Then
            mSW.Write(mLineBreak)
        End If
    End Sub
    ''' <summary>
    ''' Writes no colour entry, so "&gt;" takes the colour last set by Sc.
    ''' </summary>
    Private Sub swCloseEndTag()
        mSW.Write(">")
    End Sub
    ''' <summary>
    ''' Must come before the text it colours: it records the current length as the start of the run.
    ''' </summary>
    Private Sub Sc(ByVal iColor As Byte)
        mColorPos.Enqueue(New Colorpos(iColor, mSW.GetStringBuilder.Length))
    End Sub
#End Region

End Class
