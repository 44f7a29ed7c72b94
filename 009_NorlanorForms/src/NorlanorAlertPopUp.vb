' A popup bound to the AlertManager's current alert that, by default, clears that alert whenever a
' state is triggered or the form closes. If the alert present at construction has AutoHide set, a
' timer is created with the alert's HideWaitSeconds. It counts only while the form is active and
' triggers the Done state when it fires. Dispose disables, unhooks and releases that timer before
' handing over to the base form's disposal.
Imports System.Drawing

Public Class NorlanorAlertPopUp
       Inherits NorlanorPopUp

       Private m_clearAlertOnExit As Boolean
       Private m_tmrAutoHide As Timer

#Region " Properties "

       ''' <summary>
       ''' Set to True by the constructor; when False, neither SetState nor OnClosing clears the
       ''' AlertManager's current alert.
       ''' </summary>
       Public Property ClearAlertOnExit() As Boolean
           Get
               Return m_clearAlertOnExit
           End Get
           Set(ByVal value As Boolean)
               m_clearAlertOnExit = value
           End Set
       End Property

#End Region

#Region " Constructors "

       Public Sub New(ByVal configFilePath As String)
           MyBase.New(configFilePath)

           Me.IgnoreAlerts = True
           m_clearAlertOnExit = True
           ' The timer is created only when an alert exists at construction and is marked
           ' AutoHide; otherwise m_tmrAutoHide stays Nothing and every timer step below is
           ' skipped.
           If NorlanorCore.Instance.AlertManager.CurrentAlert IsNot Nothing AndAlso _
               NorlanorCore.Instance.AlertManager.CurrentAlert.AutoHide Then
               m_tmrAutoHide = New Timer
               If m_tmrAutoHide IsNot Nothing Then
                   ' Converts seconds to milliseconds, e.g. HideWaitSeconds 5 gives an Interval of
                   ' 5000. The timer is not enabled here; OnActivated starts it.
                   m_tmrAutoHide.Interval = NorlanorCore.Instance.AlertManager.CurrentAlert.HideWaitSeconds * 1000
                   AddHandler m_tmrAutoHide.Tick, AddressOf m_tmrAutoHide_Tick
               End If
           End If
       End Sub

#End Region

#Region " Dispose "

       Protected Overrides Sub Dispose(ByVal disposing As Boolean)
           Try
               Try
                   ' Disabling the timer and removing the handler before disposing keeps a tick
                   ' from calling SetState on a form being torn down.
                   If disposing AndAlso m_tmrAutoHide IsNot Nothing Then
                       ' Handle clean up here
                       m_tmrAutoHide.Enabled = False
                       RemoveHandler m_tmrAutoHide.Tick, AddressOf m_tmrAutoHide_Tick
                       m_tmrAutoHide.Dispose()
                       m_tmrAutoHide = Nothing
                   End If
               Catch ex As Exception
                   If Not disposing Then
                       Throw New Exception("Error in NorlanorAlertPopUp.Dispose - See Inner Exception.", ex)
                   Else
                       Throw ex
                   End If
               End Try
           Finally
               ' Placed in Finally so the base form is disposed even when the timer cleanup
               ' throws.
               MyBase.Dispose(disposing)
           End Try
       End Sub

#End Region

#Region " PopUp Overrides "

       Private Sub m_tmrAutoHide_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
           ' Auto-hide path: goes through the SetState override, so the alert is also cleared when
           ' ClearAlertOnExit is set.
           SetState("Done")
       End Sub

       Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
           MyBase.OnClosing(e)

           ' Kill Alert
           If m_clearAlertOnExit Then
               NorlanorCore.Instance.AlertManager.CurrentAlert = Nothing
           End If

           ' Closing always triggers the Done state, whichever way the form was closed.
           SetState("Done")
       End Sub

       Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
           If Not m_tmrAutoHide Is Nothing Then
               ' The timer only runs while the popup is active; OnDeactivate stops it and
               ' re-enabling starts a fresh interval.
               m_tmrAutoHide.Enabled = True
           End If
           MyBase.OnActivated(e)
       End Sub

       Protected Overrides Sub OnDeactivate(ByVal e As System.EventArgs)
           If Not m_tmrAutoHide Is Nothing Then
               m_tmrAutoHide.Enabled = False
           End If
           MyBase.OnDeactivate(e)
       End Sub

       ''' <summary>
       ''' Overrides PopUp.SetState() to clear the current alert when a
       ''' routing state is triggered.
       ''' </summary>
       ''' <param name="state">Key for state to trigger</param>
       Protected Overrides Sub SetState(ByVal state As String)
           If m_clearAlertOnExit Then
               NorlanorCore.Instance.AlertManager.CurrentAlert = Nothing
           End If
           MyBase.SetState(state)
       End Sub

#End Region

   End Class
