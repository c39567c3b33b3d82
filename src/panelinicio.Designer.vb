<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Panelinicio
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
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

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Puede modificarse usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.password = New System.Windows.Forms.TextBox()
        Me.email = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btn_autenticar = New System.Windows.Forms.Button()
        Me.RbSolvirel = New System.Windows.Forms.RadioButton()
        Me.RbExterno = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'password
        '
        Me.password.Location = New System.Drawing.Point(140, 97)
        Me.password.Name = "password"
        Me.password.Size = New System.Drawing.Size(219, 20)
        Me.password.TabIndex = 6
        Me.password.UseSystemPasswordChar = True
        '
        'email
        '
        Me.email.Location = New System.Drawing.Point(140, 68)
        Me.email.Name = "email"
        Me.email.Size = New System.Drawing.Size(219, 20)
        Me.email.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(60, 100)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Contraseña"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(60, 71)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Usuario"
        '
        'btn_autenticar
        '
        Me.btn_autenticar.Location = New System.Drawing.Point(183, 167)
        Me.btn_autenticar.Name = "btn_autenticar"
        Me.btn_autenticar.Size = New System.Drawing.Size(127, 33)
        Me.btn_autenticar.TabIndex = 8
        Me.btn_autenticar.Text = "Entrar"
        Me.btn_autenticar.UseVisualStyleBackColor = True
        '
        'RbSolvirel
        '
        Me.RbSolvirel.AutoSize = True
        Me.RbSolvirel.Checked = True
        Me.RbSolvirel.Location = New System.Drawing.Point(63, 160)
        Me.RbSolvirel.Name = "RbSolvirel"
        Me.RbSolvirel.Size = New System.Drawing.Size(53, 17)
        Me.RbSolvirel.TabIndex = 9
        Me.RbSolvirel.TabStop = True
        Me.RbSolvirel.Text = "Solvirel"
        Me.RbSolvirel.UseVisualStyleBackColor = True
        '
        'RbExterno
        '
        Me.RbExterno.AutoSize = True
        Me.RbExterno.Location = New System.Drawing.Point(63, 183)
        Me.RbExterno.Name = "RbExterno"
        Me.RbExterno.Size = New System.Drawing.Size(61, 17)
        Me.RbExterno.TabIndex = 10
        Me.RbExterno.Text = "Externo"
        Me.RbExterno.UseVisualStyleBackColor = True
        '
        'Panelinicio
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(422, 234)
        Me.Controls.Add(Me.RbExterno)
        Me.Controls.Add(Me.RbSolvirel)
        Me.Controls.Add(Me.password)
        Me.Controls.Add(Me.email)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btn_autenticar)
        Me.Name = "Panelinicio"
        Me.Text = "Panelinicio"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents password As TextBox
    Friend WithEvents email As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents btn_autenticar As Button
    Friend WithEvents RbSolvirel As RadioButton
    Friend WithEvents RbExterno As RadioButton
End Class
