' Stand-in for the Windows shell and its registration tool, which do not run here. "register DLL" and
' "unregister DLL" call the assembly's ComRegisterFunction / ComUnregisterFunction methods;
' "click VERB PATH..." right-clicks the paths with each context-menu extension registered for them,
' prints its menu, draws its owner-drawn items into a PNG file and invokes the verb.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports LogicNP.EZShellExtensions
Imports Microsoft.Win32

Public Module Explorer
    Public Sub Main(ByVal args As String())
        Select Case args(0)
            Case "register"
                CallFunctions(args(1), GetType(ComRegisterFunctionAttribute))
            Case "unregister"
                CallFunctions(args(1), GetType(ComUnregisterFunctionAttribute))
            Case "click"
                For Each extension In FindExtensions(args(2))
                    RightClick(extension, args.Skip(2).ToArray(), args(1))
                Next
        End Select
    End Sub

    ''' <summary>
    ''' RegAsm also writes the CLSID keys itself; this only calls the marked static methods, each
    ''' with its declaring type.
    ''' </summary>
    Private Sub CallFunctions(ByVal path As String, ByVal kind As Type)
        For Each t In Assembly.LoadFrom(path).GetTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                If m.IsDefined(kind, False) Then m.Invoke(Nothing, New Object() {t})
            Next
        Next
    End Sub

    ' The handlers registered for all files, or all folders, and for every file system object.
    Public Function FindExtensions(ByVal path As String) As List(Of ContextMenuExtension)
        Dim found As New List(Of ContextMenuExtension)
        ' The shell also reads handlers registered under the file's own type; this reads only * or
        ' Directory, then AllFileSystemObjects.
        For Each target In {If(IO.Directory.Exists(path), "Directory", "*"), "AllFileSystemObjects"}
            Using handlers As RegistryKey = Registry.ClassesRoot.OpenSubKey(target & "\shellex\ContextMenuHandlers")
                If handlers Is Nothing Then Continue For
                For Each name In handlers.GetSubKeyNames()
                    Using server As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & handlers.OpenSubKey(name).GetValue("") & "\InprocServer32")
                        found.Add(Assembly.LoadFrom(server.GetValue("CodeBase")).CreateInstance(server.GetValue("Class")))
                    End Using
                Next
            End Using
        Next
        Return found
    End Function

    Public Sub RightClick(ByVal extension As ContextMenuExtension, ByVal paths As String(), ByVal verb As String)
        If Not extension.Initialize(paths) Then Return
        Dim drawn As New List(Of ShellMenuItem)
        Dim clicked As ShellMenuItem = Nothing
        ListItems(extension.GetMenu(), "", drawn, verb, clicked)

        Dim sizes As New List(Of Size)
        Using scratch As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(scratch)
            For Each item In drawn
                sizes.Add(extension.MeasureItem(g, item))
            Next
        End Using
        Dim png As String = IO.Path.Combine(IO.Path.GetTempPath(), extension.GetType().Name & ".png")
        Using image As New Bitmap(sizes.Max(Function(s) s.Width), sizes.Sum(Function(s) s.Height)), g As Graphics = Graphics.FromImage(image)
            Dim top As Integer = 0
            For i = 0 To drawn.Count - 1
                extension.DrawItem(g, drawn(i), New Rectangle(New Point(0, top), sizes(i)))
                top += sizes(i).Height
            Next
            image.Save(png)
        End Using
        Console.WriteLine("drawn: " & png)
        ' When no listed item carries the verb, a bare item holding only that verb is executed,
        ' which the shell never sends.
        Console.WriteLine(verb & " handled: " & extension.Execute(If(clicked, New ShellMenuItem With {.Verb = verb})))
    End Sub

    Private Sub ListItems(ByVal menu As ShellMenu, ByVal indent As String, ByVal drawn As List(Of ShellMenuItem), ByVal verb As String, ByRef clicked As ShellMenuItem)
        For Each item In menu.Items
            Console.WriteLine(indent & If(item.Separator, "--------", item.Caption & " [" & item.Verb & "] " & item.HelpString))
            If item.OwnerDraw Then drawn.Add(item)
            If item.Verb = verb Then clicked = item
            If item.HasSubMenu Then ListItems(item.SubMenu, indent & "    ", drawn, verb, clicked)
        Next
    End Sub
End Module
