Imports Norlanor.Workflow.Jobs

''' <summary>
''' Registers an alert of the Kind set: "Interrupt" (the screen picks it up and the common workflow
''' shows it), "Passive" (it waits in the passive list), "Audible" (its sound plays once, with no
''' screen) or "Repeat" (its sound plays three times, two seconds apart).
''' </summary>
Public Class RaiseAlertJob
    Inherits HeadlessJob

    Public Property Kind As String = "Interrupt"

    Public Overrides Sub Start()
        Dim alert As New Alert()
        alert.Name = "Example" & Kind
        alert.TitleRK = "Example alert"
        alert.MessageRK = "An alert raised through the AlertManager."
        Select Case Kind
            Case "Interrupt", "Passive"
                alert.State = "MessageOnly"
                alert.InterruptUser = (Kind = "Interrupt")
            Case Else
                alert.Audible = True
                alert.AudioFile = IO.Path.Combine(NorlanorCore.Instance.EnvironmentManager.AppPath, "sounds", "dingdong.wav")
                alert.MaxPlayCount = If(Kind = "Repeat", 3, 1)
                alert.PlayIntervalSeconds = 2
        End Select
        NorlanorCore.Instance.AlertManager.RegisterAlert(alert)
        SetState("Done")
    End Sub
End Class

''' <summary>
''' Clears the example's alerts of every kind, waiting or sounding.
''' </summary>
Public Class ClearAlertsJob
    Inherits HeadlessJob

    Public Overrides Sub Start()
        For Each kind As String In New String() {"Interrupt", "Passive", "Audible", "Repeat"}
            NorlanorCore.Instance.AlertManager.RemoveAlertByName("Example" & kind)
        Next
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
