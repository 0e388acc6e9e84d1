''' <summary>
''' Stand-in for the Windows Script Host's WScript.Shell COM object, compiled in where there is no
''' COM. CreateObject("WScript.Shell") finds it by its ProgId; only the Run member is called.
''' </summary>
<System.Runtime.InteropServices.ProgId("WScript.Shell")>
Public Class WScriptShell

  Public Sub Run(ByVal Command As String, ByVal WindowStyle As Integer)
    Shell(Command, WindowStyle)
  End Sub

End Class
