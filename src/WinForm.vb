' A Windows Forms launcher that builds a tree from the subkeys under a per-user registry path,
' where a leaf key's default value is the command that node runs. Title, topmost, size and font
' come from the Settings key in the constructor, and position and maximized state come from it in
' Load. On closing, size, position and each node's expanded and selected flags are written back
' when the matching Save flag is set. Activating a node runs its command through WScript.Shell.
' The form then closes unless Shift is held.
#Region " Imports "

Imports System.ComponentModel
Imports Microsoft.Win32
Imports Microsoft.VisualBasic

#End Region

Public Class WinForm
#Region " Code "

#Region " Windows Form Designer generated code "

  <STAThread()> Shared Sub Main()
    Application.Run(New WinForm())
  End Sub

  Public Sub New()
    MyBase.New()

    ' Adding SubKeys If doesn't exist
    Registry.CurrentUser.CreateSubKey("Software\QuickStarter\Settings").Close()
    ' Creating both keys first means the later OpenSubKey calls find them, even on a first run
    ' with an empty registry.
    Registry.CurrentUser.CreateSubKey("Software\QuickStarter\Tree").Close()

    ' Reading Data from Registry
    Dim objRegistry As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Settings")

    ' Form Initialization
    Me.Icon = SystemIcons.Application
    Me.Text = CStr(objRegistry.GetValue("Title"))
    Me.TopMost = CBool(objRegistry.GetValue("Topmost"))

    ' Set Window Size
    Dim WindowWidth, WindowHeight As Long
    ' A missing value reads as Nothing, and CLng turns that into 0, so the height falls back to
    ' 350.
    WindowHeight = CLng(objRegistry.GetValue("Height"))
    If WindowHeight > 0 Then
      Me.Height = CInt(WindowHeight)
    Else
      Me.Height = 350
    End If
    WindowWidth = CLng(objRegistry.GetValue("Width"))
    If WindowWidth > 0 Then
      Me.Width = CInt(WindowWidth)
    Else
      Me.Width = 450
    End If

    ' Form Components Initialization
    AddHandler TreeView.KeyPress, AddressOf TreeView_KeyPress
    AddHandler TreeView.DoubleClick, AddressOf TreeView_DoubleClick
    TreeView.Dock = DockStyle.Fill

    ' Change Font Size
    Dim FontSize As Long = CLng(objRegistry.GetValue("FontSize"))
    ' The font size is only applied within 7 to 20. A missing value gives 0, so the default font
    ' is kept.
    If FontSize >= 7 And FontSize <= 20 Then _
      TreeView.Font = New Font(TreeView.Font.Name, FontSize, TreeView.Font.Style)

    ' Change Font Bold
    Dim FontBold As Long = CBool(objRegistry.GetValue("Bold"))
    If FontBold Then _
      TreeView.Font = New Font(TreeView.Font, TreeView.Font.Style Or FontStyle.Bold)

    ' Add TreeView to Form Controls
    Me.Controls.Add(TreeView)
    objRegistry.Close()

    ' Reading Tree Data from Registry
    objRegistry = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Tree")
    EnumKeys(objRegistry, TreeView.Nodes)
    objRegistry.Close()

    ' Enum and Set Tree State
    Dim SaveTreeState As Long
    objRegistry = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Settings")
    SaveTreeState = CBool(objRegistry.GetValue("SaveTreeState"))
    objRegistry.Close()
    ' The state is restored only after EnumKeys has built the tree, because SetNodesState finds
    ' each node's key through its FullPath.
    If SaveTreeState Then SetNodesState(TreeView.Nodes)

    Me.Show()
  End Sub

#End Region

