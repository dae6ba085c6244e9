' Stand-in for LogicNP.EZShellExtensions, a commercial library that no registry here serves. It holds
' the members that FLPMenu calls, and the public calls that the shell stand-in (stubs/Explorer) makes
' where the Windows shell would.
Imports Microsoft.Win32

<AttributeUsage(AttributeTargets.Class)> _
Public Class TargetExtensionAttribute
    Inherits Attribute

    Public ReadOnly Extension As String

    ' FLPMenu passes a flag as well; this stand-in has no use for it.
    Public Sub New(ByVal extension As String, ByVal flag As Boolean)
        Me.Extension = extension
    End Sub
End Class

Public Class ShellMenuItem
    Public Caption, Verb, HelpString As String
    Public Separator, HasSubMenu, OwnerDraw As Boolean
    Public ReadOnly SubMenu As New ShellMenu
End Class

Public Class ShellMenu
    Public ReadOnly Items As New List(Of ShellMenuItem)

    Public Function AddItem(ByVal caption As String) As ShellMenuItem
        Return InsertItem(caption, Nothing, Nothing, Items.Count)
    End Function

    Public Function AddItem(ByVal caption As String, ByVal verb As String, ByVal helpString As String) As ShellMenuItem
        Return InsertItem(caption, verb, helpString, Items.Count)
    End Function

    Public Function InsertItem(ByVal caption As String, ByVal verb As String, ByVal helpString As String, ByVal index As Integer) As ShellMenuItem
        Dim item As New ShellMenuItem With {.Caption = caption, .Verb = verb, .HelpString = helpString}
        Items.Insert(index, item)
        Return item
    End Function
End Class

Public Class GetMenuitemsEventArgs
    Public ReadOnly Menu As New ShellMenu
End Class

Public Class ExecuteItemEventArgs
    Public ReadOnly MenuItem As ShellMenuItem

    Public Sub New(ByVal item As ShellMenuItem)
        MenuItem = item
    End Sub
End Class

Public Class EZSMeasureItemEventArgs
    Inherits MeasureItemEventArgs

    Public ReadOnly MenuItem As ShellMenuItem

    Public Sub New(ByVal g As Graphics, ByVal item As ShellMenuItem)
        MyBase.New(g, 0)
        MenuItem = item
    End Sub
End Class

Public Class EZSDrawItemEventArgs
    Inherits DrawItemEventArgs

    Public ReadOnly MenuItem As ShellMenuItem

    Public Sub New(ByVal g As Graphics, ByVal item As ShellMenuItem, ByVal bounds As Rectangle)
        MyBase.New(g, SystemInformation.MenuFont, bounds, 0, DrawItemState.None, SystemColors.MenuText, SystemColors.Menu)
        MenuItem = item
    End Sub
End Class

Public MustInherit Class ContextMenuExtension
    Private Const Handlers As String = "\shellex\ContextMenuHandlers\"

    Protected TargetFiles As String()

    Protected MustOverride Function OnInitialize() As Boolean
    Protected MustOverride Sub OnGetMenuItems(ByVal e As GetMenuitemsEventArgs)
    Protected MustOverride Function OnExecuteMenuItem(ByVal e As ExecuteItemEventArgs) As Boolean
    Protected MustOverride Sub OnMeasureMenuItem(ByVal e As EZSMeasureItemEventArgs)
    Protected MustOverride Sub OnDrawMenuItem(ByVal e As EZSDrawItemEventArgs)

    ' The shell's calls: the selected paths, the menu, one owner-drawn item, and the clicked item.
    Public Function Initialize(ByVal paths As String()) As Boolean
        TargetFiles = paths
        Return OnInitialize()
    End Function

    Public Function GetMenu() As ShellMenu
        Dim e As New GetMenuitemsEventArgs
        OnGetMenuItems(e)
        Return e.Menu
    End Function

    Public Function MeasureItem(ByVal g As Graphics, ByVal item As ShellMenuItem) As Size
        Dim e As New EZSMeasureItemEventArgs(g, item)
        OnMeasureMenuItem(e)
        Return New Size(e.ItemWidth, e.ItemHeight)
    End Function

    Public Sub DrawItem(ByVal g As Graphics, ByVal item As ShellMenuItem, ByVal bounds As Rectangle)
        OnDrawMenuItem(New EZSDrawItemEventArgs(g, item, bounds))
    End Sub

    Public Function Execute(ByVal item As ShellMenuItem) As Boolean
        Return OnExecuteMenuItem(New ExecuteItemEventArgs(item))
    End Function

    ' A registration as the shell reads it: the handler's CLSID under its target, and the class and
    ' assembly that the CLSID stands for.
    Public Shared Sub RegisterExtension(ByVal t As Type)
        Dim clsid As String = t.GUID.ToString("B")
        Using server As RegistryKey = Registry.ClassesRoot.CreateSubKey("CLSID\" & clsid & "\InprocServer32")
            server.SetValue("Class", t.FullName)
            server.SetValue("CodeBase", t.Assembly.Location)
        End Using
        Using handler As RegistryKey = Registry.ClassesRoot.CreateSubKey(Target(t) & Handlers & t.Name)
            handler.SetValue("", clsid)
        End Using
    End Sub

    Public Shared Sub UnRegisterExtension(ByVal t As Type)
        Registry.ClassesRoot.DeleteSubKeyTree(Target(t) & Handlers & t.Name, False)
        Registry.ClassesRoot.DeleteSubKeyTree("CLSID\" & t.GUID.ToString("B"), False)
    End Sub

    Private Shared Function Target(ByVal t As Type) As String
        Return CType(Attribute.GetCustomAttribute(t, GetType(TargetExtensionAttribute)), TargetExtensionAttribute).Extension
    End Function
End Class
