''' <summary>
''' Runs the test entry points end to end on the shipped sample page: the reverse-parse driver, the
''' tag locator with its file and console output, and the test window that Start opens. The tests
''' share the output file driver.out, the tag path from sample.tlp, and the short names and indent
''' setting that Helpers loads once beforehand. Several checks compare against
''' WADTLSimpleParse.CleansedText and OffsetList, so each such check must follow the call that last
''' rebuilt the parse. Line endings are dropped before comparing, so the checks hold whether the
''' sample uses CRLF or LF.
''' </summary>
Public Class DriverTests
  Private Shared ReadOnly mOut As String = IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "driver.out")
  ''' <summary>
  ''' The file holds the tag-location path of TABLE_1 in the sample, and the window is expected to
  ''' show this same path after it loads.
  ''' </summary>
  Private Shared ReadOnly mTablePath As String = IO.File.ReadAllText(IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "sample.tlp"))
  Private Const cTable As String = "<bi:item type=""ANALYSIS_ITEM"" name=""TABLE_1"">"

  ''' <summary>
  ''' The element in the sample that starts with iStartTag, up to its closing tag.
  ''' </summary>
  Private Shared Function Element(ByVal iStartTag As String, ByVal iEndTag As String) As String
    Dim lStart As Integer = Helpers.SampleText.IndexOf(iStartTag)
    ' The length runs from the start tag to the end of the first closing tag after it. For a start
    ' at 10 and "</p>" at 30, that is 30 + 4 - 10 = 24 characters.
    Return Helpers.SampleText.Substring(lStart, Helpers.SampleText.IndexOf(iEndTag, lStart) + iEndTag.Length - lStart)
  End Function

  ' The page with the marker, then the HTML, item and param tokens at the position.
  <Test> Public Sub ReverseParseReportsTheTokensAtAPosition()
    Dim lPos As Integer = Helpers.SampleText.IndexOf("DATA_PROVIDER_REF")
    test.WADREVERSEPARSETEST.wadREVERSPARSETEST(Helpers.SamplePath, mOut, lPos, Helpers.TagListPath)
    Dim lOut As String = IO.File.ReadAllText(mOut).Replace(vbCr, "")
    ' The output opens with the whole page, with the marker placed exactly at the queried
    ' position.
    StringAssert.StartsWith(Helpers.SampleText.Insert(lPos, "<!HERE!>").Replace(vbCr, ""), lOut)
    StringAssert.Contains("currentHTML: " & vbLf & "nothing", lOut)
    ' The position lies inside TABLE_1's DATA_PROVIDER_REF param, so the item is reported as its
    ' type followed by the full element text in brackets.
    StringAssert.Contains("currentMDItem: " & vbLf & "item/ANALYSIS_ITEM[" & Element(cTable, "</bi:item>") & "][", lOut)
    StringAssert.Contains("currentMDParam: " & vbLf & "param/DATA_PROVIDER_REF[<bi:param name=""DATA_PROVIDER_REF"" value=""DP_1"" />][", lOut)

    ' Text inside a plain paragraph, outside any bi tag, yields an HTML token but no item or
    ' param.
    test.WADREVERSEPARSETEST.wadREVERSPARSETEST(Helpers.SamplePath, mOut, Helpers.SampleText.IndexOf("See the"), Helpers.TagListPath)
    lOut = IO.File.ReadAllText(mOut).Replace(vbCr, "")
    StringAssert.Contains("currentHTML: " & vbLf & "p/[" & Element("<p>", "</p>") & "][", lOut)
    StringAssert.Contains("currentMDItem: " & vbLf & "nothing", lOut)
    StringAssert.Contains("currentMDParam: " & vbLf & "nothing", lOut)

    test.WADREVERSEPARSETEST.wadREVERSPARSETEST(Helpers.SamplePath, mOut, 5, Helpers.TagListPath)
    lOut = IO.File.ReadAllText(mOut).Replace(vbCr, "")
    ' At position 5 the only HTML token is the root, which spans the whole sample with the range
    ' [length,0].
    StringAssert.Contains("currentHTML: " & vbLf & "!root/[" & Helpers.SampleText.Replace(vbCr, "") & "][" & Helpers.SampleText.Length & ",0]", lOut)
    StringAssert.EndsWith("currentMDItem: " & vbLf & "nothing" & vbLf & "currentMDParam: " & vbLf & "nothing", lOut)
  End Sub

  ' The parse tree goes to the file; the located tag and the marked page to standard output.
  <Test> Public Sub TestLocateWritesTheTreeAndTheFoundTag()
    Dim lConsole As New IO.StringWriter
    Dim lStdOut As IO.TextWriter = Console.Out
    ' TESTLOCATE writes to Console.Out, which is captured here and restored in Finally even if a
    ' call throws.
    Console.SetOut(lConsole)
    Try
      test.WADTagLocatorTest.TESTLOCATE(Helpers.SamplePath, mOut, mTablePath, Helpers.TagListPath)
      ' This path names an item ID that does not exist, so this call prints "Not found".
      test.WADTagLocatorTest.TESTLOCATE(Helpers.SamplePath, mOut, ":html[1|1|]/bi:item[1|1|@id='NONE']", Helpers.TagListPath)
    Finally
      Console.SetOut(lStdOut)
    End Try
    Dim lOrigStart As Integer = Helpers.SampleText.IndexOf(cTable)
    ' Comments and CDATA become short placeholders in the cleansed text, so the cleansed start
    ' differs from the original one.
    Dim lCleansedStart As Integer = WADTLSimpleParse.CleansedText.IndexOf(cTable)
    StringAssert.StartsWith("Found: Start=" & lCleansedStart & " End=", lConsole.ToString)
    StringAssert.Contains("OrigStart=" & lOrigStart & "OrigEnd=", lConsole.ToString)
    StringAssert.Contains(Helpers.SampleText.Insert(lOrigStart, "<!!!!!HERE!!!!!>"), lConsole.ToString)
    StringAssert.EndsWith("Not found" & Environment.NewLine, lConsole.ToString)
    Dim lTree As String = IO.File.ReadAllText(mOut)
    StringAssert.StartsWith(" :!root[0|", lTree)
    StringAssert.Contains("bi:item[" & lCleansedStart & "|", lTree)
    ' The tree file ends with the offset list's dump from the last parse.
    StringAssert.EndsWith(WADTLSimpleParse.OffsetList.DumpToString & Environment.NewLine, lTree)
  End Sub

  ' The window as the start opens it: Load, Locate, LoadNav with a choice, RP1 and Color.
  <Test> Public Sub TestWindowLoadsLocatesNavigatesAndColours()
    ' Start passes relative file names, so the working directory must be the test directory.
    Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
    Dim lWindow As test.WADTagLocatorTest = Start.CreateWindow("sample.html", "sample.tlp")
    lWindow.Show()
    Dim lText As String = lWindow.txtOrig.Text
    Assert.AreEqual(Helpers.SampleText, lText)
    StringAssert.Contains("<script><CDATA/></script>", lWindow.txtCleansed.Text)
    StringAssert.Contains("{TABLE_1/ANALYSIS_ITEM/}", lWindow.txtParseTree.Text)
    Assert.AreEqual(mTablePath, lWindow.txtTLPath.Text)

    lWindow.btnLocate.PerformClick()
    Assert.AreEqual(lText.IndexOf(cTable).ToString, lWindow.txtStartOrig.Text)
    Assert.AreEqual(WADTLSimpleParse.CleansedText.IndexOf(cTable).ToString, lWindow.txtStart.Text)
    lWindow.txtTLPath.Text = TagLocatorTests.cButtons
    lWindow.btnLocate.PerformClick()
    Assert.AreEqual(lText.IndexOf("<bi:item type=""BUTTON_GROUP_ITEM""").ToString, lWindow.txtStartOrig.Text)

    lWindow.btnLoadNavigator.PerformClick()
    ' The five entries are the item, command and data-provider locations that getObjectKeyList
    ' finds in the sample.
    Assert.AreEqual(5, lWindow.ctlLoadNavigator.cmbMDItems.Items.Count)
    ' Choosing an entry locates its tag right away, without clicking Locate.
    lWindow.ctlLoadNavigator.cmbMDItems.SelectedIndex = 1
    Assert.AreEqual(lText.IndexOf("<bi:item type=""CONTAINER_ITEM""").ToString, lWindow.txtStartOrig.Text)

    ' With the caret two characters inside <body>, RP1 selects the whole body element and reports
    ' where it starts.
    lWindow.txtOrig.Select(lText.IndexOf("<body>") + 2, 0)
    lWindow.Button1.PerformClick()
    Assert.AreEqual(Element("<body>", "</body>"), lWindow.txtOrig.SelectedText)
    Assert.AreEqual(lText.IndexOf("<body>").ToString, lWindow.txtSelPos.Text)

    lWindow.btnColor.PerformClick()
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(lWindow.txtOrig.Rtf, "<bi:data_provider").ToArgb)

    ' RP1 with the caret in a leading comment, before every tag, leaves the caret where it is.
    lWindow.txtOrig.Text = "<!-- a leading note -->" & lText
    lWindow.btnLocate.PerformClick()
    lWindow.txtOrig.Select(1, 0)
    lWindow.Button1.PerformClick()
    ' With the caret inside a leading comment, before every tag, the reported position stays at 1.
    Assert.AreEqual("1", lWindow.txtSelPos.Text)
    lWindow.Close()
  End Sub
End Class
