''' <summary>
''' Starts the test window on the page file and the path file named by the two arguments.
''' </summary>
Public Module Start
  <STAThread()> Public Sub Main(ByVal iArgs() As String)
    Application.Run(CreateWindow(iArgs(0), iArgs(1)))
  End Sub

  Public Function CreateWindow(ByVal iPageFile As String, ByVal iPathFile As String) As test.WADTagLocatorTest
    CreateWindow = New test.WADTagLocatorTest
    CreateWindow.txtFN.Text = iPageFile
    CreateWindow.txtFNTLPath.Text = iPathFile
  End Function
End Module
