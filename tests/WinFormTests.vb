''' <summary>
''' One test for each job of WinForm, run against the registry of a scratch HOME.
''' </summary>
Public Class WinFormTests
#Region " Helpers "

  ''' <summary>
  ''' xUnit builds a new instance for each test, so this runs before every test and removes the
  ''' whole QuickStarter subtree; False means an already missing key raises no error.
  ''' </summary>
  Public Sub New()
    Registry.CurrentUser.DeleteSubKeyTree("Software\QuickStarter", False)
  End Sub

  ''' <summary>
  ''' CreateSubKey opens the key or creates it together with any missing parents, so a test can
  ''' write to any path without setting up its ancestors first.
  ''' </summary>
  Private Shared Function Key(ByVal Path As String) As RegistryKey
    Return Registry.CurrentUser.CreateSubKey("Software\QuickStarter\" & Path)
  End Function

  ''' <summary>
  ''' This relies on the TreeView being the form's first control.
  ''' </summary>
  Private Shared Function Tree(ByVal Form As WinForm) As TreeView
    Return CType(Form.Controls(0), TreeView)
  End Function

  ''' <summary>
  ''' This calls the form's key handler directly, so no window or message loop is needed.
  ''' </summary>
  Private Shared Sub Press(ByVal Form As WinForm, ByVal KeyChar As Char)
    Form.TreeView_KeyPress(Tree(Form), New KeyPressEventArgs(KeyChar))
  End Sub

#End Region

#Region " Tests "

  <Fact()> Public Sub StartAppliesSettings()
    Key("Settings").SetValue("Title", "Launch")
    Key("Settings").SetValue("Topmost", 1)
    Key("Settings").SetValue("Height", 300)
    Key("Settings").SetValue("Width", 420)
    Key("Settings").SetValue("FontSize", 14)
    Key("Settings").SetValue("Bold", 1)
    Dim Form As New WinForm()
    Assert.Equal("Launch", Form.Text)
    Assert.True(Form.TopMost)
    Assert.Equal(New Drawing.Size(420, 300), Form.Size)
    Assert.Equal(14, Tree(Form).Font.Size)
    Assert.True(Tree(Form).Font.Bold)
    Form.Close()
  End Sub

  ''' <summary>
  ''' FontSize 21 is the only setting, yet the test expects the default TreeView font, and with no
  ''' Height or Width the size falls back to 450 by 350.
  ''' </summary>
  <Fact()> Public Sub StartFallsBackToDefaults()
    Key("Settings").SetValue("FontSize", 21)
    Dim Form As New WinForm()
    Assert.Equal(New Drawing.Size(450, 350), Form.Size)
    Assert.Equal(New TreeView().Font, Tree(Form).Font)
    Form.Close()
  End Sub

  <Fact()> Public Sub TreeFollowsKeys()
    ' The leaf's default ("") value holds its command and becomes the node's Tag; group has no
    ' default value, so its Tag stays Nothing.
    Key("Tree\group\leaf").SetValue("", "echo")
    Key("Tree\other")
    Dim Form As New WinForm()
    Dim Nodes As TreeNodeCollection = Tree(Form).Nodes
    Assert.Equal({"group", "other"}, {Nodes(0).Text, Nodes(1).Text})
    Assert.Null(Nodes(0).Tag)
    Assert.Equal("leaf", Nodes(0).Nodes(0).Text)
    Assert.Equal("echo", Nodes(0).Nodes(0).Tag)
    Form.Close()
  End Sub

  <Fact()> Public Sub EscapeCloses()
    Dim Form As New WinForm()
    ' Chr(27) is Escape.
    Press(Form, Chr(27))
    Assert.True(Form.IsDisposed)
  End Sub

  <Fact()> Public Sub PlacementOnLoad()
    Key("Settings").SetValue("Left", 10)
    Key("Settings").SetValue("Top", 20)
    Dim Form As New WinForm()
    Assert.Equal(New Drawing.Point(10, 20), Form.Location)
    Form.Close()
    ' With Top at -1 the form is expected to be centred on the primary screen; on a 1920 by 1080
    ' screen that gives ((1920-450)\2, (1080-350)\2) = (735, 365).
    Key("Settings").SetValue("Top", -1)
    Form = New WinForm()
    Dim Screen As Drawing.Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
    Assert.Equal(New Drawing.Point((Screen.Width - 450) \ 2, (Screen.Height - 350) \ 2), Form.DesktopLocation)
    Form.Close()
  End Sub

  <Fact()> Public Sub ClosingRemembersSizeAndPlace()
    Key("Settings").SetValue("SaveSize", 1)
    Key("Settings").SetValue("SaveLocation", 1)
    ' Maximized starts at 1, but the window is set to Normal before closing, so the test expects 0
    ' to be saved together with the new bounds.
    Key("Settings").SetValue("Maximized", 1)
    Dim Form As New WinForm()
    Form.WindowState = FormWindowState.Normal
    Form.SetBounds(30, 40, 500, 260)
    Form.Close()
    Dim Settings As RegistryKey = Key("Settings")
    Assert.Equal({0, 260, 500, 30, 40}, _
      {Settings.GetValue("Maximized"), Settings.GetValue("Height"), Settings.GetValue("Width"), _
       Settings.GetValue("Left"), Settings.GetValue("Top")})
  End Sub

  <Fact()> Public Sub ClosingRemembersTree()
    ' The test expects expansion and selection to be written per key on close and restored on the
    ' next load.
    Key("Settings").SetValue("SaveTreeState", 1)
    Key("Tree\group\leaf").SetValue("", "echo")
    Key("Tree\other")
    Dim Form As New WinForm()
    Tree(Form).Nodes(0).Expand()
    Tree(Form).SelectedNode = Tree(Form).Nodes(0).Nodes(0)
    Form.Close()
    Assert.Equal({1, 1, 0}, {Key("Tree\group").GetValue("IsExpanded"), _
      Key("Tree\group\leaf").GetValue("IsSelected"), Key("Tree\other").GetValue("IsSelected")})
    Form = New WinForm()
    Assert.True(Tree(Form).Nodes(0).IsExpanded)
    Assert.Same(Tree(Form).Nodes(0).Nodes(0), Tree(Form).SelectedNode)
    Form.Close()
  End Sub

  <Fact()> Public Sub EnterLaunchesLeafOnly()
    ' A random name in the temp folder means the file exists only if the launched command created
    ' it.
    Dim Target As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Key("Tree\group\leaf").SetValue("", "touch " & Target)
    Dim Form As New WinForm()
    Tree(Form).SelectedNode = Tree(Form).Nodes(0)
    ' The group node has no command, so Enter leaves the form open; Enter on the leaf launches its
    ' command and closes the form.
    Press(Form, Chr(13))
    Assert.False(Form.IsDisposed)
    Tree(Form).SelectedNode = Tree(Form).Nodes(0).Nodes(0)
    Press(Form, Chr(13))
    Assert.True(Form.IsDisposed)
    ' The command runs in a separate process, so the test polls up to 50 times at 100 ms, about
    ' five seconds, before asserting.
    For Wait As Integer = 1 To 50
      If IO.File.Exists(Target) Then Exit For
      Threading.Thread.Sleep(100)
    Next
    Assert.True(IO.File.Exists(Target))
    IO.File.Delete(Target)
  End Sub

#End Region
End Class
