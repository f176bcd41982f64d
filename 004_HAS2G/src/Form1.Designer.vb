<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.butEmitir = New System.Windows.Forms.Button()
        Me.lblDesc = New System.Windows.Forms.Label()
        Me.txtDescripcion = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtImporte = New System.Windows.Forms.MaskedTextBox()
        Me.lblPuerto = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.butCierreZ = New System.Windows.Forms.Button()
        Me.butEmitirNC = New System.Windows.Forms.Button()
        Me.txtDNI = New System.Windows.Forms.MaskedTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtFacturaRef = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.butEmitirCambio = New System.Windows.Forms.Button()
        Me.butEmitirNCA = New System.Windows.Forms.Button()
        Me.lblNro = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.butEmitirA = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtJSON = New System.Windows.Forms.TextBox()
        Me.butEjecutarJSON = New System.Windows.Forms.Button()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.butRepElect = New System.Windows.Forms.Button()
        Me.butCierreX = New System.Windows.Forms.Button()
        Me.butEstado = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'butEmitir
        '
        Me.butEmitir.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitir.Location = New System.Drawing.Point(349, 41)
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
        Me.txtDescripcion.Text = "Prueba"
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
        Me.txtImporte.Text = "   1000"
        '
        'lblPuerto
        '
        Me.lblPuerto.AutoSize = True
        Me.lblPuerto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPuerto.Location = New System.Drawing.Point(12, 201)
        Me.lblPuerto.Name = "lblPuerto"
        Me.lblPuerto.Size = New System.Drawing.Size(26, 24)
        Me.lblPuerto.TabIndex = 6
        Me.lblPuerto.Text = "IP"
        '
        'txtIP
        '
        Me.txtIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP.Location = New System.Drawing.Point(129, 196)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(100, 29)
        Me.txtIP.TabIndex = 7
        Me.txtIP.Text = "127.0.0.1"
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
        Me.txtDNI.Mask = "99999999999"
        Me.txtDNI.Name = "txtDNI"
        Me.txtDNI.Size = New System.Drawing.Size(151, 29)
        Me.txtDNI.TabIndex = 11
        Me.txtDNI.Text = "12345678"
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
        Me.txtFacturaRef.Location = New System.Drawing.Point(129, 307)
        Me.txtFacturaRef.Name = "txtFacturaRef"
        Me.txtFacturaRef.Size = New System.Drawing.Size(136, 29)
        Me.txtFacturaRef.TabIndex = 13
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 307)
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
        'lblNro
        '
        Me.lblNro.AutoSize = True
        Me.lblNro.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNro.Location = New System.Drawing.Point(13, 368)
        Me.lblNro.Name = "lblNro"
        Me.lblNro.Size = New System.Drawing.Size(41, 24)
        Me.lblNro.TabIndex = 16
        Me.lblNro.Text = "Nro"
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.Location = New System.Drawing.Point(13, 399)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(85, 24)
        Me.lblProgress.TabIndex = 17
        Me.lblProgress.Text = "Progress"
        '
        'butEmitirA
        '
        Me.butEmitirA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirA.Location = New System.Drawing.Point(349, 102)
        Me.butEmitirA.Name = "butEmitirA"
        Me.butEmitirA.Size = New System.Drawing.Size(133, 55)
        Me.butEmitirA.TabIndex = 18
        Me.butEmitirA.Text = "Emitir A"
        Me.butEmitirA.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(527, 6)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(60, 24)
        Me.Label4.TabIndex = 19
        Me.Label4.Text = "JSON"
        '
        'txtJSON
        '
        Me.txtJSON.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtJSON.Location = New System.Drawing.Point(531, 33)
        Me.txtJSON.Multiline = True
        Me.txtJSON.Name = "txtJSON"
        Me.txtJSON.Size = New System.Drawing.Size(450, 314)
        Me.txtJSON.TabIndex = 20
        '
        'butEjecutarJSON
        '
        Me.butEjecutarJSON.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEjecutarJSON.Location = New System.Drawing.Point(818, 353)
        Me.butEjecutarJSON.Name = "butEjecutarJSON"
        Me.butEjecutarJSON.Size = New System.Drawing.Size(163, 55)
        Me.butEjecutarJSON.TabIndex = 21
        Me.butEjecutarJSON.Text = "Ejecutar JSON"
        Me.butEjecutarJSON.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(12, 231)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 24)
        Me.Label5.TabIndex = 22
        Me.Label5.Text = "Puerto"
        '
        'txtPort
        '
        Me.txtPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort.Location = New System.Drawing.Point(129, 231)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(100, 29)
        Me.txtPort.TabIndex = 23
        Me.txtPort.Text = "0"
        '
        'butRepElect
        '
        Me.butRepElect.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butRepElect.Location = New System.Drawing.Point(488, 353)
        Me.butRepElect.Name = "butRepElect"
        Me.butRepElect.Size = New System.Drawing.Size(158, 55)
        Me.butRepElect.TabIndex = 24
        Me.butRepElect.Text = "Rep Electrónico"
        Me.butRepElect.UseVisualStyleBackColor = True
        '
        'butCierreX
        '
        Me.butCierreX.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butCierreX.Location = New System.Drawing.Point(210, 353)
        Me.butCierreX.Name = "butCierreX"
        Me.butCierreX.Size = New System.Drawing.Size(133, 55)
        Me.butCierreX.TabIndex = 25
        Me.butCierreX.Text = "Cierre X"
        Me.butCierreX.UseVisualStyleBackColor = True
        '
        'butEstado
        '
        Me.butEstado.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEstado.Location = New System.Drawing.Point(652, 353)
        Me.butEstado.Name = "butEstado"
        Me.butEstado.Size = New System.Drawing.Size(158, 55)
        Me.butEstado.TabIndex = 26
        Me.butEstado.Text = "Estado"
        Me.butEstado.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(993, 432)
        Me.Controls.Add(Me.butEstado)
        Me.Controls.Add(Me.butCierreX)
        Me.Controls.Add(Me.butRepElect)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.butEjecutarJSON)
        Me.Controls.Add(Me.txtJSON)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.butEmitirA)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.lblNro)
        Me.Controls.Add(Me.butEmitirNCA)
        Me.Controls.Add(Me.butEmitirCambio)
        Me.Controls.Add(Me.txtFacturaRef)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtDNI)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butEmitirNC)
        Me.Controls.Add(Me.butCierreZ)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.lblPuerto)
        Me.Controls.Add(Me.txtImporte)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtDescripcion)
        Me.Controls.Add(Me.lblDesc)
        Me.Controls.Add(Me.butEmitir)
        Me.Name = "Form1"
        Me.Text = "HASAR2G"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents butEmitir As Button
    Friend WithEvents lblDesc As Label
    Friend WithEvents txtDescripcion As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents txtImporte As MaskedTextBox
    Friend WithEvents lblPuerto As Label
    Friend WithEvents txtIP As TextBox
    Friend WithEvents butCierreZ As Button
    Friend WithEvents butEmitirNC As Button
    Friend WithEvents txtDNI As MaskedTextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents txtFacturaRef As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents butEmitirCambio As Button
    Friend WithEvents butEmitirNCA As Button
    Friend WithEvents lblNro As Label
    Friend WithEvents lblProgress As Label
    Friend WithEvents butEmitirA As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents txtJSON As TextBox
    Friend WithEvents butEjecutarJSON As Button
    Friend WithEvents Label5 As Label
    Friend WithEvents txtPort As TextBox
    Friend WithEvents butRepElect As Button
    Friend WithEvents butCierreX As Button
    Friend WithEvents butEstado As Button
End Class
