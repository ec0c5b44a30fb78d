<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Kundendisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Kundendisplay))
        Me.PanelKundenGrid = New System.Windows.Forms.Panel()
        Me.LabelKundenGridMitarbeiterName = New System.Windows.Forms.Label()
        Me.PanelKundenGridLogo = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.LabelKundenGridSummePreis = New System.Windows.Forms.Label()
        Me.LabelKundenGridSumme = New System.Windows.Forms.Label()
        Me.LabelKundenGridUhrzeit = New System.Windows.Forms.Label()
        Me.LabelKundenGridDatum = New System.Windows.Forms.Label()
        Me.LabelKundenGridMitarbeiter = New System.Windows.Forms.Label()
        Me.PanelGutenTag = New System.Windows.Forms.Panel()
        Me.LabelGutenTagZeile4 = New System.Windows.Forms.Label()
        Me.LabelGutenTagZeile3 = New System.Windows.Forms.Label()
        Me.PanelGutenTagLogo = New System.Windows.Forms.Panel()
        Me.PictureBoxGutenTag = New System.Windows.Forms.PictureBox()
        Me.LabelGutenTagZeile2 = New System.Windows.Forms.Label()
        Me.LabelGutenTagZeile1 = New System.Windows.Forms.Label()
        Me.PanelPopUp = New System.Windows.Forms.Panel()
        Me.LabelNachricht = New System.Windows.Forms.Label()
        Me.LabelTitel = New System.Windows.Forms.Label()
        Me.PanelKundenGrid.SuspendLayout()
        Me.PanelKundenGridLogo.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelGutenTag.SuspendLayout()
        Me.PanelGutenTagLogo.SuspendLayout()
        CType(Me.PictureBoxGutenTag, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelPopUp.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelKundenGrid
        '
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridMitarbeiterName)
        Me.PanelKundenGrid.Controls.Add(Me.PanelKundenGridLogo)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridSummePreis)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridSumme)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridUhrzeit)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridDatum)
        Me.PanelKundenGrid.Controls.Add(Me.LabelKundenGridMitarbeiter)
        resources.ApplyResources(Me.PanelKundenGrid, "PanelKundenGrid")
        Me.PanelKundenGrid.Name = "PanelKundenGrid"
        '
        'LabelKundenGridMitarbeiterName
        '
        resources.ApplyResources(Me.LabelKundenGridMitarbeiterName, "LabelKundenGridMitarbeiterName")
        Me.LabelKundenGridMitarbeiterName.Name = "LabelKundenGridMitarbeiterName"
        '
        'PanelKundenGridLogo
        '
        Me.PanelKundenGridLogo.Controls.Add(Me.PictureBox1)
        resources.ApplyResources(Me.PanelKundenGridLogo, "PanelKundenGridLogo")
        Me.PanelKundenGridLogo.Name = "PanelKundenGridLogo"
        '
        'PictureBox1
        '
        resources.ApplyResources(Me.PictureBox1, "PictureBox1")
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.TabStop = False
        '
        'LabelKundenGridSummePreis
        '
        resources.ApplyResources(Me.LabelKundenGridSummePreis, "LabelKundenGridSummePreis")
        Me.LabelKundenGridSummePreis.Name = "LabelKundenGridSummePreis"
        '
        'LabelKundenGridSumme
        '
        resources.ApplyResources(Me.LabelKundenGridSumme, "LabelKundenGridSumme")
        Me.LabelKundenGridSumme.Name = "LabelKundenGridSumme"
        '
        'LabelKundenGridUhrzeit
        '
        resources.ApplyResources(Me.LabelKundenGridUhrzeit, "LabelKundenGridUhrzeit")
        Me.LabelKundenGridUhrzeit.Name = "LabelKundenGridUhrzeit"
        '
        'LabelKundenGridDatum
        '
        resources.ApplyResources(Me.LabelKundenGridDatum, "LabelKundenGridDatum")
        Me.LabelKundenGridDatum.Name = "LabelKundenGridDatum"
        '
        'LabelKundenGridMitarbeiter
        '
        resources.ApplyResources(Me.LabelKundenGridMitarbeiter, "LabelKundenGridMitarbeiter")
        Me.LabelKundenGridMitarbeiter.Name = "LabelKundenGridMitarbeiter"
        '
        'PanelGutenTag
        '
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagZeile4)
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagZeile3)
        Me.PanelGutenTag.Controls.Add(Me.PanelGutenTagLogo)
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagZeile2)
        Me.PanelGutenTag.Controls.Add(Me.LabelGutenTagZeile1)
        resources.ApplyResources(Me.PanelGutenTag, "PanelGutenTag")
        Me.PanelGutenTag.Name = "PanelGutenTag"
        '
        'LabelGutenTagZeile4
        '
        Me.LabelGutenTagZeile4.AutoEllipsis = True
        resources.ApplyResources(Me.LabelGutenTagZeile4, "LabelGutenTagZeile4")
        Me.LabelGutenTagZeile4.Name = "LabelGutenTagZeile4"
        '
        'LabelGutenTagZeile3
        '
        resources.ApplyResources(Me.LabelGutenTagZeile3, "LabelGutenTagZeile3")
        Me.LabelGutenTagZeile3.Name = "LabelGutenTagZeile3"
        '
        'PanelGutenTagLogo
        '
        Me.PanelGutenTagLogo.Controls.Add(Me.PictureBoxGutenTag)
        resources.ApplyResources(Me.PanelGutenTagLogo, "PanelGutenTagLogo")
        Me.PanelGutenTagLogo.Name = "PanelGutenTagLogo"
        '
        'PictureBoxGutenTag
        '
        resources.ApplyResources(Me.PictureBoxGutenTag, "PictureBoxGutenTag")
        Me.PictureBoxGutenTag.Name = "PictureBoxGutenTag"
        Me.PictureBoxGutenTag.TabStop = False
        '
        'LabelGutenTagZeile2
        '
        resources.ApplyResources(Me.LabelGutenTagZeile2, "LabelGutenTagZeile2")
        Me.LabelGutenTagZeile2.Name = "LabelGutenTagZeile2"
        '
        'LabelGutenTagZeile1
        '
        resources.ApplyResources(Me.LabelGutenTagZeile1, "LabelGutenTagZeile1")
        Me.LabelGutenTagZeile1.Name = "LabelGutenTagZeile1"
        '
        'PanelPopUp
        '
        Me.PanelPopUp.Controls.Add(Me.LabelNachricht)
        Me.PanelPopUp.Controls.Add(Me.LabelTitel)
        resources.ApplyResources(Me.PanelPopUp, "PanelPopUp")
        Me.PanelPopUp.Name = "PanelPopUp"
        '
        'LabelNachricht
        '
        resources.ApplyResources(Me.LabelNachricht, "LabelNachricht")
        Me.LabelNachricht.Name = "LabelNachricht"
        '
        'LabelTitel
        '
        resources.ApplyResources(Me.LabelTitel, "LabelTitel")
        Me.LabelTitel.Name = "LabelTitel"
        '
        'Kundendisplay
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        resources.ApplyResources(Me, "$this")
        Me.ControlBox = False
        Me.Controls.Add(Me.PanelGutenTag)
        Me.Controls.Add(Me.PanelKundenGrid)
        Me.Controls.Add(Me.PanelPopUp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Kundendisplay"
        Me.ShowIcon = False
        Me.TopMost = True
        Me.PanelKundenGrid.ResumeLayout(False)
        Me.PanelKundenGrid.PerformLayout()
        Me.PanelKundenGridLogo.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelGutenTag.ResumeLayout(False)
        Me.PanelGutenTag.PerformLayout()
        Me.PanelGutenTagLogo.ResumeLayout(False)
        CType(Me.PictureBoxGutenTag, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelPopUp.ResumeLayout(False)
        Me.PanelPopUp.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents PanelKundenGrid As Panel
    Friend WithEvents PanelKundenGridLogo As Panel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents LabelKundenGridSummePreis As Label
    Friend WithEvents LabelKundenGridSumme As Label
    Friend WithEvents LabelKundenGridUhrzeit As Label
    Friend WithEvents LabelKundenGridDatum As Label
    Friend WithEvents LabelKundenGridMitarbeiter As Label
    Friend WithEvents PanelGutenTag As Panel
    Friend WithEvents LabelGutenTagZeile1 As Label
    Friend WithEvents LabelGutenTagZeile2 As Label
    Friend WithEvents PanelGutenTagLogo As Panel
    Friend WithEvents LabelGutenTagZeile3 As Label
    Friend WithEvents PictureBoxGutenTag As PictureBox
    Friend WithEvents PanelPopUp As Panel
    Friend WithEvents LabelNachricht As Label
    Friend WithEvents LabelTitel As Label
    Friend WithEvents LabelKundenGridMitarbeiterName As Label
    Friend WithEvents LabelGutenTagZeile4 As Label
End Class
