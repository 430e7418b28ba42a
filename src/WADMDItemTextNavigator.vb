' Shows a drop-down of the locations found in an XML document and reports the user's choice
' through the NavigateTo event. SetDocument rebuilds the list through UpdateComboBox.
' UpdateComboBox tries to keep the previous choice by key, then by index, and otherwise falls back
' to the first entry. mUpdateByMe is set around that reselection so that SelectedIndexChanged,
' which otherwise raises NavigateTo, stays silent while the list is refilled. GoNext and GoPrev
' change the index outside that flag, so they do raise the event.
Imports System.Xml
Imports com.sap.bi.et.common.BExControls2
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.wad.wadconst.Resources

Public Class WADMDItemTextNavigator : Inherits wad.ui.Forms.UserControl
#Region "Component Designer"
  ''' <summary>
  ''' Carries the chosen entry's key to NavigateTo handlers as TagLocation; Found is not set
  ''' anywhere in this class.
  ''' </summary>
  Public Class WADMDItemTextNavigatorEventArgs
    Friend Sub New(ByVal iTL As String)
      TagLocation = iTL
    End Sub
    Public TagLocation As String
    Public Found As Boolean
  End Class
  Public Event NavigateTo(ByVal sender As Object, ByVal iTagLocation As WADMDItemTextNavigatorEventArgs)
#End Region
  Private mInitialized As Boolean = False
  ''' <summary>
  ''' True only while UpdateComboBox restores the selection, so that a change made by the code is
  ''' not reported as a navigation.
  ''' </summary>
  Private mUpdateByMe As Boolean = False

#Region "IntraClass Interfaces"
  Public Sub New()
    InitializeComponent()
  End Sub
#End Region
#Region "Construction and Init"
  Public Sub SetDocument(ByVal ixmldoc As XmlDocument)
    UpdateComboBox(ixmldoc)
  End Sub
#End Region
#Region "Navigation"
  ''' <summary>
  ''' Moves the choice one entry on or back, nothing past either end; SelectedIndexChanged then
  ''' raises NavigateTo as for a user's choice.
  ''' </summary>
  Public Sub GoNext()
    If cmbMDItems.SelectedIndex < cmbMDItems.Items.Count - 1 Then cmbMDItems.SelectedIndex += 1
  End Sub
  Public Sub GoPrev()
    If cmbMDItems.SelectedIndex > 0 Then cmbMDItems.SelectedIndex -= 1
  End Sub
#End Region
#Region "Visual Representation of IN Output"
  Private Sub UpdateComboBox(ByVal ixmldoc As XmlDocument)
    ' The key and index are read before ClearItemTagCombo, because clearing the items drops the
    ' selection they describe.
    Dim idx As Integer = -1
    Dim akey As String
    Dim wloc() As WADXMLToMDITemLocationService.WADMDItemLocation
    wloc = WADXMLToMDITemLocationService.getObjectKeyList(ixmldoc)
    Dim lLabel As String
    If Not cmbMDItems.SelectedItem Is Nothing Then
      akey = CType(cmbMDItems.SelectedItem, BExComboItem).Key
      idx = cmbMDItems.SelectedIndex
    End If
    ClearItemTagCombo()
    cmbMDItems.BeginUpdate()

    Dim sTagLocation As String
    With cmbMDItems
      ' getObjectKeyList may return Nothing, in which case the list stays empty and the fallback
      ' selection finds nothing to pick.
      If Not wloc Is Nothing Then
        For Each wl As WADXMLToMDITemLocationService.WADMDItemLocation In wloc
          Try
            Dim bImg As Image
            ' A command entry is labelled with "command:" and its type. A data provider or item is
            ' labelled with its ID, or with its type and a colon when the ID is empty, so type X
            ' with no ID shows "X:".
            Select Case wl.OBJECTCAT
              Case "command"
                lLabel = "command:" & wl.MDITEMTYPE
              Case "data_provider", "item"
                If wl.ID <> String.Empty Then
                  lLabel = wl.ID
                Else
                  lLabel = wl.MDITEMTYPE & ":" & wl.ID
                End If
              Case Else
                Log.Trace.Fail("Unkown Itemcat" & wl.OBJECTCAT, "")
            End Select

            bImg = WADImages.WADMDImage(wl.OBJECTCAT, wl.MDITEMTYPE)
            sTagLocation = wl.TagLocation

            ' Entries with no tag location are left out of the list.
            If sTagLocation Is Nothing Or sTagLocation = "" Then
            Else
              .Add(-1, sTagLocation, lLabel, bImg, wl.DEPTH)
            End If

          Catch ex As Xml.XmlException
            Log.Debug.Exception("$ Error During AddItemTagtoCombo", ex)
          End Try
        Next
      End If
      mUpdateByMe = True
      SelectItemTagInCombo(akey, idx)
      mUpdateByMe = False
      .EndUpdate()
      .Invalidate()
    End With
  End Sub
  Private Sub ClearAll()
    ClearItemTagCombo()
  End Sub

  Private Sub ClearItemTagCombo()
    With cmbMDItems
      .Items.Clear()
      .Text = ""
    End With
  End Sub
  ''' <summary>
  ''' Tries the key first, then the index if it is still within the new item count, then the first
  ''' item. It returns True only when the key or index was used, or when neither was given and a
  ''' first item exists. For example, a missing key with old index 7 and 5 new entries selects entry
  ''' 0 and returns False.
  ''' </summary>
  Private Function SelectItemTagInCombo(ByVal iKey As String, Optional ByVal iIndex As Integer = -1) As Boolean
    If iKey Is Nothing And iIndex = -1 Then
      If cmbMDItems.Items.Count > 0 Then
        cmbMDItems.SelectedItem = cmbMDItems.Items(0)
        SelectItemTagInCombo = True
      Else
        SelectItemTagInCombo = False
      End If
      Exit Function
    End If

    If Not iKey Is Nothing Then
      Dim lT As BExComboItem
      lT = cmbMDItems.ItemSafe(iKey)
      If Not lT Is Nothing Then
        cmbMDItems.SelectedItem = lT
        SelectItemTagInCombo = True
        Exit Function
      End If
    End If

    If iIndex <> -1 And iIndex < cmbMDItems.Items.Count Then
      cmbMDItems.SelectedIndex = iIndex
      SelectItemTagInCombo = True
      Exit Function
    End If

    If cmbMDItems.Items.Count > 0 Then
      cmbMDItems.SelectedItem = cmbMDItems.Items(0)
    End If
    SelectItemTagInCombo = False
  End Function
  Private Sub WADMDItemTextNavigator_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    cmbMDItems.MaxDropDownItems = 16
    mInitialized = True
  End Sub
#End Region
#Region "Event Handling"
  Private Sub cmbMDItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMDItems.SelectedIndexChanged
    ' Skips changes made during UpdateComboBox; otherwise it sends the selected entry's key as the
    ' TagLocation.
    If mUpdateByMe Then Exit Sub
    Dim lKey As String = CType(cmbMDItems.SelectedItem, BExComboItem).Key
    RaiseEvent NavigateTo(Me, New WADMDItemTextNavigatorEventArgs(lKey))
  End Sub
#End Region
End Class
