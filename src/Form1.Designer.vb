<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        components = New System.ComponentModel.Container
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Text = "Form1"
    End Sub

    Private txtInput As System.Windows.Forms.TextBox
    Private txtBoundaryLayer As System.Windows.Forms.TextBox
    Private txtHatchLayer As System.Windows.Forms.TextBox
    Private txtTolerance As System.Windows.Forms.TextBox
    Private txtMinimumArea As System.Windows.Forms.TextBox
    Private txtCurveSegments As System.Windows.Forms.TextBox
    Private txtSpatialGrid As System.Windows.Forms.TextBox
    Private txtSplitterReach As System.Windows.Forms.TextBox
    Private txtLog As System.Windows.Forms.TextBox
    Private lblLicenseStatus As System.Windows.Forms.Label
    Private chkLines As System.Windows.Forms.CheckBox
    Private chkPolylines As System.Windows.Forms.CheckBox
    Private chkCircles As System.Windows.Forms.CheckBox
    Private chkArcs As System.Windows.Forms.CheckBox
    Private chkEllipses As System.Windows.Forms.CheckBox
    Private chkSplines As System.Windows.Forms.CheckBox
    Private chkOnlyInsideBoundary As System.Windows.Forms.CheckBox
    Private chkKeepBoundaryPolylines As System.Windows.Forms.CheckBox
    Private chkSmartIsland As System.Windows.Forms.CheckBox
    Private chkSecondPassRescan As System.Windows.Forms.CheckBox
    Private chkAggressiveGapClose As System.Windows.Forms.CheckBox
    Private chkReinforceJunctions As System.Windows.Forms.CheckBox
    Private chkOpenAfterExport As System.Windows.Forms.CheckBox
    Private progress As System.Windows.Forms.ProgressBar
    Private pnlColor As System.Windows.Forms.Panel
End Class
