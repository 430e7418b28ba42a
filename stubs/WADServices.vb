' Stand-in for the larger program's document services (com.sap.bi.et.wad.WADServices), which are not
' here. Written from this project's callers: the tag-location path of an element, in the form that
' WADTagLocator parses, with the attributes that WADTLSimpleParseToken.Enhance reads from the same tag.
Imports System.Xml.XPath
Imports com.sap.bi.et.wad.wadconst

Namespace com.sap.bi.et.wad.WADServices.WADsBIXDoc
  Public Class WADTagLocation
    ''' <summary>
    ''' One step per element from the document element down, joined by "/". A step is
    ''' prefix:name[S|C|attrs]: S its place among its parent's child elements of the same name, C its
    ''' place among all of them, both from 1. Example: bi:item[2|5|@id='TABLE']/bi:param[1|1|@name='X'].
    ''' </summary>
    Public Shared Function GetTagLocation(ByVal iNavigator As XPathNavigator) As String
      Dim lSteps As New List(Of String)
      Dim lNavigator As XPathNavigator = iNavigator.Clone()
      While lNavigator.NodeType = XPathNodeType.Element
        lSteps.Insert(0, GetStep(lNavigator))
        lNavigator.MoveToParent()
      End While
      Return String.Join("/", lSteps)
    End Function

    Private Shared Function GetStep(ByVal iElement As XPathNavigator) As String
      Dim lName As String = TagName(iElement)
      Dim lSameName As Integer = 1
      Dim lAll As Integer = 1
      Dim lSibling As XPathNavigator = iElement.Clone()
      While lSibling.MoveToPrevious()
        If lSibling.NodeType = XPathNodeType.Element Then
          lAll += 1
          If lSibling.Prefix = iElement.Prefix AndAlso TagName(lSibling) = lName Then lSameName += 1
        End If
      End While
      Return iElement.Prefix & ":" & lName & "[" & lSameName & "|" & lAll & "|" & Attributes(iElement) & "]"
    End Function

    ''' <summary>
    ''' A short-named bi tag stands under the tag that WADShortNames.def names for it.
    ''' </summary>
    Private Shared Function TagName(ByVal iElement As XPathNavigator) As String
      If iElement.Prefix = "bi" AndAlso WADShortNames.def.ContainsKey(iElement.LocalName) Then
        Return WADShortNames.def(iElement.LocalName)
      End If
      Return iElement.LocalName
    End Function

    Private Shared Function Attributes(ByVal iElement As XPathNavigator) As String
      If iElement.Prefix <> "bi" Then Return ""
      If WADShortNames.def.ContainsKey(iElement.LocalName) Then Return "@id='" & iElement.GetAttribute("name", "") & "'"
      Select Case iElement.LocalName
        Case "item", "data_provider"
          Return "@id='" & iElement.GetAttribute("name", "") & "'"
        Case "param", "attribute"
          Return "@name='" & iElement.GetAttribute("name", "") & "'"
        Case "command"
          Return "@type='" & iElement.GetAttribute("type", "") & "'"
      End Select
      Return ""
    End Function
  End Class
End Namespace
