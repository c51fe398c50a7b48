Partial Class FormPrincipale
    Inherits System.Windows.Forms.Form

    Friend WithEvents colLogMessaggio As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pannelloComandiAgente As System.Windows.Forms.Panel
    Friend WithEvents btnEseguiCicloAgenteOra As System.Windows.Forms.Button
    Friend WithEvents btnPulisciLogAgente As System.Windows.Forms.Button
    Friend WithEvents lblStatoAgenteCorrente As System.Windows.Forms.Label
    Friend WithEvents txtLogAgente As System.Windows.Forms.TextBox

    Friend WithEvents layoutConfigurazione As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pannelloPulsantiConfigurazione As System.Windows.Forms.Panel
    Friend WithEvents groupPercorsi As System.Windows.Forms.GroupBox
    Friend WithEvents layoutPercorsi As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblCartellaProgetti As System.Windows.Forms.Label
    Friend WithEvents txtCartellaProgetti As System.Windows.Forms.TextBox
    Friend WithEvents btnSfogliaCartellaProgetti As System.Windows.Forms.Button
    Friend WithEvents indCartellaProgetti As System.Windows.Forms.Panel
    Friend WithEvents lblCartellaTemporanea As System.Windows.Forms.Label
    Friend WithEvents txtCartellaTemporanea As System.Windows.Forms.TextBox
    Friend WithEvents btnSfogliaCartellaTemporanea As System.Windows.Forms.Button
    Friend WithEvents indCartellaTemporanea As System.Windows.Forms.Panel
    Friend WithEvents lblCartellaDestinazione As System.Windows.Forms.Label
    Friend WithEvents txtCartellaDestinazione As System.Windows.Forms.TextBox
    Friend WithEvents btnSfogliaCartellaDestinazione As System.Windows.Forms.Button
    Friend WithEvents indCartellaDestinazione As System.Windows.Forms.Panel
    Friend WithEvents lblCartellaLog As System.Windows.Forms.Label
    Friend WithEvents txtCartellaLog As System.Windows.Forms.TextBox
    Friend WithEvents btnSfogliaCartellaLog As System.Windows.Forms.Button
    Friend WithEvents indCartellaLog As System.Windows.Forms.Panel

    Friend WithEvents groupParametri7zip As System.Windows.Forms.GroupBox
    Friend WithEvents lblLivelloCompressione As System.Windows.Forms.Label
    Friend WithEvents numLivelloCompressione As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblAlgoritmo As System.Windows.Forms.Label
    Friend WithEvents cmbAlgoritmo As System.Windows.Forms.ComboBox
    Friend WithEvents lblDizionario As System.Windows.Forms.Label
    Friend WithEvents cmbDizionario As System.Windows.Forms.ComboBox
    Friend WithEvents chkSolidMode As System.Windows.Forms.CheckBox
    Friend WithEvents lblThread As System.Windows.Forms.Label
    Friend WithEvents numThread As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblThreadHint As System.Windows.Forms.Label
    Friend WithEvents chkCifraturaHeader As System.Windows.Forms.CheckBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents chkMostraPassword As System.Windows.Forms.CheckBox
    Friend WithEvents lblSplitVolumi As System.Windows.Forms.Label
    Friend WithEvents txtSplitVolumi As System.Windows.Forms.TextBox
    Friend WithEvents lblSplitHint As System.Windows.Forms.Label

    Friend WithEvents groupParametriOperativi As System.Windows.Forms.GroupBox
    Friend WithEvents lblMesiFiltro As System.Windows.Forms.Label
    Friend WithEvents numMesiFiltro As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblTentativi As System.Windows.Forms.Label
    Friend WithEvents numTentativi As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkComprimiStessaLocazione As System.Windows.Forms.CheckBox
    Friend WithEvents chkCancellaCartellaCompressa As System.Windows.Forms.CheckBox

    Friend WithEvents groupSistema As System.Windows.Forms.GroupBox
    Friend WithEvents chkAvviaConWindows As System.Windows.Forms.CheckBox
    Friend WithEvents chkMinimizzaInTray As System.Windows.Forms.CheckBox
    Friend WithEvents lblVersione As System.Windows.Forms.Label
    Friend WithEvents btnControllaAggiornamenti As System.Windows.Forms.Button

    Friend WithEvents groupCopiaZone As System.Windows.Forms.GroupBox
    Friend WithEvents lblQuestaPostazione As System.Windows.Forms.Label
    Friend WithEvents grigliaPostazioni As System.Windows.Forms.DataGridView
End Class
