Public Class LocationTests
  ' Every item, command and data provider with its depth, and a tag location that leads back
  ' to its own tag.
  <Test> Public Sub GetObjectKeyListListsItemsWithLocationsThatResolve()
    Dim lList() As WADXMLToMDITemLocationService.WADMDItemLocation = WADXMLToMDITemLocationService.getObjectKeyList(Helpers.SampleDoc)
    Assert.AreEqual({"data_provider:QUERY_VIEW_DATA_PROVIDER:DP_1:0", "item:CONTAINER_ITEM:CONTAINER_1:0", "item:ANALYSIS_ITEM:TABLE_1:1",
                     "item:BUTTON_GROUP_ITEM:BUTTONS_1:0", "command:SET_ITEM_PARAMETERS::1"},
                    Array.ConvertAll(lList, Function(l) l.OBJECTCAT & ":" & l.MDITEMTYPE & ":" & l.ID & ":" & l.DEPTH))
    WADTLSimpleParse.BuildTree(Helpers.SampleText)
    For Each lItem As WADXMLToMDITemLocationService.WADMDItemLocation In lList
      Dim lTag As String = Helpers.TagText(Helpers.SampleText, WADTagLocator.LocateTagToken(lItem.TagLocation, WADTLSimpleParse.ParseTreeRoot))
      Assert.AreEqual("<bi:" & lItem.OBJECTCAT & " type=""" & lItem.MDITEMTYPE & """" & If(lItem.ID = "", "", " name=""" & lItem.ID & """") & ">", lTag)
    Next
  End Sub
End Class

Public Class TagLocatorTests
  Friend Const cButtons As String = ":html[1|1|]/:body[1|2|]/:div[1|2|]/bi:item[2|2|@id='BUTTONS_1']"

  ' The caret lands on the item's tag in the original text, past the head's CDATA and the comment.
  <Test> Public Sub PositionCursorOnTagSelectsTheTagInTheOriginalText()
    Dim lBox As New RichTextBox With {.Text = Helpers.SampleText}
    Dim lOriginal As Integer = lBox.Text.IndexOf("<bi:item type=""BUTTON_GROUP_ITEM""")
    Dim lToken As WADTLSimpleParseToken = WADTagLocator.PositionCursorOnTag(cButtons, lBox)
    Assert.AreEqual("BUTTONS_1", lToken.Id)
    Assert.AreEqual(lOriginal, lBox.SelectionStart)
    Assert.AreEqual(5, lBox.SelectionLength)
    Assert.AreEqual(WADTLSimpleParse.CleansedText.IndexOf("<bi:item type=""BUTTON_GROUP_ITEM"""), WADTagLocator.LocateTagHead(cButtons))
    Assert.Less(WADTagLocator.LocateTagHead(cButtons), lOriginal)

    lBox.Select(0, 0)
    Assert.IsNull(WADTagLocator.PositionCursorOnTag("||" & cButtons, lBox))
    Assert.AreEqual(0, lBox.SelectionStart)
  End Sub

  ' Comments and CDATA become placeholders, and the offset list maps positions both ways.
  <Test> Public Sub ParserCleansesAndMapsPositions()
    Dim lText As String = "<a><!-- a comment --><![CDATA[ x < y ]]><b/></a>"
    WADTLSimpleParse.BuildTree(lText)
    Assert.AreEqual("<a><comment/><CDATA/><b/></a>", WADTLSimpleParse.CleansedText)
    Dim lA As WADTLSimpleParseToken = Child(WADTLSimpleParse.ParseTreeRoot, 0)
    Assert.AreEqual({"comment", "CDATA", "b"}, Array.ConvertAll(lA.Children.ToArray, Function(t) CType(t, WADTLSimpleParseToken).TagName))
    Dim lB As WADTLSimpleParseToken = Child(lA, 2)
    Assert.AreEqual(lText.IndexOf("<b/>"), WADTLSimpleParse.OffsetList.CleansedPosToOrgPos(lB.Startpos))
    Assert.AreEqual(lB.Startpos, WADTLSimpleParse.OffsetList.OrgPosToCleansedPos(lText.IndexOf("<b/>")))
    Assert.AreEqual(lText.Length, lA.TrueEndPos)
  End Sub

  ' A processing instruction is skipped, a close tag with no open tag is kept as NoOpen, an unclosed
  ' tag is force-closed at the end, and a short-named bi tag takes def's name with its name as Id.
  <Test> Public Sub ParserToleratesAnomaliesAndRenamesShortTags()
    Dim lText As String = "<?xml version='1.0'?><a></x><b><bi:p name=""P_1"" /><c>text"
    WADTLSimpleParse.BuildTree(lText)
    Dim lRoot As WADTLSimpleParseToken = WADTLSimpleParse.ParseTreeRoot
    Assert.AreEqual(1, lRoot.Children.Count)
    Dim lA As WADTLSimpleParseToken = Child(lRoot, 0)
    Assert.AreEqual("a", lA.TagName)
    Assert.AreEqual(WADTLSimpleParseToken.WADTLTokenType.NoOpen, Child(lA, 0).TokenType)
    Dim lB As WADTLSimpleParseToken = Child(lA, 1)
    For Each lOpen As WADTLSimpleParseToken In {lA, lB, Child(lB, 1)}
      Assert.AreEqual(WADTLSimpleParseToken.WADTLTokenType.ForcedClose, lOpen.TokenType)
      Assert.AreEqual(lText.Length, lOpen.Endpos)
    Next
    Dim lShort As WADTLSimpleParseToken = Child(lB, 0)
    Assert.AreEqual({"param", "p", "P_1"}, {lShort.TagName, lShort.alternativeTagName, lShort.Id})
    Assert.AreSame(Child(lB, 1), WADTagLocator.LocateTagToken(lText.IndexOf("text"), lRoot))
  End Sub

  ' Either quote works, @name wins over @type, and empty counts match any child; a path with a step
  ' that does not parse, first or later, resolves to nothing.
  <Test> Public Sub PathStepsReadQuotesAndPreferName()
    WADTLSimpleParse.BuildTree("<a><bi:param name=""A""/><bi:param name=""B""/></a>")
    For Each lStep As String In {":a[1|1|]/bi:param[1|1|@name='B' @type='A']", ":a[1|1|]/bi:param[1|1|@name=""B"" @type=""A""]", ":a[||]/bi:param[||@name='B']"}
      Assert.AreEqual("B", WADTagLocator.LocateTagToken(lStep, WADTLSimpleParse.ParseTreeRoot).NonIdAttribute)
    Next
    For Each lPath As String In {"bi:param[1|1|", ":a[1|1|]/", ":a[1|1|]/bi:param"}
      Assert.IsNull(WADTagLocator.LocateTagToken(lPath, WADTLSimpleParse.ParseTreeRoot))
    Next
  End Sub

  ' The text search takes the last step whose ID is named by one tag, with or without a prefix,
  ' and reads the ID as plain text.
  <Test> Public Sub BestTokenPosFindsTheLastStepByIdInTheText()
    Dim lSteps As New Collection
    lSteps.Add(New WADTLToken With {.Prefix = "bi", .Localname = "item", .ID = "T.1"})
    lSteps.Add(New WADTLToken With {.Localname = "p", .ID = "Q"})
    Dim lStrategy As New WADTLStrategy1
    Assert.AreEqual(2, lStrategy.BestTokenPos(lSteps, "<p name=""Q""/><bi:item name=""T.1""/>"))
    Assert.AreEqual(1, lStrategy.BestTokenPos(lSteps, "<p name=""R""/><bi:item name=""T.1""/>"))
    Assert.AreEqual(-1, lStrategy.BestTokenPos(lSteps, "<p name=""R""/><bi:item name=""TX1""/>"))
  End Sub

  ' A unique @id anchors the rest of the path; an @id found twice walks the full path; a step that
  ' matches no child is dropped; a position resolves to the innermost tag, and one before a tag's
  ' start to nothing.
  <Test> Public Sub StrategiesAndPositions()
    Dim lText As String = "<a><b><bi:item name=""T""><bi:param name=""P""/></bi:item></b><c><bi:item name=""T""/><bi:item name=""U""/></c></a>"
    WADTLSimpleParse.BuildTree(lText)
    Dim lRoot As WADTLSimpleParseToken = WADTLSimpleParse.ParseTreeRoot
    Dim lC As WADTLSimpleParseToken = Child(Child(lRoot, 0), 1)
    Assert.AreSame(Child(lC, 1), WADTagLocator.LocateTagToken(":x[1|1|]/bi:item[9|9|@id='U']", lRoot))
    Assert.AreSame(Child(lC, 0), WADTagLocator.LocateTagToken(":a[1|1|]/:c[1|2|]/bi:item[1|1|@id='T']", lRoot))
    Assert.AreSame(lC, WADTagLocator.LocateTagToken(":a[1|1|]/:zzz[1|1|]/:c[1|2|]", lRoot))
    Dim lParam As WADTLSimpleParseToken = WADTagLocator.LocateTagToken(lText.IndexOf("name=""P"""), lRoot)
    Assert.AreEqual("P", lParam.NonIdAttribute)
    Assert.IsNull(WADTagLocator.LocateTagToken(lParam.Startpos - 1, lParam))
  End Sub

  Private Shared Function Child(ByVal iToken As WADTLSimpleParseToken, ByVal iIndex As Integer) As WADTLSimpleParseToken
    Return CType(iToken.Children(iIndex), WADTLSimpleParseToken)
  End Function
End Class
