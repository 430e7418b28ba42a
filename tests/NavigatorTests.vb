Imports com.sap.bi.et.common.BExControls2

Public Class NavigatorTests
  ' The entries, a choice, GoNext / GoPrev, and a refill that keeps the choice quietly.
  <Test> Public Sub SetDocumentListsEntriesAndChoosingNavigates()
    Dim lNavigator As New WADMDItemTextNavigator
    Dim lRaised As New List(Of String)
    AddHandler lNavigator.NavigateTo, Sub(s, e) lRaised.Add(e.TagLocation)
    lNavigator.SetDocument(Helpers.SampleDoc)
    Dim lBox As ComboBox = lNavigator.cmbMDItems
    Dim lItems() As BExComboItem = lBox.Items.Cast(Of BExComboItem).ToArray
    ' Entries follow document order, and Depth gives each entry's level, with TABLE_1 and the
    ' command at level 1.
    Assert.AreEqual({"DP_1", "CONTAINER_1", "TABLE_1", "BUTTONS_1", "command:SET_ITEM_PARAMETERS"}, Array.ConvertAll(lItems, Function(i) i.Text))
    Assert.AreEqual({0, 0, 1, 0, 1}, Array.ConvertAll(lItems, Function(i) i.Depth))
    Dim lKeys() As String = Array.ConvertAll(WADXMLToMDITemLocationService.getObjectKeyList(Helpers.SampleDoc), Function(l) l.TagLocation)
    ' Each entry's Key is the TagLocation from the location service, in the same order.
    Assert.AreEqual(lKeys, Array.ConvertAll(lItems, Function(i) i.Key))
    Assert.AreEqual(0, lBox.SelectedIndex)
    ' Filling the box selects the first entry without raising NavigateTo.
    Assert.IsEmpty(lRaised)

    ' Choosing index 2 raises lKeys(2), and the GoNext calls raise lKeys(3) and lKeys(4). The
    ' third GoNext, at the last entry, raises nothing, and GoPrev then raises lKeys(3).
    lBox.SelectedIndex = 2
    lNavigator.GoNext()
    lNavigator.GoNext()
    lNavigator.GoNext()
    lNavigator.GoPrev()
    Assert.AreEqual({lKeys(2), lKeys(3), lKeys(4), lKeys(3)}, lRaised)
    ' From index 3, three GoPrev calls reach 0, and the fourth stays there.
    lNavigator.GoPrev() : lNavigator.GoPrev() : lNavigator.GoPrev() : lNavigator.GoPrev()
    Assert.AreEqual(0, lBox.SelectedIndex)

    lBox.SelectedIndex = 3
    lRaised.Clear()
    ' Refilling keeps the chosen key selected and raises no event.
    lNavigator.SetDocument(Helpers.SampleDoc)
    Assert.AreEqual(lKeys(3), CType(lBox.SelectedItem, BExComboItem).Key)
    Assert.IsEmpty(lRaised)
  End Sub
End Class
