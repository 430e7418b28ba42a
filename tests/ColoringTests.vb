Public Class ColoringTests
  ' The tag, an attribute name and its value get their colours.
  <Test> Public Sub TESTTextColoringColoursBiTagAttributeNameAndValue()
    Dim lRtf As String = test.WADREVERSEPARSETEST.TESTTextColoring("<bi:item name=""TABLE_1"">text</bi:item>")
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(lRtf, "<bi:item").ToArgb)
    Assert.AreEqual(Color.Red.ToArgb, Helpers.RunColor(lRtf, "name").ToArgb)
    Assert.AreEqual(Color.Blue.ToArgb, Helpers.RunColor(lRtf, "TABLE_1").ToArgb)
    Assert.AreEqual(Color.Green.ToArgb, Helpers.RunColor(lRtf, "text").ToArgb)
  End Sub

  ' The indented layout (2 spaces: IndentingSpaces from the registry; the default is 4), with
  ' coloured runs.
  <Test> Public Sub SetXMLDocColoredTextPrettyPrintsAndColours()
    Dim lDoc As New XmlDocument
    lDoc.LoadXml("<div xmlns=""http://www.w3.org/TR/REC-html40"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp""><bi:item type=""T"" name=""table_1""><bi:param name=""width"" value=""10""/></bi:item><a href=""x.html"">link</a><!-- note --></div>")
    Dim lEditor As New WADRTFISColorEditor
    lEditor.SetXMLDocColoredText(lDoc)
    Assert.AreEqual(String.Join(vbCr, "<div  xmlns=""http://www.w3.org/TR/REC-html40"" xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" xmlns:jsp=""http://java.sun.com/JSP/Page"" >",
                                "  <bi:item name=""TABLE_1"" type=""T"" >", "    <bi:param name=""WIDTH"" value=""10"" />", "  </bi:item>",
                                "  <a href=""x.html"" >link</a>", "<!-- note -->", "</div>", ""), lEditor.Text)
    Dim lRtf As String = lEditor.Rtf
    Assert.AreEqual(Color.FromArgb(165, 42, 42), Helpers.RunColor(lRtf, "<bi:item"))
    Assert.AreEqual(Color.FromArgb(255, 0, 0), Helpers.RunColor(lRtf, "name"))
    Assert.AreEqual(Color.FromArgb(0, 0, 255), Helpers.RunColor(lRtf, "TABLE_1"))
    Assert.AreEqual(Color.FromArgb(200, 125, 255), Helpers.RunColor(lRtf, "x.html"))
    Assert.AreEqual(Color.FromArgb(0, 128, 0), Helpers.RunColor(lRtf, "link"))
    Assert.AreEqual(Color.FromArgb(169, 169, 169), Helpers.RunColor(lRtf, "<!-- note -->"))
  End Sub

  ' A typed tag and one pasted through the menu are coloured once the two-second timer ticks.
  <Test> Public Sub EditsAreRecolouredAfterTheTimer()
    Dim lEditor As New WADRTFISColorEditor With {.Text = "<p>x</p>"}
    Dim lMenu As New WADTLContextMenu(lEditor)
    lEditor.Select(lEditor.TextLength, 0)
    lEditor.SelectedText = "<bi:item name=""A""/>"
    Ui.Pump(1)
    StringAssert.DoesNotContain("\cf", lEditor.Rtf)
    Ui.Pump(2.5)
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(lEditor.Rtf, "<bi:item").ToArgb)
    Clipboard.SetText("<bi:param name=""B""/>")
    lEditor.Select(4, 0)
    lMenu.ctxMnuPaste.PerformClick()
    StringAssert.StartsWith("<p>x<bi:param name=""B""/></p>", lEditor.Text)
    Ui.Pump(3)
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(lEditor.Rtf, "<bi:param").ToArgb)
  End Sub

  ' The pretty printer keeps bi:attribute's name as it is, drops standard namespace declarations
  ' but keeps others, keeps a lone text child on its tag's line, and keeps CDATA.
  <Test> Public Sub PrettyPrinterBranches()
    Dim lDoc As New XmlDocument
    lDoc.LoadXml("<div xmlns=""http://www.w3.org/TR/REC-html40"" xmlns:x=""urn:x""><bi:attribute xmlns:bi=""http://xml.sap.com/2005/01/bi/wad/bisp"" name=""Mixed""/><b>bold</b><p><![CDATA[ c < d ]]></p></div>")
    Dim lBox As New RichTextBox
    WADXMLPrettyPrint.FormatXMLInRTFBOX(lDoc, lBox)
    StringAssert.StartsWith("<div xmlns:x=""urn:x""  xmlns=", lBox.Text)
    StringAssert.Contains(vbCr & "  <bi:attribute name=""Mixed"" />" & vbCr & "  <b >bold</b>" & vbCr, lBox.Text)
    StringAssert.Contains("<![CDATA[ c < d ]]>", lBox.Text)
    Assert.AreEqual(1, lBox.Text.Split({"xmlns:bi="}, StringSplitOptions.None).Length - 1)
  End Sub

  ' Starting inside a comment, only the comment's tail is coloured as a comment: the tags after it
  ' are left alone, and the editor paints again.
  <Test> Public Sub ColorRTFInsideACommentColoursOnlyItsTail()
    Dim lText As String = "<!-- a <bi:x/> -->text<bi:item/>"
    Dim lRtf As String = test.WADREVERSEPARSETEST.TESTTextColoring(lText, 5)
    Assert.AreEqual(Color.DarkGray.ToArgb, Helpers.RunColor(lRtf, "a <bi:x/> -->").ToArgb)
    Assert.AreEqual(Color.Black.ToArgb, Helpers.RunColor(lRtf, "<bi:item/>").ToArgb)
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(test.WADREVERSEPARSETEST.TESTTextColoring(lText), "<bi:item").ToArgb)
    Dim lEditor As New WADRTFISColorEditor With {.Text = lText}
    WADTextColoring.ColorRTF(lEditor, 5)
    Assert.IsFalse(lEditor.fPaintOff)
  End Sub
End Class
