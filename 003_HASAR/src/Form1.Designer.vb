<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.butEmitir = New System.Windows.Forms.Button()
        Me.lblDesc = New System.Windows.Forms.Label()
        Me.txtDescripcion = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtImporte = New System.Windows.Forms.MaskedTextBox()
        Me.lblPuerto = New System.Windows.Forms.Label()
        Me.txtPuerto = New System.Windows.Forms.TextBox()
        Me.butCierreZ = New System.Windows.Forms.Button()
        Me.butEmitirNC = New System.Windows.Forms.Button()
        Me.txtDNI = New System.Windows.Forms.MaskedTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFacturaRef = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.butEmitirCambio = New System.Windows.Forms.Button()
        Me.butEmitirNCA = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.butEmitirTFA = New System.Windows.Forms.Button()
        Me.txtJSON = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.butStatus = New System.Windows.Forms.Button()
        Me.Cancelar = New System.Windows.Forms.Button()
        Me.cmbPort = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'butEmitir
        '
        Me.butEmitir.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitir.Location = New System.Drawing.Point(349, 48)
        Me.butEmitir.Name = "butEmitir"
        Me.butEmitir.Size = New System.Drawing.Size(133, 55)
        Me.butEmitir.TabIndex = 1
        Me.butEmitir.Text = "Emitir"
        Me.butEmitir.UseVisualStyleBackColor = True
        '
        'lblDesc
        '
        Me.lblDesc.AutoSize = True
        Me.lblDesc.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDesc.Location = New System.Drawing.Point(13, 9)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(110, 24)
        Me.lblDesc.TabIndex = 2
        Me.lblDesc.Text = "Descripción"
        '
        'txtDescripcion
        '
        Me.txtDescripcion.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescripcion.Location = New System.Drawing.Point(129, 6)
        Me.txtDescripcion.Name = "txtDescripcion"
        Me.txtDescripcion.Size = New System.Drawing.Size(259, 29)
        Me.txtDescripcion.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(13, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 24)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Importe"
        '
        'txtImporte
        '
        Me.txtImporte.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtImporte.Location = New System.Drawing.Point(129, 48)
        Me.txtImporte.Mask = "99999.99"
        Me.txtImporte.Name = "txtImporte"
        Me.txtImporte.Size = New System.Drawing.Size(100, 29)
        Me.txtImporte.TabIndex = 5
        Me.txtImporte.Text = "    000"
        '
        'lblPuerto
        '
        Me.lblPuerto.AutoSize = True
        Me.lblPuerto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPuerto.Location = New System.Drawing.Point(12, 201)
        Me.lblPuerto.Name = "lblPuerto"
        Me.lblPuerto.Size = New System.Drawing.Size(65, 24)
        Me.lblPuerto.TabIndex = 6
        Me.lblPuerto.Text = "Puerto"
        '
        'txtPuerto
        '
        Me.txtPuerto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPuerto.Location = New System.Drawing.Point(129, 196)
        Me.txtPuerto.Name = "txtPuerto"
        Me.txtPuerto.Size = New System.Drawing.Size(100, 29)
        Me.txtPuerto.TabIndex = 7
        Me.txtPuerto.Text = "2"
        '
        'butCierreZ
        '
        Me.butCierreZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butCierreZ.Location = New System.Drawing.Point(349, 170)
        Me.butCierreZ.Name = "butCierreZ"
        Me.butCierreZ.Size = New System.Drawing.Size(133, 55)
        Me.butCierreZ.TabIndex = 8
        Me.butCierreZ.Text = "Cierre Z"
        Me.butCierreZ.UseVisualStyleBackColor = True
        '
        'butEmitirNC
        '
        Me.butEmitirNC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirNC.Location = New System.Drawing.Point(349, 292)
        Me.butEmitirNC.Name = "butEmitirNC"
        Me.butEmitirNC.Size = New System.Drawing.Size(133, 55)
        Me.butEmitirNC.TabIndex = 9
        Me.butEmitirNC.Text = "Emitir NC"
        Me.butEmitirNC.UseVisualStyleBackColor = True
        '
        'txtDNI
        '
        Me.txtDNI.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDNI.Location = New System.Drawing.Point(129, 94)
        Me.txtDNI.Mask = "99999999"
        Me.txtDNI.Name = "txtDNI"
        Me.txtDNI.Size = New System.Drawing.Size(100, 29)
        Me.txtDNI.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 94)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(104, 24)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "DNI Cliente"
        '
        'txtFacturaRef
        '
        Me.txtFacturaRef.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFacturaRef.Location = New System.Drawing.Point(123, 365)
        Me.txtFacturaRef.Name = "txtFacturaRef"
        Me.txtFacturaRef.Size = New System.Drawing.Size(136, 29)
        Me.txtFacturaRef.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(7, 368)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(99, 24)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Factura ref"
        '
        'butEmitirCambio
        '
        Me.butEmitirCambio.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirCambio.Location = New System.Drawing.Point(349, 231)
        Me.butEmitirCambio.Name = "butEmitirCambio"
        Me.butEmitirCambio.Size = New System.Drawing.Size(133, 55)
        Me.butEmitirCambio.TabIndex = 14
        Me.butEmitirCambio.Text = "Emitir cambio"
        Me.butEmitirCambio.UseVisualStyleBackColor = True
        '
        'butEmitirNCA
        '
        Me.butEmitirNCA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirNCA.Location = New System.Drawing.Point(349, 353)
        Me.butEmitirNCA.Name = "butEmitirNCA"
        Me.butEmitirNCA.Size = New System.Drawing.Size(133, 55)
        Me.butEmitirNCA.TabIndex = 15
        Me.butEmitirNCA.Text = "Emitir NC A"
        Me.butEmitirNCA.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(13, 262)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(74, 24)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Modelo"
        '
        'butEmitirTFA
        '
        Me.butEmitirTFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirTFA.Location = New System.Drawing.Point(349, 109)
        Me.butEmitirTFA.Name = "butEmitirTFA"
        Me.butEmitirTFA.Size = New System.Drawing.Size(133, 55)
        Me.butEmitirTFA.TabIndex = 18
        Me.butEmitirTFA.Text = "Emitir TFA"
        Me.butEmitirTFA.UseVisualStyleBackColor = True
        '
        'txtJSON
        '
        Me.txtJSON.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtJSON.Location = New System.Drawing.Point(505, 9)
        Me.txtJSON.Multiline = True
        Me.txtJSON.Name = "txtJSON"
        Me.txtJSON.Size = New System.Drawing.Size(487, 348)
        Me.txtJSON.TabIndex = 19
        '
        'Button1
        '
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(859, 363)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(133, 57)
        Me.Button1.TabIndex = 20
        Me.Button1.Text = "Send JSON"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(505, 363)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(109, 57)
        Me.Button2.TabIndex = 21
        Me.Button2.Text = "Emitir FB"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'butStatus
        '
        Me.butStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butStatus.Location = New System.Drawing.Point(620, 363)
        Me.butStatus.Name = "butStatus"
        Me.butStatus.Size = New System.Drawing.Size(99, 57)
        Me.butStatus.TabIndex = 22
        Me.butStatus.Text = "Status"
        Me.butStatus.UseVisualStyleBackColor = True
        '
        'Cancelar
        '
        Me.Cancelar.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Cancelar.Location = New System.Drawing.Point(725, 363)
        Me.Cancelar.Name = "Cancelar"
        Me.Cancelar.Size = New System.Drawing.Size(128, 57)
        Me.Cancelar.TabIndex = 23
        Me.Cancelar.Text = "Cancelar todo"
        Me.Cancelar.UseVisualStyleBackColor = True
        '
        'cmbPort
        '
        Me.cmbPort.FormattingEnabled = True
        Me.cmbPort.Location = New System.Drawing.Point(129, 264)
        Me.cmbPort.Name = "cmbPort"
        Me.cmbPort.Size = New System.Drawing.Size(121, 21)
        Me.cmbPort.TabIndex = 24
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1004, 432)
        Me.Controls.Add(Me.cmbPort)
        Me.Controls.Add(Me.Cancelar)
        Me.Controls.Add(Me.butStatus)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.txtJSON)
        Me.Controls.Add(Me.butEmitirTFA)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.butEmitirNCA)
        Me.Controls.Add(Me.butEmitirCambio)
        Me.Controls.Add(Me.txtFacturaRef)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtDNI)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butEmitirNC)
        Me.Controls.Add(Me.butCierreZ)
        Me.Controls.Add(Me.txtPuerto)
        Me.Controls.Add(Me.lblPuerto)
        Me.Controls.Add(Me.txtImporte)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtDescripcion)
        Me.Controls.Add(Me.lblDesc)
        Me.Controls.Add(Me.butEmitir)
        Me.Name = "Form1"
        Me.Text = "HASAR"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents butEmitir As Button
    Friend WithEvents lblDesc As Label
    Friend WithEvents txtDescripcion As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtImporte As MaskedTextBox
    Friend WithEvents lblPuerto As Label
    Friend WithEvents txtPuerto As TextBox
    Friend WithEvents butCierreZ As Button
    Friend WithEvents butEmitirNC As Button
    Friend WithEvents txtDNI As MaskedTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFacturaRef As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents butEmitirCambio As Button
    Friend WithEvents butEmitirNCA As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents butEmitirTFA As Button
    Friend WithEvents txtJSON As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents butStatus As Button
    Friend WithEvents Cancelar As Button
    Friend WithEvents cmbPort As ComboBox
End Class
