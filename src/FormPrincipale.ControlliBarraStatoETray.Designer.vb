Partial Class FormPrincipale
    Inherits System.Windows.Forms.Form

    Friend WithEvents barraStato As StatusStrip
    Friend WithEvents lblStato As ToolStripStatusLabel
    Friend WithEvents lblStatoScansioneZone As ToolStripStatusLabel
    Friend WithEvents timerScansioneZone As Timer
    Friend WithEvents iconaTrayPrincipale As NotifyIcon
    Friend WithEvents menuTrayPrincipale As ContextMenuStrip
    Friend WithEvents voceTrayApri As ToolStripMenuItem
    Friend WithEvents voceTrayEsci As ToolStripMenuItem
    Friend WithEvents timerAgentePulizia As Timer
End Class
