''' <summary>
''' Declares the handler delegate that receives a sender and NotifyCollectionChangingEventArgs(Of
''' T).
''' </summary>
Public Interface INotifyCollectionChanging(Of T)
    Delegate Sub CollectionChangingEventHandler(sender As Object, e As NotifyCollectionChangingEventArgs(Of T))
End Interface
