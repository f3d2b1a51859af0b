' Declares one shared set of routed commands that windows and controls bind by reference. Each
' field holds a single RoutedCommand named after the field and owned by CommonCommands, created
' once when the class is first used. XAML can reach the commands through static references, and
' code-behind can attach CommandBinding handlers for them. Executing a command raises routed
' events that travel the element tree until a binding handles them, so any element along that path
' can react.
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Only the shared fields are used by callers, so no instance of this Window type is needed to
''' reach the commands.
''' </summary>
Public Class CommonCommands
    Inherits Window

    ''' <summary>
    ''' The fields are typed as Object, so code that needs ICommand or RoutedCommand members must
    ''' cast; the runtime instance is always a RoutedCommand.
    ''' </summary>
    Public Shared CommandDelete As Object = New RoutedCommand("CommandDelete", GetType(CommonCommands))
    ''' <summary>
    ''' A CommandBinding matches a command by instance, so a handler reacts only if its binding
    ''' references this same shared field, not a new RoutedCommand with the same name.
    ''' </summary>
    Public Shared CommandLogin As Object = New RoutedCommand("CommandLogin", GetType(CommonCommands))
    Public Shared CommandDoLogin As Object = New RoutedCommand("CommandDoLogin", GetType(CommonCommands))
    Public Shared CommandNew As Object = New RoutedCommand("CommandNew", GetType(CommonCommands))
    Public Shared CommandCreate As Object = New RoutedCommand("CommandCreate", GetType(CommonCommands))
    Public Shared CommandShow As Object = New RoutedCommand("CommandShow", GetType(CommonCommands))
    Public Shared CommandCancel As Object = New RoutedCommand("CommandCancel", GetType(CommonCommands))
    ''' <summary>
    ''' Commands built with the name and owner constructor start with an empty InputGestures
    ''' collection, so a keyboard shortcut such as one for Save needs an explicit KeyBinding.
    ''' </summary>
    Public Shared CommandSave As Object = New RoutedCommand("CommandSave", GetType(CommonCommands))
    Public Shared CommandLocal As Object = New RoutedCommand("CommandLocal", GetType(CommonCommands))
    Public Shared CommandLoad As Object = New RoutedCommand("CommandLoad", GetType(CommonCommands))
    Public Shared CommandSettings As Object = New RoutedCommand("CommandSettings", GetType(CommonCommands))
    Public Shared CommandPublish As Object = New RoutedCommand("CommandPublish", GetType(CommonCommands))
    Public Shared CommandOk As Object = New RoutedCommand("CommandOk", GetType(CommonCommands))
    Public Shared CommandUndo As Object = New RoutedCommand("CommandUndo", GetType(CommonCommands))
    Public Shared CommandRefresh As Object = New RoutedCommand("CommandRefresh", GetType(CommonCommands))
    ''' <summary>
    ''' Element and data-list commands are separate instances from CommandDelete and CommandEditor,
    ''' so bindings for one never fire for the other even where the actions look alike.
    ''' </summary>
    Public Shared CommandElementDelete As Object = New RoutedCommand("CommandElementDelete", GetType(CommonCommands))
    Public Shared CommandElementDuplicate As Object = New RoutedCommand("CommandElementDuplicate", GetType(CommonCommands))
    Public Shared CommandDataLists As Object = New RoutedCommand("CommandDataLists", GetType(CommonCommands))
    Public Shared CommandDataListEdit As Object = New RoutedCommand("CommandDataListEdit", GetType(CommonCommands))
    Public Shared CommandDataListShow As Object = New RoutedCommand("CommandDataListShow", GetType(CommonCommands))
    Public Shared CommandUsers As Object = New RoutedCommand("CommandUsers", GetType(CommonCommands))
    Public Shared CommandAccount As Object = New RoutedCommand("CommandAccount", GetType(CommonCommands))
    Public Shared CommandImport As Object = New RoutedCommand("CommandImport", GetType(CommonCommands))
    Public Shared CommandTransformer As Object = New RoutedCommand("CommandTransformer", GetType(CommonCommands))
    Public Shared CommandSelectImage As Object = New RoutedCommand("CommandSelectImage", GetType(CommonCommands))
    Public Shared CommandDeleteImage As Object = New RoutedCommand("CommandDeleteImage", GetType(CommonCommands))
    Public Shared CommandSelectDocument As Object = New RoutedCommand("CommandSelectDocument", GetType(CommonCommands))
    Public Shared CommandOpenDocument As Object = New RoutedCommand("CommandOpenDocument", GetType(CommonCommands))
    Public Shared CommandDeleteDocument As Object = New RoutedCommand("CommandDeleteDocument", GetType(CommonCommands))
    Public Shared CommandViewIxtaTo As Object = New RoutedCommand("CommandViewIxtaTo", GetType(CommonCommands))
    Public Shared CommandViewMappingGUI As Object = New RoutedCommand("CommandViewMappingGUI", GetType(CommonCommands))
    Public Shared CommandViewDataListMapping As Object = New RoutedCommand("CommandViewDataListMapping", GetType(CommonCommands))
    Public Shared CommandRepeatItemVisibilityCondition As Object = New RoutedCommand("CommandRepeatItemVisibilityCondition", GetType(CommonCommands))
    Public Shared CommandValidate As Object = New RoutedCommand("CommandValidate", GetType(CommonCommands))
    Public Shared CommandEditor As Object = New RoutedCommand("CommandEditor", GetType(CommonCommands))
    ''' <summary>
    ''' Without a command target, a routed command starts at the focused element and bubbles upward;
    ''' a binding on an inner control that sets Handled stops an outer window's binding from
    ''' running.
    ''' </summary>
    Public Shared CommandClose As Object = New RoutedCommand("CommandClose", GetType(CommonCommands))

End Class
