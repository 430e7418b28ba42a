Imports System.Reflection

Public Class MenuTests
  ''' <summary>
  ''' The item holds an INSTRUCTION param that wraps a command and a ROW param, so searching cPage
  ''' for "ROW" or "INSTRUCTION" puts the caret inside a param, which is itself inside the item.
  ''' </summary>
  Private Const cItem As String = "<bi:item type=""T"" name=""I_1""><bi:param name=""INSTRUCTION""><bi:command type=""C""/></bi:param><bi:param name=""ROW"" value=""1""/></bi:item>"
  ''' <summary>
  ''' The HTML comment comes before the item, so tag lookups must step past it; the trailing p
  ''' element gives a caret spot outside any item.
  ''' </summary>
  Private Const cPage As String = "<div><!-- note -->" & cItem & "<p>text</p></div>"
  Private mEditor As WADRTFISColorEditor
  Private mMenu As WADTLContextMenu

  <SetUp> Public Sub Open()
    mEditor = New WADRTFISColorEditor With {.Text = cPage}
    mMenu = New WADTLContextMenu(mEditor)
    ' Text on the clipboard keeps Paste enabled by default; the empty-clipboard test clears it
    ' first.
    Clipboard.SetText("x")
  End Sub

  ''' <summary>
  ''' Opens the menu with iLength characters selected at iCaret and returns the visible entries' texts in menu order.
  ''' </summary>
  Private Function Popup(ByVal iCaret As String, Optional ByVal iLength As Integer = 0) As String()
    ' iCaret is a substring, not an offset: the caret goes to its first occurrence in cPage, even
    ' after the editor text has changed.
    mEditor.Select(cPage.IndexOf(iCaret), iLength)
    ' OnPopup is protected on ContextMenu, so reflection raises the popup as if the user opened
    ' the menu, and the menu rebuilds its entries for the caret.
    GetType(ContextMenu).GetMethod("OnPopup", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mEditor.ContextMenu, {EventArgs.Empty})
    ' Hidden entries are dropped and the rest sorted by Index, so the array follows the menu's
    ' order, with separators as "-".
    Return mMenu.ctxtMenu1.MenuItems.Cast(Of MenuItem).Where(Function(m) m.Visible).OrderBy(Function(m) m.Index).Select(Function(m) m.Text).ToArray
  End Function

  ' The entries for the tag under the caret, hover selection, Cut/Copy state and the click events.
  <Test> Public Sub PopupShowsEntriesForTheTagUnderTheCaret()
    Assert.AreEqual({"Cut", "Copy", "Paste", "-", "Edit T"}, Popup("ROW"))
    Assert.AreEqual("Info for parameter ROW", mMenu.ctxMnuParamInfo.Text)
    ' With nothing selected, Cut and Copy stay disabled; the 3-character selection below enables
    ' both.
    Assert.IsFalse(mMenu.ctxMnuCut.Enabled Or mMenu.ctxMnuCopy.Enabled)
    Assert.AreEqual({"Cut", "Copy", "Paste", "-", "Edit T", "-", "New Command ..."}, Popup("INSTRUCTION"))
    ' Hovering New Command selects the param that encloses the caret, and hovering the item entry
    ' widens the selection to the whole item.
    mMenu.ctxMnuNewCommand.PerformSelect()
    StringAssert.StartsWith("<bi:param name=""INSTRUCTION"">", mEditor.SelectedText)
    mMenu.ctxMnuItemProp.PerformSelect()
    Assert.AreEqual(cItem, mEditor.SelectedText)
    Popup("INSTRUCTION", 3)
    Assert.IsTrue(mMenu.ctxMnuCut.Enabled And mMenu.ctxMnuCopy.Enabled)
    ' Outside the item only the HTML help entry for the enclosing p tag remains, trailing space
    ' included.
    Assert.AreEqual({"Cut", "Copy", "Paste", "-", "Help for html-Tag p "}, Popup("text"))

    Dim lRaised As New List(Of String)
    AddHandler mMenu.ItemRequested, Sub(s, e) lRaised.Add("Item " & e.EventType.ToString)
    AddHandler mMenu.ParamRequested, Sub(s, e) lRaised.Add("Param " & e.EventType.ToString)
    AddHandler mMenu.HTMLRequested, Sub(s, e) lRaised.Add("HTML " & e.EventType.ToString)
    AddHandler mMenu.NewCommandRequested, Sub(s, e) lRaised.Add("NewCommand " & e.EventType.ToString)
    For Each lEntry As MenuItem In {mMenu.ctxMnuItemProp, mMenu.ctxMnuItemInfo, mMenu.ctxMnuParamDocu, mMenu.ctxMnuHTMLInfo, mMenu.ctxMnuNewCommand}
      lEntry.PerformClick()
    Next
    ' Clicks raise one event each, in click order, and EventType tells the actions apart.
    Assert.AreEqual({"Item Edit", "Item Info", "Param Docu", "HTML Info", "NewCommand Docu"}, lRaised)

    mEditor.Text = "<!-- a leading note -->" & cPage
    ' cPage.IndexOf("<div") is 0, which in the prefixed text lies inside the leading comment, so
    ' only the clipboard entries show.
    Assert.AreEqual({"Cut", "Copy", "Paste"}, Popup("<div"))
  End Sub

  ' An empty clipboard disables Paste, on opening and on hovering, and the menu still opens.
  <Test> Public Sub PopupWithAnEmptyClipboardDisablesPaste()
    Clipboard.Clear()
    Assert.AreEqual({"Cut", "Copy", "Paste", "-", "Edit T"}, Popup("ROW"))
    Assert.IsFalse(mMenu.ctxMnuPaste.Enabled)
    ' Hovering Paste checks the clipboard again, and Paste stays disabled.
    mMenu.ctxMnuPaste.PerformSelect()
    Assert.IsFalse(mMenu.ctxMnuPaste.Enabled)
  End Sub

  ' Each kind of tag around the caret is found and selected past the comment; the item's text
  ' is read and replaced.
  <Test> Public Sub IdentifyContextSelectsAndReplacesTheTag()
    mEditor.Select(cPage.IndexOf("ROW"), 0)
    ' With True the found tag is selected; Param takes the bi:param around the caret, and MDItem
    ' takes the whole item.
    Assert.IsTrue(mMenu.IdentifyContext(True, WADTLContextMenu.EnumContextType.Param))
    Assert.AreEqual("<bi:param name=""ROW"" value=""1""/>", mEditor.SelectedText)
    Assert.IsTrue(mMenu.IdentifyContext(True, WADTLContextMenu.EnumContextType.MDItem))
    Assert.AreEqual(cItem, mEditor.SelectedText)
    Assert.AreEqual(cItem, mMenu.currentMDItemString)
    ' Setting currentMDItemString swaps the item's text in the editor.
    mMenu.currentMDItemString = "<bi:item name=""NEW""/>"
    Assert.AreEqual(cPage.Replace(cItem, "<bi:item name=""NEW""/>"), mEditor.Text)

    mEditor.Select(mEditor.Text.IndexOf("text"), 0)
    ' Inside the p element no item or param encloses the caret, but HTML finds the p element.
    Assert.IsFalse(mMenu.IdentifyContext(True, WADTLContextMenu.EnumContextType.MDItem))
    Assert.IsFalse(mMenu.IdentifyContext(True, WADTLContextMenu.EnumContextType.Param))
    Assert.IsTrue(mMenu.IdentifyContext(True, WADTLContextMenu.EnumContextType.HTML))
    Assert.AreEqual("<p>text</p>", mEditor.SelectedText)
    ' With an HTML tag as context, setting the param string leaves the text unchanged.
    mMenu.currentMDParamString = "changes nothing"
    StringAssert.DoesNotContain("changes nothing", mEditor.Text)
  End Sub
End Class
