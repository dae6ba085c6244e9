Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports LogicNP.EZShellExtensions

''' <summary>
''' This GUID is the COM identity the shell registers, so changing it means unregistering and
''' registering again.
''' </summary>
<Guid("FBF38CB2-B34E-4FD1-8864-3D6B26AAE90A"), _
TargetExtension("AllFileSystemObjects", False), _
ComVisible(True)> _
Public Class FLPMenu
    Inherits LogicNP.EZShellExtensions.ContextMenuExtension

    Private TargetApplicationPath As String
    Public Sub New()
        ' The companion executable is expected in the same folder as this extension's
        ' assembly.
        TargetApplicationPath = My.Application.Info.DirectoryPath & "\FileLockPro.exe"
    End Sub

    Protected Overrides Function OnInitialize() As Boolean
        '' You can implement your initialization logic here.
        '' Return False to indicate initialization failure.
        Return True
    End Function

    Protected Overrides Sub OnGetMenuItems(ByVal e As LogicNP.EZShellExtensions.GetMenuitemsEventArgs)

        '' Add a top level separator menu item
        Dim itemSeparator As ShellMenuItem = e.Menu.AddItem(Nothing)
        itemSeparator.Separator = True

        '' Add a main level menu item
        Dim dynamicPopup As ShellMenuItem
        Dim subItem As ShellMenuItem
        ' The verb "filelockpro" is matched in OnDrawMenuItem to draw this popup's icon.
        dynamicPopup = e.Menu.AddItem("File Lock PRO", "filelockpro", "File Lock PRO")

        '' Add a popup menu item
        dynamicPopup.HasSubMenu = True
        '' Sub menu items will use OnDrawMenuItem and OnMeasureMenuItem events
        dynamicPopup.OwnerDraw = True

        '' Add sub menu items
        subItem = dynamicPopup.SubMenu.InsertItem("Lock/Unlock", "lockunlock", "Toggle Locking - Unlocking of files", 0)
        '' Sub menu items will use OnDrawMenuItem and OnMeasureMenuItem events
        subItem.OwnerDraw = True
        subItem = dynamicPopup.SubMenu.InsertItem("Hide", "hide", "Hide files.", 1)
        '' Sub menu items will use OnDrawMenuItem and OnMeasureMenuItem events
        subItem.OwnerDraw = True
        subItem = dynamicPopup.SubMenu.InsertItem("Secure Delete", "securedelete", "Secure delete files from your computer.", 2)
        '' Sub menu items will use OnDrawMenuItem and OnMeasureMenuItem events
        subItem.OwnerDraw = True

        '' Add a top level separator menu item
        itemSeparator = e.Menu.AddItem(Nothing)
        itemSeparator.Separator = True

    End Sub


    Protected Overrides Function OnExecuteMenuItem(ByVal e As LogicNP.EZShellExtensions.ExecuteItemEventArgs) As Boolean

        ' These verbs must match those given to InsertItem in OnGetMenuItems; returning False
        ' leaves any other verb unhandled.
        Select Case e.MenuItem.Verb
            Case "lockunlock"
                SendArguments(TargetApplicationPath, e.MenuItem.Verb)
                Return True
            Case "hide"
                SendArguments(TargetApplicationPath, e.MenuItem.Verb)
                Return True
            Case "securedelete"
                SendArguments(TargetApplicationPath, e.MenuItem.Verb)
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Sub SendArguments(ByVal ApplicationPath As String, ByVal sVerb As String)
        ' Each call overwrites this fixed temp file with the selected paths, one per line. It
        ' is written before the process starts, so the application can read it on startup.
        System.IO.File.WriteAllLines(My.Computer.FileSystem.SpecialDirectories.Temp & "\flpmenuargs.tmp", TargetFiles)
        Dim process As New System.Diagnostics.Process
        With process.StartInfo
            .UseShellExecute = True
            ' Only the verb is passed on the command line; the paths travel through the temp
            ' file.
            .Arguments = sVerb
            .FileName = ApplicationPath
        End With
        process.Start()
    End Sub

    Protected Overrides Sub OnMeasureMenuItem(ByVal e As LogicNP.EZShellExtensions.EZSMeasureItemEventArgs)

        e.ItemHeight = SystemInformation.MenuHeight
        ' 18 pixels leave room for the 16-pixel icon drawn at x=1 and the text at x=17; a
        ' caption 60 pixels wide gives an item 78 wide.
        e.ItemWidth = 18 + CInt(e.Graphics.MeasureString(e.MenuItem.Caption, SystemInformation.MenuFont).Width)

    End Sub

    Private Sub DrawIconForMenuItem(ByVal e As LogicNP.EZShellExtensions.EZSDrawItemEventArgs, ByVal filename As String)
        ' Draw the background

        e.DrawBackground()

        Dim nTop As Integer
        Dim img As System.Drawing.Bitmap
        Dim IconStream As System.IO.Stream

        ' Load the icon here

        nTop = e.Bounds.Top

        ' The name must match the embedded resource name, including the "FLPMenu." prefix.
        IconStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(filename)
        img = New System.Drawing.Bitmap(IconStream)

        ' Draw the icon
        e.Graphics.DrawImage(img, 1, nTop + 2, 16, 16)

        ' Draw the string
        Using textBrush As New System.Drawing.SolidBrush(e.ForeColor)
            e.Graphics.DrawString(e.MenuItem.Caption, SystemInformation.MenuFont, textBrush, 17, nTop + 2)
        End Using

        ' Please do not forget to dispose the Bitmap object or else leak.
        ' The Bitmap reads its stream until it is disposed, so the stream is closed after it.
        img.Dispose()
        IconStream.Close()

        ' Draw the focus rectangle
        e.DrawFocusRectangle()

    End Sub

    Protected Overrides Sub OnDrawMenuItem(ByVal e As LogicNP.EZShellExtensions.EZSDrawItemEventArgs)
        ' Every owner-drawn item, including the top popup, comes here; the Else branch covers
        ' "lockunlock".
        If e.MenuItem.Verb = "filelockpro" Then
            DrawIconForMenuItem(e, "FLPMenu.lock16x.png")
        ElseIf e.MenuItem.Verb = "securedelete" Then
            DrawIconForMenuItem(e, "FLPMenu.delete16x.png")
        ElseIf e.MenuItem.Verb = "hide" Then
            DrawIconForMenuItem(e, "FLPMenu.ghost16x.png")
        Else
            DrawIconForMenuItem(e, "FLPMenu.lock16x.png")
        End If
    End Sub

    <ComRegisterFunction()> _
    Public Shared Sub Register(ByVal t As Type)
        ' This registers FLPMenu itself, whatever type is passed in t.
        LogicNP.EZShellExtensions.ContextMenuExtension.RegisterExtension(GetType(FLPMenu))
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnRegister(ByVal t As Type)
        LogicNP.EZShellExtensions.ContextMenuExtension.UnRegisterExtension(GetType(FLPMenu))
    End Sub
End Class
