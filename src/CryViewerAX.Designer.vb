<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CryViewerAX
    Inherits System.Windows.Forms.UserControl

    'UserControl1 overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            UserControl_Terminate()

            If Not (components Is Nothing) Then
                components.Dispose()
            End If

            CRView.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CryViewerAX))
        Me.CRView = New AxCrystalActiveXReportViewerLib105.AxCrystalActiveXReportViewer
        CType(Me.CRView, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CRView
        '
        Me.CRView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CRView.Enabled = True
        Me.CRView.Location = New System.Drawing.Point(0, 0)
        Me.CRView.Name = "CRView"
        Me.CRView.OcxState = CType(resources.GetObject("CRView.OcxState"),System.Windows.Forms.AxHost.State)
        Me.CRView.Size = New System.Drawing.Size(528, 375)
        Me.CRView.TabIndex = 0
        '
        'CryViewerAX
        '
        Me.Controls.Add(Me.CRView)
        Me.Name = "CryViewerAX"
        Me.Size = New System.Drawing.Size(528, 375)
        CType(Me.CRView, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents CRView As AxCrystalActiveXReportViewerLib105.AxCrystalActiveXReportViewer
End Class
