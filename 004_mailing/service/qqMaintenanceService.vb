''' <summary>
''' The service "qqMaintenance", in the form of 003's qqMailSend: every 100 seconds its timer runs one
''' pass of 004's qqMaintenance.DoTask (due schedules, the bounce and unsubscribe mailboxes,
''' housekeeping). The timer is off during a pass, so passes do not overlap.
''' </summary>
Public Class qqMaintenanceService
    Inherits System.ServiceProcess.ServiceBase

    Friend WithEvents Timer1 As New System.Timers.Timer(100000)

    Public Sub New()
        Me.ServiceName = "qqMaintenance"
    End Sub

    <MTAThread()> _
    Shared Sub Main()
        System.ServiceProcess.ServiceBase.Run(New System.ServiceProcess.ServiceBase() {New qqMaintenanceService})
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Me.Timer1.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
        Me.Timer1.Enabled = False
    End Sub

    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Timer1.Enabled = False
        Try
            Dim task As New mailing.qqMaintenance
            task.DoTask()
        Finally
            Timer1.Enabled = True
        End Try
    End Sub
End Class
