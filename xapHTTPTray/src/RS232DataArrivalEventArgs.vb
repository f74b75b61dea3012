''' <summary>
''' Carries one piece of received serial data and a status code to event handlers.
''' </summary>
Public Class RS232DataArrivalEventArgs
    Inherits EventArgs
    Public ReadOnly Data As String
    Public ReadOnly Status As Short

    Public Sub New(ByVal sData As String, ByVal iStatus As Short)
        Data = sData
        Status = iStatus
    End Sub
End Class
