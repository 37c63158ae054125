Imports TalvaLin.UpdateManager
Imports TalvaLin.VM
Imports System.Text.Json
Imports Tesseract
Imports TalvaLin.Licensing

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so methods with Handles clauses attach to whatever instance is assigned
    ''' here; assigning a new item moves those handlers off the old one.
    ''' </summary>
    Private WithEvents mnuLicence As ToolStripMenuItem
    Private WithEvents mnuCheckUpdates As ToolStripMenuItem
    Private WithEvents mnuWebsite As ToolStripMenuItem
    Private WithEvents mnuHideControls As ToolStripMenuItem
    Private WithEvents mnuShortcuts As ToolStripMenuItem
    Private WithEvents mnuPlaybackSpeed As ToolStripMenuItem
    Private WithEvents mnuSpeedSuperSlow As ToolStripMenuItem
    Private WithEvents mnuSpeedSlow As ToolStripMenuItem
    Private WithEvents mnuSpeedNormal As ToolStripMenuItem
    Private WithEvents mnuSpeedFast As ToolStripMenuItem
    Private WithEvents mnuSpeedVeryFast As ToolStripMenuItem
    Private WithEvents mnuLinkSession As ToolStripMenuItem
    Private WithEvents mnuExportOverlay As ToolStripMenuItem
    Private WithEvents mnuOverlaySettings As ToolStripMenuItem

End Class
