<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnCriar = New System.Windows.Forms.Button()
        Me.btnRecuperar = New System.Windows.Forms.Button()
        Me.btnRemover = New System.Windows.Forms.Button()
        Me.lstbPessoa = New System.Windows.Forms.ListBox()
        Me.btnTodos = New System.Windows.Forms.Button()
        Me.btnAlterar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnCriar
        '
        Me.btnCriar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCriar.Location = New System.Drawing.Point(29, 21)
        Me.btnCriar.Name = "btnCriar"
        Me.btnCriar.Size = New System.Drawing.Size(136, 41)
        Me.btnCriar.TabIndex = 0
        Me.btnCriar.Text = "Criar Objeto e Salvar"
        Me.btnCriar.UseVisualStyleBackColor = True
        '
        'btnRecuperar
        '
        Me.btnRecuperar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRecuperar.Location = New System.Drawing.Point(29, 77)
        Me.btnRecuperar.Name = "btnRecuperar"
        Me.btnRecuperar.Size = New System.Drawing.Size(136, 41)
        Me.btnRecuperar.TabIndex = 1
        Me.btnRecuperar.Text = "Recuperar Objeto"
        Me.btnRecuperar.UseVisualStyleBackColor = True
        '
        'btnRemover
        '
        Me.btnRemover.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRemover.Location = New System.Drawing.Point(29, 189)
        Me.btnRemover.Name = "btnRemover"
        Me.btnRemover.Size = New System.Drawing.Size(136, 41)
        Me.btnRemover.TabIndex = 2
        Me.btnRemover.Text = "Remover Objeto"
        Me.btnRemover.UseVisualStyleBackColor = True
        '
        'lstbPessoa
        '
        Me.lstbPessoa.FormattingEnabled = True
        Me.lstbPessoa.Location = New System.Drawing.Point(183, 21)
        Me.lstbPessoa.Name = "lstbPessoa"
        Me.lstbPessoa.Size = New System.Drawing.Size(207, 186)
        Me.lstbPessoa.TabIndex = 3
        '
        'btnTodos
        '
        Me.btnTodos.Location = New System.Drawing.Point(183, 207)
        Me.btnTodos.Name = "btnTodos"
        Me.btnTodos.Size = New System.Drawing.Size(207, 23)
        Me.btnTodos.TabIndex = 4
        Me.btnTodos.Text = "Exibir Todos"
        Me.btnTodos.UseVisualStyleBackColor = True
        '
        'btnAlterar
        '
        Me.btnAlterar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAlterar.Location = New System.Drawing.Point(29, 133)
        Me.btnAlterar.Name = "btnAlterar"
        Me.btnAlterar.Size = New System.Drawing.Size(136, 41)
        Me.btnAlterar.TabIndex = 2
        Me.btnAlterar.Text = "Alterar Dados"
        Me.btnAlterar.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.ClientSize = New System.Drawing.Size(402, 249)
        Me.Controls.Add(Me.btnTodos)
        Me.Controls.Add(Me.lstbPessoa)
        Me.Controls.Add(Me.btnAlterar)
        Me.Controls.Add(Me.btnRemover)
        Me.Controls.Add(Me.btnRecuperar)
        Me.Controls.Add(Me.btnCriar)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Usando MongoDB"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnCriar As System.Windows.Forms.Button
    Friend WithEvents btnRecuperar As System.Windows.Forms.Button
    Friend WithEvents btnRemover As System.Windows.Forms.Button
    Friend WithEvents lstbPessoa As System.Windows.Forms.ListBox
    Friend WithEvents btnTodos As System.Windows.Forms.Button
    Friend WithEvents btnAlterar As System.Windows.Forms.Button

End Class
