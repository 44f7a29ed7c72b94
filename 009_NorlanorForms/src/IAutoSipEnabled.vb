''' <summary>
''' Signatures for the ShowSip and HideSip events; ShowSip carries ShowSipEventArgs, while HideSip
''' passes only the sender.
''' </summary>
Public Delegate Sub ShowSipEventHandler(ByVal sender As Object, ByVal e As ShowSipEventArgs)

Public Delegate Sub HideSipEventHandler(ByVal sender As Object)

Friend Interface IAutoSipEnabled

    Event ShowSip As ShowSipEventHandler

    Event HideSip As HideSipEventHandler

End Interface
