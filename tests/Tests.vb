Imports System.ServiceProcess
Imports LogicNP.EZShellExtensions

''' <summary>
''' Helpers shared by both test classes: Program runs a process and captures its output, and WaitFor
''' polls for a condition.
''' </summary>
Module Run
    ' Runs a program of this folder the way the README does, and returns what it printed.
    Function Program(ByVal file As String, ByVal args As String, Optional ByRef exitCode As Integer = 0) As String
        Dim info As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            ' Standard output is read to its end before WaitForExit, because a child that fills
            ' the redirected pipe would otherwise block and never exit.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Callers that need the exit code pass a variable by reference; the others ignore it.
            exitCode = p.ExitCode
            Return output
        End Using
    End Function

    ''' <summary>
    ''' The condition is checked before each 100 ms sleep, up to 100 times, so a true condition
    ''' returns at once and a false one gives up after about ten seconds.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function
End Module

Public Class ServiceTests
    <Fact>
    Sub ServiceStartsUnderMonoServiceAndStopsWhenKilled()
        Dim lockFile As String = IO.Path.GetFullPath("FLPService.lock")
        ' mono-service writes its process id to the lock file, which the kill below reads back.
        Program("mono-service", "-l:" & lockFile & " -d:. FileLockProService.exe")
        Assert.True(WaitFor(Function() IO.File.Exists(lockFile)))
        ' A start whose OnStart fails removes the lock file again.
        Threading.Thread.Sleep(2000)
        Dim exitCode As Integer = -1
        ' kill with no signal sends SIGTERM, and an exit code of 0 shows that the process was
        ' still there to receive it.
        Program("kill", IO.File.ReadAllText(lockFile), exitCode)
        Assert.Equal(0, exitCode)
        ' mono-service calls OnStop and removes its lock file.
        Assert.True(WaitFor(Function() Not IO.File.Exists(lockFile)))
    End Sub

    <Fact>
    Sub InstallUtilInstallsAndUninstallsFLPServiceAutomaticUnderLocalSystem()
        ' The installer's settings are checked in-process before installutil runs it for real.
        Dim installer As New FileLockProService.ProjectInstaller
        Dim service As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller)().Single()
        Assert.Equal("FLPService", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
        Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType(Of ServiceProcessInstaller)().Single().Account)
        Dim exitCode As Integer = -1
        Assert.Contains("OnCommitted", Program("mono", "/usr/lib/mono/4.5/installutil.exe FileLockProService.exe", exitCode))
        Assert.Equal(0, exitCode)
        ' The /u run removes the service again and must also exit with 0.
        Program("mono", "/usr/lib/mono/4.5/installutil.exe /u FileLockProService.exe", exitCode)
        Assert.Equal(0, exitCode)
    End Sub
End Class

Public Class MenuTests
    ''' <summary>
    ''' Full paths are used because the registration and the Explorer stub run from other code that
    ''' reads them.
    ''' </summary>
    Private ReadOnly Dll As String = IO.Path.GetFullPath("FLPMenuFLPMenu.dll")
    Private ReadOnly Paths As String() = {IO.Path.GetFullPath("Tests.pdb"), IO.Path.GetFullPath("Explorer.pdb")}

    ''' <summary>
    ''' Builds the extension without the registry; Initialize must return True before its menu can
    ''' be read.
    ''' </summary>
    Private Function Menu() As ContextMenuExtension
        Dim extension As New FLPMenu.FLPMenu.FLPMenu
        Assert.True(extension.Initialize(Paths))
        Return extension
    End Function

    <Fact>
    Sub RegisteredMenuIsFoundAndUnregisteredIsNot()
        Explorer.Main({"register", Dll})
        ' Single requires exactly one handler, so a registration left over from another test fails
        ' here; Paths(0) is a file, so * and AllFileSystemObjects are searched.
        Assert.IsType(Of FLPMenu.FLPMenu.FLPMenu)(Explorer.FindExtensions(Paths(0)).Single())
        Explorer.Main({"unregister", Dll})
        Assert.Empty(Explorer.FindExtensions(Paths(0)))
    End Sub

    <Fact>
    Sub MenuHoldsThePopupWithItsThreeCommandsBetweenSeparators()
        Dim items As List(Of ShellMenuItem) = Menu().GetMenu().Items
        Assert.Equal(3, items.Count)
        Assert.True(items(0).Separator And items(2).Separator)
        Assert.Equal("filelockpro", items(1).Verb)
        Assert.True(items(1).HasSubMenu)
        ' Assert.Equal compares the sequences in order, so the three verbs must also appear in
        ' this order.
        Assert.Equal({"lockunlock:Toggle Locking - Unlocking of files", "hide:Hide files.", "securedelete:Secure delete files from your computer."},
                     items(1).SubMenu.Items.Select(Function(i) i.Verb & ":" & i.HelpString))
    End Sub

    <Fact>
    Sub OwnerDrawnItemsMeasureFromTheirCaptionsAndDrawTheirIconsAndCaptions()
        Dim extension As ContextMenuExtension = Menu()
        Dim popup As ShellMenuItem = extension.GetMenu().Items(1)
        ' The popup itself is checked after its three sub-items.
        For Each item In popup.SubMenu.Items.Concat({popup})
            Assert.True(item.OwnerDraw)
            Using image As New Bitmap(200, 40), g As Graphics = Graphics.FromImage(image)
                Dim size As Size = extension.MeasureItem(g, item)
                ' CInt rounds the measured caption width, so a caption 52.6 pixels wide must give
                ' 18 + 53 = 71.
                Assert.Equal(18 + CInt(g.MeasureString(item.Caption, SystemInformation.MenuFont).Width), size.Width)
                Assert.Equal(SystemInformation.MenuHeight, size.Height)
                extension.DrawItem(g, item, New Rectangle(New Point(0, 0), size))
                ' The caption is drawn right of the 16-pixel icon.
                Assert.Contains(Enumerable.Range(17, size.Width - 17), Function(x) image.GetPixel(x, 8) <> image.GetPixel(0, 0))
            End Using
        Next
    End Sub

    <Fact>
    Sub CommandHandsThePathsAndVerbToTheCompanionAndOtherVerbsAreNotHandled()
        Program("mono", "Explorer.exe register " & Dll)
        ' Each path is wrapped in quotes so a path with spaces stays one argument.
        Dim output As String = Program("mono", "Explorer.exe click hide """ & String.Join(""" """, Paths) & """")
        ' Unregistering before the asserts keeps a failed assert from leaving the handler
        ' registered.
        Program("mono", "Explorer.exe unregister " & Dll)
        Assert.Contains("hide handled: True", output)
        ' The companion stub prints the verb and the lines of its temp file, so this checks that
        ' both paths reached it in order.
        Assert.Contains("hide: " & String.Join(", ", Paths), output)
        Assert.False(Menu().Execute(New ShellMenuItem With {.Verb = "open"}))
    End Sub
End Class
