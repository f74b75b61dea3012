''' <summary>
''' Declares socket protocol and connection-state codes and a contract for connection objects: an
''' implementer raises the five events, and its On… methods and ChangeState let callers trigger
''' those events and move the object between the WinsockStates values.
''' </summary>
Public Enum WinsockProtocol
    Tcp = 0
    Udp = 1
End Enum
Public Enum WinsockStates
    Closed = 0
    Listening = 1
    ResolvingHost = 2
    HostResolved = 3
    Connecting = 4
    Connected = 5
    Closing = 6
End Enum

Public Interface IRS232
    Event Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs)
    Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Event ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs)
    Event RS232DataArrival(ByVal sender As Object, ByVal e As RS232DataArrivalEventArgs)
    Event StateChanged(ByVal sender As Object, ByVal e As WinsockStateChangedEventArgs)
    Sub OnErrorReceived(ByVal e As WinsockErrorReceivedEventArgs)
    Sub OnRS232DataArrival(ByVal e As RS232DataArrivalEventArgs)
    Sub OnConnected(ByVal e As WinsockConnectedEventArgs)
    Sub OnDisconnected()
    Sub ChangeState(ByVal new_state As WinsockStates)
End Interface
