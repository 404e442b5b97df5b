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
        Me.BtnEnviar = New System.Windows.Forms.Button
        Me.BtnConsultarNota = New System.Windows.Forms.Button
        Me.BtnConsultarLote = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'BtnEnviar
        '
        Me.BtnEnviar.Location = New System.Drawing.Point(12, 24)
        Me.BtnEnviar.Name = "BtnEnviar"
        Me.BtnEnviar.Size = New System.Drawing.Size(179, 57)
        Me.BtnEnviar.TabIndex = 0
        Me.BtnEnviar.Text = "Enviar Declaracao"
        Me.BtnEnviar.UseVisualStyleBackColor = True
        '
        'BtnConsultarNota
        '
        Me.BtnConsultarNota.Location = New System.Drawing.Point(12, 155)
        Me.BtnConsultarNota.Name = "BtnConsultarNota"
        Me.BtnConsultarNota.Size = New System.Drawing.Size(179, 62)
        Me.BtnConsultarNota.TabIndex = 4
        Me.BtnConsultarNota.Text = "Consultar Nota"
        Me.BtnConsultarNota.UseVisualStyleBackColor = True
        '
        'BtnConsultarLote
        '
        Me.BtnConsultarLote.Location = New System.Drawing.Point(12, 87)
        Me.BtnConsultarLote.Name = "BtnConsultarLote"
        Me.BtnConsultarLote.Size = New System.Drawing.Size(179, 62)
        Me.BtnConsultarLote.TabIndex = 3
        Me.BtnConsultarLote.Text = "Consultar Lote"
        Me.BtnConsultarLote.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(12, 223)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(179, 61)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Consulta Sequencial Rps"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(206, 310)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.BtnConsultarNota)
        Me.Controls.Add(Me.BtnConsultarLote)
        Me.Controls.Add(Me.BtnEnviar)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BtnEnviar As System.Windows.Forms.Button
    Friend WithEvents BtnConsultarNota As System.Windows.Forms.Button
    Friend WithEvents BtnConsultarLote As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