#Region " Registry & Tree State "

  ''' <summary>
  ''' Walks the registry recursively. Each subkey becomes a node with the key name as its text. Only
  ''' keys without subkeys get their default value as Tag, so branch nodes have no Tag and Run
  ''' ignores them.
  ''' </summary>
  Private Sub EnumKeys(ByVal Key As RegistryKey, ByVal Nodes As TreeNodeCollection)
    If Key.SubKeyCount <= 0 Then Return
    Dim objRegistry As RegistryKey
    Dim Item As String
    Dim Node As TreeNode
    For Each Item In Key.GetSubKeyNames
      Node = New TreeNode(Item)
      Nodes.Add(Node)
      objRegistry = Key.OpenSubKey(Item)
      If objRegistry.SubKeyCount <= 0 Then Node.Tag = objRegistry.GetValue("")
      ' Nodes.Item(Nodes.Count - 1) is the node just added, so the subkey's children are attached
      ' beneath it.
      EnumKeys(objRegistry, Nodes.Item(Nodes.Count - 1).Nodes)
      objRegistry.Close()
    Next Item
  End Sub

  Private Sub EnumNodes(ByVal Nodes As TreeNodeCollection)
    Dim objRegistry As RegistryKey
    Dim Node As TreeNode
    For Each Node In Nodes
      ' Node text equals the key name and FullPath joins names with a backslash, so the path
      ' rebuilds the node's own key. The key is opened writable so its flags can be stored as 1 or
      ' 0.
      objRegistry = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Tree\" & Node.FullPath, True)
      If Node.IsExpanded Then objRegistry.SetValue("IsExpanded", 1) Else objRegistry.SetValue("IsExpanded", 0)
      If Node.IsSelected Then objRegistry.SetValue("IsSelected", 1) Else objRegistry.SetValue("IsSelected", 0)
      objRegistry.Close()
      EnumNodes(Node.Nodes)
    Next
  End Sub

  Private Sub SetNodesState(ByVal Nodes As TreeNodeCollection)
    Dim objRegistry As RegistryKey
    Dim Node As TreeNode
    Dim IsExpanded, IsSelected As Long
    For Each Node In Nodes
      objRegistry = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Tree\" & Node.FullPath)
      IsExpanded = CBool(objRegistry.GetValue("IsExpanded"))
      If IsExpanded Then Node.Expand()
      IsSelected = CBool(objRegistry.GetValue("IsSelected"))
      ' If several nodes carry IsSelected, the last one in depth-first order becomes the selected
      ' node.
      If IsSelected Then TreeView.SelectedNode = Node
      objRegistry.Close()
      SetNodesState(Node.Nodes)
    Next
  End Sub

#End Region

#Region " Actions "

  ''' <summary>
  ''' On Error Resume Next lets a failure fall through to the Err.Number checks instead of raising.
  ''' Style 1 shows the launched program in a normal window.
  ''' </summary>
  Private Sub Run()
    On Error Resume Next
    Dim objShell

    If TreeView.SelectedNode Is Nothing OrElse TreeView.SelectedNode.Tag Is Nothing Then Exit Sub

    objShell = CreateObject("WScript.Shell")
    If Err.Number Then
      MsgBox(Err.Description)
      ' If the shell object cannot be created, the launcher closes instead of staying open unable
      ' to run anything.
      Me.Close()
      Exit Sub
    End If
    objShell.Run(TreeView.SelectedNode.Tag, 1)

    If Err.Number Then MsgBox(Err.Description)

    ' Close if shift pressed
    If (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Shift) Then _
      Exit Sub

    ' Closing raises OnClosing, which saves the window and tree state.
    Me.Close()

  End Sub

#End Region

#Region " Event Handlers "

  Private Sub WinForm_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
  Handles MyBase.KeyPress
    If e.KeyChar = Chr(27) Then Me.Close()
  End Sub

  Public Sub TreeView_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
    ' Chr(27) is Escape and closes the form. Space and Enter both run the selected node.
    If e.KeyChar = Chr(27) Then
      Me.Close()
    ElseIf e.KeyChar = " "c Then
      Me.Run()
    ElseIf e.KeyChar = Chr(13) Then
      Me.Run()
    End If
  End Sub

  Public Sub TreeView_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
    Me.Run()
  End Sub

#End Region

#Region " Register Events "

  Private Sub WinForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

    ' Reading Data from Registry
    Dim objRegistry As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Settings")

    ' Set Window Position
    Dim WindowLeft As Long = CLng(objRegistry.GetValue("Left"))
    ' A negative stored value asks for centring. A missing value reads as 0, so the window is
    ' placed at the screen edge rather than centred.
    If WindowLeft >= 0 Then Me.Left = CInt(WindowLeft)
    Dim WindowTop As Long = CLng(objRegistry.GetValue("Top"))
    If WindowTop >= 0 Then Me.Top = CInt(WindowTop)

    ' Set Window in Center of Screen
    If WindowLeft < 0 Or WindowTop < 0 Then
      Dim SWidth As Integer = Me.Width
      Dim SHeight As Integer = Me.Height
      Dim DWidth As Integer = Screen.PrimaryScreen.Bounds.Width
      Dim DHeight As Integer = Screen.PrimaryScreen.Bounds.Height
      ' For a 1920x1080 screen and a 450x350 form, TopRes = (1080-350)/2 = 365 and LeftRes =
      ' (1920-450)/2 = 735.
      Dim TopRes As Integer = (DHeight - SHeight) / 2
      Dim LeftRes As Integer = (DWidth - SWidth) / 2
      SetDesktopLocation(LeftRes, TopRes)
    End If

    ' Maximize Window
    Dim WindowMaximized As Long = CLng(objRegistry.GetValue("Maximized"))
    ' Only a stored value of exactly 1 maximizes the window.
    If WindowMaximized = 1 Then Me.WindowState = FormWindowState.Maximized
    objRegistry.Close()

  End Sub

  Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)

    ' Reading Data from Registry
    Dim objRegistry As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\QuickStarter\Settings", True)

    ' Save Window Size
    Dim SaveSize As Long = CBool(objRegistry.GetValue("SaveSize"))
    If SaveSize Then
      ' While maximized, Height and Width are left unchanged, so the last normal size is still
      ' there to restore next time.
      If Me.WindowState = FormWindowState.Maximized Then
        objRegistry.SetValue("Maximized", 1)
      Else
        objRegistry.SetValue("Maximized", 0)
        objRegistry.SetValue("Height", Me.Height)
        objRegistry.SetValue("Width", Me.Width)
      End If
    End If

    ' Save Window Position
    Dim SaveLocation As Long = CBool(objRegistry.GetValue("SaveLocation"))
    If SaveLocation Then
      objRegistry.SetValue("Left", Me.Left)
      objRegistry.SetValue("Top", Me.Top)
    End If

    ' Save Tree State
    Dim SaveTreeState As Long = CBool(objRegistry.GetValue("SaveTreeState"))
    ' The Settings key is closed before EnumNodes, which opens each node's key separately.
    objRegistry.Close()
    If SaveTreeState Then EnumNodes(TreeView.Nodes)

  End Sub

#End Region

#End Region

End Class
