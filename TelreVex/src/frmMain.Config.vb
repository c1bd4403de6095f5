' Declares part of the main form: several labels, a UI timer, background workers, and a shared
' configuration property.
Imports Microsoft.Extensions.Configuration

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Controls"
    Private WithEvents lblCabinAnnouncement As Label
    Private WithEvents Label37 As Label
    Private WithEvents Label16 As Label
    Private WithEvents Label32 As Label
    Private WithEvents Label38 As Label
#End Region

#Region "Variables"
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handlers can touch controls
    ''' directly.
    ''' </summary>
    Private WithEvents tmrUiHeartbeat As New System.Windows.Forms.Timer()

    ' Background Workers
    Private WithEvents bgWorker_Welcome As New ComponentModel.BackgroundWorker()
    ''' <summary>
    ''' WithEvents lets DoWork and RunWorkerCompleted handlers attach through Handles clauses.
    ''' </summary>
    Private WithEvents bgWorker_SafetyBriefing As New ComponentModel.BackgroundWorker()
    Private WithEvents bgWorker_Turbulence As New ComponentModel.BackgroundWorker()
#End Region

#Region "Properties"
    ''' <summary>
    ''' Shared, so every frmMain instance reads and writes the same IConfiguration through _Config,
    ''' with no checks.
    ''' </summary>
    Friend Shared Property Config As IConfiguration
        Get
            Return _Config
        End Get
        Set(value As IConfiguration)
            _Config = value
        End Set
    End Property
#End Region

End Class
