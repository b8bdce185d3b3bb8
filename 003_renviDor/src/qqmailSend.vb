Imports System.ComponentModel
Imports Microsoft.ApplicationBlocks.Data
Public Class qqMailSend
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New qqMailSend}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer1 As System.Timers.Timer
    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <DebuggerStepThrough()> _
Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 100000
        '
        'qqMailSend
        '
        Me.ServiceName = "qqMailSend"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    Protected Overrides Sub OnStart(ByVal args() As String)
        Me.Timer1.Enabled = True
    End Sub

    Protected Overrides Sub OnStop()
        Me.Timer1.Enabled = False
    End Sub
    Dim LastSendTime As Date
    ' Held by the tick that is running; a tick that cannot take it leaves the run to that one.
    Dim RunLock As New Object
    ''' <summary>
    ''' Timer1 fires every 100 seconds on a thread-pool thread, so a tick can arrive while an
    ''' earlier run is still sending; such a tick skips.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        If Not Threading.Monitor.TryEnter(RunLock) Then Exit Sub
        Try
            ' LastSendTime starts at the minimum date, so the first tick always runs. TotalMinutes is
            ' rounded into an integer here.
            Dim iMinutes As Integer = Now.Subtract(LastSendTime).TotalMinutes
            If iMinutes > 10 Then
                LastSendTime = Now

                ' Pending tasks go before retries. Each list has its own error handler, so a failure
                ' in one still lets the other run.
                CheckTask()
                '-------------retry task------------------------
                CheckRetryTask()

                ' Moving it back a day lets the next tick, at most 100 seconds later, start a new run
                ' instead of waiting 10 minutes.
                LastSendTime = Now.AddDays(-1)
            End If
        Finally
            Threading.Monitor.Exit(RunLock)
        End Try

    End Sub
    ''' <summary>
    ''' Check Campaign Sending Task.
    ''' </summary>
    Public Sub CheckTask()
        Try
            Dim objDs As DataSet
            Dim dr As DataRow
            Dim PiSentId As Integer
            Dim qqSend As qqSending

            ' One Try spans the whole loop. An exception from any row, such as a null SentId, ends
            ' this pass, and the remaining rows wait for the next run.
            objDs = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "Proc_SendingTaskList")
            For Each dr In objDs.Tables(0).Rows

                PiSentId = CInt(dr("SentId"))

                'send this campaign
                qqSend = New qqSending
                qqSend.SentId = PiSentId
                qqSend.isRetry = False
                qqSend.SendCampaign()
                qqSend = Nothing

            Next
        Catch ex As Exception
            qqLog.AddLog("service check task - service1.vb checktask try catch error:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Check Retry Campaign Sending Task.
    ''' </summary>
    Public Sub CheckRetryTask()
        Try
            Dim objDs As DataSet
            Dim dr As DataRow
            Dim PiSentId As Integer
            Dim qqSend As qqSending

            objDs = SqlHelper.ExecuteDataset(strConnect, CommandType.StoredProcedure, "Proc_SendingRetryList")
            For Each dr In objDs.Tables(0).Rows

                PiSentId = CInt(dr("SentId"))

                'send this campaign
                qqSend = New qqSending

                qqSend.SentId = PiSentId
                qqSend.isRetry = True
                qqSend.SendCampaign()
                qqSend = Nothing


            Next
        Catch ex As Exception
            qqLog.AddLog("service check retry task - service1.vb CheckRetryTask:" & ex.Message)
        End Try
    End Sub
End Class
