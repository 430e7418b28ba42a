' Stand-in for the larger program's common services (com.sap.bi.et.common), which are not here.
' Written from this project's callers: logging to System.Diagnostics.Trace, registry settings of the
' current user, HTML encoding, file reading, an XML document that loads files, and combo items.
Imports Microsoft.Win32

Namespace com.sap.bi.et.common.appl
  ''' <summary>
  ''' Reports go to System.Diagnostics.Trace; none throws or opens a dialog.
  ''' </summary>
  Public Class Log
    Public Class Debug
      Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = "")
        System.Diagnostics.Trace.WriteLine("Debug.Fail: " & iMessage & " " & iDetail)
      End Sub
      Public Shared Sub Assert(ByVal iCondition As Boolean, Optional ByVal iMessage As String = "", Optional ByVal iDetail As String = "")
        If Not iCondition Then System.Diagnostics.Trace.WriteLine("Debug.Assert: " & iMessage & " " & iDetail)
      End Sub
      Public Shared Sub Exception(ByVal iMessage As String, ByVal iException As System.Exception)
        System.Diagnostics.Trace.WriteLine("Debug.Exception: " & iMessage & " " & iException.ToString)
      End Sub
    End Class
    Public Class Trace
      Public Shared Sub Fail(ByVal iMessage As String, Optional ByVal iDetail As String = "")
        System.Diagnostics.Trace.WriteLine("Trace.Fail: " & iMessage & " " & iDetail)
      End Sub
    End Class
  End Class
End Namespace

Namespace com.sap.bi.et.common
  ''' <summary>
  ''' Settings under the current user's key Software\WADRTFServices\section.
  ''' </summary>
  Public Class BExRegistryServices
    Public Const cKey As String = "Software\WADRTFServices\"

    Public Shared Function RegistryGetInt(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Integer) As Integer
      Return CInt(RegistryGet(iSection, iName, iDefault))
    End Function
    Public Shared Function RegistryGetBool(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
      Return CBool(RegistryGet(iSection, iName, iDefault))
    End Function
    Private Shared Function RegistryGet(ByVal iSection As String, ByVal iName As String, ByVal iDefault As Object) As Object
      Using lKey As RegistryKey = Registry.CurrentUser.OpenSubKey(cKey & iSection)
        If lKey Is Nothing Then Return iDefault
        Return lKey.GetValue(iName, iDefault)
      End Using
    End Function
  End Class

  Public Class EscapingServices
    Public Shared Function HTMLEncode(ByVal iText As String) As String
      Return System.Net.WebUtility.HtmlEncode(iText)
    End Function
  End Class

  Public Class BExFileServices
    Public Shared Function FileToStringFN(ByVal iPath As String) As String
      Return System.IO.File.ReadAllText(iPath)
    End Function
  End Class
End Namespace

Namespace com.sap.bi.et.common.BExXMLServices
  Public Class BExXMLDoc
    Inherits XmlDocument
    Public Sub LoadFileFN(ByVal iPath As String)
      Load(iPath)
    End Sub
  End Class
End Namespace

Namespace com.sap.bi.et.common.BExControls2
  ''' <summary>
  ''' One entry of a BExImageListBox; shown by its text.
  ''' </summary>
  Public Class BExComboItem
    Public ReadOnly Key As String
    Public ReadOnly Text As String
    Public ReadOnly Image As Image
    Public ReadOnly Depth As Integer
    Public Sub New(ByVal iKey As String, ByVal iText As String, ByVal iImage As Image, ByVal iDepth As Integer)
      Key = iKey
      Text = iText
      Image = iImage
      Depth = iDepth
    End Sub
    Public Overrides Function ToString() As String
      Return Text
    End Function
  End Class
End Namespace
