Partial Class WinForm
  Inherits System.Windows.Forms.Form

  ' Required by the Windows Form Designer
  Private TreeView As New System.Windows.Forms.TreeView()

End Class
