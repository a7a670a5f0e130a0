''' <summary>
''' Handler signatures for finite-state change notifications, with or without sender.
''' </summary>
Public Delegate Sub CYNORIXFiniteStateChangedEventHandler(e As CYNORIXFiniteStateChangedEventArgs)

''' <summary>
''' Same arguments, plus the object raising the event.
''' </summary>
Public Delegate Sub CYNORIXRowFiniteStateChangedEventHandler(sender As Object, e As CYNORIXFiniteStateChangedEventArgs)
