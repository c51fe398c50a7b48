Partial Public Class FormAgente
    Inherits System.Windows.Forms.Form

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents lblStatoAgente As Label
    Friend WithEvents txtLogAgente As TextBox
    Friend WithEvents timerPulizia As Timer
    Friend WithEvents timerScansioneZone As Timer

    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New ComponentModel.Container()
        lblStatoAgente = New Label()
        txtLogAgente = New TextBox()
        timerPulizia = New Timer(components)
        timerScansioneZone = New Timer(components)
        SuspendLayout()
        '
        ' lblStatoAgente
        '
        lblStatoAgente.Dock = DockStyle.Top
        lblStatoAgente.Name = "lblStatoAgente"
        lblStatoAgente.Padding = New Padding(6, 0, 0, 0)
        lblStatoAgente.Size = New Size(784, 28)
        lblStatoAgente.Text = "Agente in avvio..."
        lblStatoAgente.TextAlign = ContentAlignment.MiddleLeft
        '
        ' txtLogAgente
        '
        txtLogAgente.Dock = DockStyle.Fill
        txtLogAgente.Font = New Font("Consolas", 9.0F)
        txtLogAgente.Multiline = True
        txtLogAgente.Name = "txtLogAgente"
        txtLogAgente.ReadOnly = True
        txtLogAgente.ScrollBars = ScrollBars.Vertical
        txtLogAgente.TabIndex = 0
        '
        ' FormAgente
        '
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(784, 461)
        Controls.Add(txtLogAgente)
        Controls.Add(lblStatoAgente)
        Name = "FormAgente"
        StartPosition = FormStartPosition.CenterScreen
        Text = "GestoreCommesse - Agente"
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
