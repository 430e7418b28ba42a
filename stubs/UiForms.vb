' Stand-in for the larger program's UI library (com.sap.bi.et.wad.ui.Forms and ui.Controls), which is
' not here. Written from this project's callers: each form class is the System.Windows.Forms class of
' the same name, subclassed as it is; BExImageListBox is the item list that WADMDItemTextNavigator fills.
Imports com.sap.bi.et.common.BExControls2

Namespace com.sap.bi.et.wad.ui.Forms
  Public Class Form : Inherits System.Windows.Forms.Form : End Class
  Public Class UserControl : Inherits System.Windows.Forms.UserControl : End Class
  Public Class TextBox : Inherits System.Windows.Forms.TextBox : End Class
  Public Class RichTextBox : Inherits System.Windows.Forms.RichTextBox : End Class
  Public Class Panel : Inherits System.Windows.Forms.Panel : End Class
  Public Class Splitter : Inherits System.Windows.Forms.Splitter : End Class
  Public Class Button : Inherits System.Windows.Forms.Button : End Class
  Public Class Label : Inherits System.Windows.Forms.Label : End Class
  Public Class GroupBox : Inherits System.Windows.Forms.GroupBox : End Class
  Public Class ContextMenu : Inherits System.Windows.Forms.ContextMenu : End Class
  ''' <summary>
  ''' Setting Index moves the entry to that place in its menu and renumbers the entries, as
  ''' Windows Forms does; Mono's MenuItem only stores the number.
  ''' </summary>
  Public Class MenuItem
    Inherits System.Windows.Forms.MenuItem
    Public Shadows Property Index() As Integer
      Get
        Return MyBase.Index
      End Get
      Set(ByVal value As Integer)
        If Parent Is Nothing Then
          MyBase.Index = value
          Return
        End If
        Dim lItems As Menu.MenuItemCollection = Parent.MenuItems
        lItems.Remove(Me)
        lItems.Add(value, Me)
        For lPlace As Integer = 0 To lItems.Count - 1
          CType(lItems(lPlace), System.Windows.Forms.MenuItem).Index = lPlace
        Next
      End Set
    End Property
  End Class
  Public Class Timer : Inherits System.Windows.Forms.Timer : End Class
End Namespace

Namespace com.sap.bi.et.wad.ui.Controls
  ''' <summary>
  ''' A combo box of BExComboItem entries; with an owner-draw mode set, it draws each entry's image,
  ''' indented by its depth, then its text.
  ''' </summary>
  Public Class BExImageListBox
    Inherits System.Windows.Forms.ComboBox
    Private Const cIndentPerDepth As Integer = 10

    ''' <summary>
    ''' Inserts an entry at iIndex, or appends it when iIndex is -1.
    ''' </summary>
    Public Sub Add(ByVal iIndex As Integer, ByVal iKey As String, ByVal iText As String, ByVal iImage As Image, ByVal iDepth As Integer)
      Dim lItem As New BExComboItem(iKey, iText, iImage, iDepth)
      If iIndex = -1 Then Items.Add(lItem) Else Items.Insert(iIndex, lItem)
    End Sub

    ''' <summary>
    ''' The entry with the key, or Nothing.
    ''' </summary>
    Public Function ItemSafe(ByVal iKey As String) As BExComboItem
      For Each lItem As BExComboItem In Items
        If lItem.Key = iKey Then Return lItem
      Next
      Return Nothing
    End Function

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
      e.DrawBackground()
      If e.Index >= 0 AndAlso e.Index < Items.Count Then
        Dim lItem As BExComboItem = CType(Items(e.Index), BExComboItem)
        Dim lX As Integer = e.Bounds.Left + lItem.Depth * cIndentPerDepth
        If lItem.Image IsNot Nothing Then
          e.Graphics.DrawImage(lItem.Image, lX, e.Bounds.Top, e.Bounds.Height, e.Bounds.Height)
          lX += e.Bounds.Height + 2
        End If
        TextRenderer.DrawText(e.Graphics, lItem.Text, e.Font, New Rectangle(lX, e.Bounds.Top, e.Bounds.Right - lX, e.Bounds.Height), e.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
      End If
      e.DrawFocusRectangle()
      MyBase.OnDrawItem(e)
    End Sub
  End Class
End Namespace
