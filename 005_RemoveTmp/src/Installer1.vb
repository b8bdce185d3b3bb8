Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports System.IO

''' <summary>
''' RunInstaller(True) makes installer tools such as InstallUtil and setup custom actions pick up
''' this class.
''' </summary>
<RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)
        Try
            ' The script folder is removed before either service starts. Each helper catches its
            ' own errors, so one failure never skips the later steps.
            RemoveTemp()
            StartMailSendService()
            StartMaintenanceService()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub RemoveTemp()
        Dim strPath As String
        Dim strDir As String
        strPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        strDir = Path.Combine(strPath, "RenbemexMail\db\script")
        Try
            ' Deleting recursively also removes files and subfolders. A failure, such as a locked
            ' file, is ignored and the folder may remain.
            If Directory.Exists(strDir) Then
                Directory.Delete(strDir, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub StartMailSendService()
        Dim sc As ServiceController
        sc = New ServiceController("qqMailSend")
        Try
            ' Start only sends the request and does not wait for the service to run. It throws if
            ' the service is missing or already running, and both cases give the restart message.
            sc.Start()
        Catch ex As Exception
            MsgBox("Could not start service, please restart your computer after installation")
        End Try
    End Sub


    Public Sub StartMaintenanceService()
        Dim sc As ServiceController
        sc = New ServiceController("qqMaintenance")
        Try
            sc.Start()
        Catch ex As Exception
            MsgBox("Could not start service, please restart your computer after installation")
        End Try
    End Sub

End Class
