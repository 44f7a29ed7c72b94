Imports Norlanor.Workflow.Jobs

''' <summary>
''' Registers an interrupting alert; the screen picks it up and the common workflow shows it.
''' </summary>
Public Class RaiseAlertJob
    Inherits HeadlessJob

    Public Overrides Sub Start()
        Dim alert As New Alert()
        alert.Name = "ExampleAlert"
        alert.State = "MessageOnly"
        alert.TitleRK = "Example alert"
        alert.MessageRK = "An alert raised through the AlertManager."
        alert.InterruptUser = True
        NorlanorCore.Instance.AlertManager.RegisterAlert(alert)
        SetState("Done")
    End Sub
End Class

''' <summary>
''' Closes the application.
''' </summary>
Public Class ExitJob
    Inherits HeadlessJob

    Public Overrides Sub Start()
        NorlanorCore.Instance.ShutDownApplication()
        SetState("Done")
    End Sub
End Class

''' <summary>
''' A wait screen whose work takes two seconds.
''' </summary>
Public Class ExampleWaitScreen
    Inherits NorlanorPopUp_WaitScreenBase

    Public Sub New(ByVal configFilePath As String)
        MyBase.New(configFilePath)
    End Sub

    Protected Overrides Sub DoWork()
        Threading.Thread.Sleep(2000)
    End Sub
End Class
