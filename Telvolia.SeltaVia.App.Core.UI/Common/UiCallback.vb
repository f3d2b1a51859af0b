Namespace Common

    ''' <summary>
    ''' A parameterless method queued on the dispatcher (Dispatcher.BeginInvoke needs a delegate
    ''' type, not a method group).
    ''' </summary>
    Public Delegate Sub UiCallback()

End Namespace
