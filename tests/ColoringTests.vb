Public Class ColoringTests
  ' J3: the tag, an attribute name and its value get their colours.
  <Test> Public Sub TESTTextColoringColoursBiTagAttributeNameAndValue()
    Dim lRtf As String = test.WADREVERSEPARSETEST.TESTTextColoring("<bi:item name=""TABLE_1"">text</bi:item>")
    Assert.AreEqual(Color.Brown.ToArgb, Helpers.RunColor(lRtf, "<bi:item").ToArgb)
    Assert.AreEqual(Color.Red.ToArgb, Helpers.RunColor(lRtf, "name").ToArgb)
    Assert.AreEqual(Color.Blue.ToArgb, Helpers.RunColor(lRtf, "TABLE_1").ToArgb)
    Assert.AreEqual(Color.Green.ToArgb, Helpers.RunColor(lRtf, "text").ToArgb)
  End Sub
End Class
