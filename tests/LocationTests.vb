Public Class LocationTests
  ' J5: every item, command and data provider with its depth, and a tag location that leads back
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
