' Collects every bi:item, bi:command and bi:data_provider element of a WAD document as a location
' record, in document order. The document is re-serialised into an XPathDocument and searched by
' namespace. Each record holds the element kind, its type and name attributes, its nesting depth
' among such elements, and a tag location from WADTagLocation.
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports com.sap.bi.et.common.appl


Public Class WADXMLToMDITemLocationService

    Public Structure WADMDItemLocation
        Public OBJECTCAT As String
        Public MDITEMTYPE As String
        Public ID As String
        Public DEPTH As Integer
        Public TagLocation As String
        ''' <summary>
        ''' Example: "item:TYPE:ID:loc:2", with category, type, ID, tag location and depth in that
        ''' order.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return OBJECTCAT & ":" & MDITEMTYPE & ":" & ID & ":" & TagLocation & ":" & DEPTH.ToString
        End Function
    End Structure

    Public Shared Function getObjectKeyList(ByVal iXMLDoc As XmlDocument) As WADMDItemLocation()
        If iXMLDoc Is Nothing Then Return New WADMDItemLocation() {}

        'Fügen alle initialen Elemente ein:
        Dim localReader As New StringReader(iXMLDoc.OuterXml)
        ' Reads the serialised text into a read-only XPath tree, so the search works on a snapshot
        ' taken at this call.
        Dim localDoc As XPathDocument = New XPathDocument(localReader)
        Dim localNav As XPathNavigator = localDoc.CreateNavigator
        Dim hitList As XPathNodeIterator
        Dim items As New ArrayList
        Try
            'Start mit item und command
            hitList = localNav.Select("//*[namespace-uri() = 'http://xml.sap.com/2005/01/bi/wad/bisp']")
        Catch e As Exception
            wadconst.Message.MsgBox(e.Message & e.StackTrace & e.Source, MsgBoxStyle.OkOnly, Nothing)
        End Try
        While hitList.MoveNext
            Select Case hitList.Current.LocalName
                Case "item", "command", "data_provider"
                    Dim lNewItem As New WADMDItemLocation
                    Try
                        ' On an XPath navigator, a missing attribute gives an empty string, so
                        ' such items get an empty type or ID.
                        lNewItem.MDITEMTYPE = hitList.Current.GetAttribute("type", "")
                        lNewItem.ID = hitList.Current.GetAttribute("name", "")
                    Catch e As Exception
                        Log.Debug.Fail("HER", "")
                    End Try
                    lNewItem.OBJECTCAT = hitList.Current.LocalName
                    ' Counts ancestors by qualified name, so only the "bi" prefix matches.
                    ' Example: an item inside a command inside an item gives DEPTH 2.
                    lNewItem.DEPTH = CInt(hitList.Current.Evaluate("count(ancestor::*[name() = 'bi:command' or name() = 'bi:item' or name() = 'bi:data_provider'])"))

                    lNewItem.TagLocation = WADServices.WADsBIXDoc.WADTagLocation.GetTagLocation(hitList.Current)
                    items.Add(lNewItem)
            End Select
        End While
        Return CType(items.ToArray(GetType(WADMDItemLocation)), WADMDItemLocation())
    End Function
End Class
