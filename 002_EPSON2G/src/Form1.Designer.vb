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
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.butCierreZ = New System.Windows.Forms.Button()
        Me.butEmitirNCB = New System.Windows.Forms.Button()
        Me.txtDNI = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.butStatus = New System.Windows.Forms.Button()
        Me.lblRta = New System.Windows.Forms.Label()
        Me.butEmitirTFA = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtIVA = New System.Windows.Forms.TextBox()
        Me.butEmitirCambio = New System.Windows.Forms.Button()
        Me.butEmitirNCA = New System.Windows.Forms.Button()
        Me.txtPerceptionTitle = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtPerceptionAmount = New System.Windows.Forms.TextBox()
        Me.butEjecutarJSON = New System.Windows.Forms.Button()
        Me.txtJSON = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.butReporttes = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtIP = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'butEmitir
        '
        Me.butEmitir.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitir.Location = New System.Drawing.Point(12, 425)
        Me.butEmitir.Name = "butEmitir"
        Me.butEmitir.Size = New System.Drawing.Size(122, 55)
        Me.butEmitir.TabIndex = 1
        Me.butEmitir.Text = "Emitir Tique"
        Me.butEmitir.UseVisualStyleBackColor = True
        '
        'lblDesc
        '
        Me.lblDesc.AutoSize = True
        Me.lblDesc.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDesc.Location = New System.Drawing.Point(13, 13)
        Me.lblDesc.Name = "lblDesc"
        Me.lblDesc.Size = New System.Drawing.Size(45, 24)
        Me.lblDesc.TabIndex = 2
        Me.lblDesc.Text = "Item"
        '
        'txtDescripcion
        '
        Me.txtDescripcion.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDescripcion.Location = New System.Drawing.Point(92, 10)
        Me.txtDescripcion.Name = "txtDescripcion"
        Me.txtDescripcion.Size = New System.Drawing.Size(321, 29)
        Me.txtDescripcion.TabIndex = 3
        Me.txtDescripcion.Text = "Prueba"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(13, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(73, 24)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Importe"
        '
        'txtImporte
        '
        Me.txtImporte.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtImporte.Location = New System.Drawing.Point(92, 50)
        Me.txtImporte.Mask = "99999.99"
        Me.txtImporte.Name = "txtImporte"
        Me.txtImporte.Size = New System.Drawing.Size(124, 29)
        Me.txtImporte.TabIndex = 5
        Me.txtImporte.Text = "0000100"
        '
        'lblPuerto
        '
        Me.lblPuerto.AutoSize = True
        Me.lblPuerto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPuerto.Location = New System.Drawing.Point(13, 175)
        Me.lblPuerto.Name = "lblPuerto"
        Me.lblPuerto.Size = New System.Drawing.Size(65, 24)
        Me.lblPuerto.TabIndex = 6
        Me.lblPuerto.Text = "Puerto"
        '
        'txtPort
        '
        Me.txtPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPort.Location = New System.Drawing.Point(92, 175)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(74, 29)
        Me.txtPort.TabIndex = 7
        Me.txtPort.Text = "4"
        '
        'butCierreZ
        '
        Me.butCierreZ.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butCierreZ.Location = New System.Drawing.Point(908, 425)
        Me.butCierreZ.Name = "butCierreZ"
        Me.butCierreZ.Size = New System.Drawing.Size(122, 55)
        Me.butCierreZ.TabIndex = 8
        Me.butCierreZ.Text = "Cierre Z"
        Me.butCierreZ.UseVisualStyleBackColor = True
        '
        'butEmitirNCB
        '
        Me.butEmitirNCB.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirNCB.Location = New System.Drawing.Point(268, 425)
        Me.butEmitirNCB.Name = "butEmitirNCB"
        Me.butEmitirNCB.Size = New System.Drawing.Size(122, 55)
        Me.butEmitirNCB.TabIndex = 10
        Me.butEmitirNCB.Text = "Emitir NC"
        Me.butEmitirNCB.UseVisualStyleBackColor = True
        '
        'txtDNI
        '
        Me.txtDNI.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDNI.Location = New System.Drawing.Point(92, 129)
        Me.txtDNI.Name = "txtDNI"
        Me.txtDNI.Size = New System.Drawing.Size(100, 29)
        Me.txtDNI.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(13, 132)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 24)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "DNI"
        '
        'butStatus
        '
        Me.butStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butStatus.Location = New System.Drawing.Point(780, 425)
        Me.butStatus.Name = "butStatus"
        Me.butStatus.Size = New System.Drawing.Size(122, 55)
        Me.butStatus.TabIndex = 13
        Me.butStatus.Text = "Status"
        Me.butStatus.UseVisualStyleBackColor = True
        '
        'lblRta
        '
        Me.lblRta.AutoSize = True
        Me.lblRta.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRta.Location = New System.Drawing.Point(12, 385)
        Me.lblRta.Name = "lblRta"
        Me.lblRta.Size = New System.Drawing.Size(0, 24)
        Me.lblRta.TabIndex = 14
        '
        'butEmitirTFA
        '
        Me.butEmitirTFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirTFA.Location = New System.Drawing.Point(140, 425)
        Me.butEmitirTFA.Name = "butEmitirTFA"
        Me.butEmitirTFA.Size = New System.Drawing.Size(122, 55)
        Me.butEmitirTFA.TabIndex = 15
        Me.butEmitirTFA.Text = "Emitir TFA"
        Me.butEmitirTFA.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 90)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 24)
        Me.Label3.TabIndex = 17
        Me.Label3.Text = "IVA"
        '
        'txtIVA
        '
        Me.txtIVA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIVA.Location = New System.Drawing.Point(92, 85)
        Me.txtIVA.Name = "txtIVA"
        Me.txtIVA.Size = New System.Drawing.Size(100, 29)
        Me.txtIVA.TabIndex = 16
        Me.txtIVA.Text = "21"
        '
        'butEmitirCambio
        '
        Me.butEmitirCambio.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirCambio.Location = New System.Drawing.Point(524, 425)
        Me.butEmitirCambio.Name = "butEmitirCambio"
        Me.butEmitirCambio.Size = New System.Drawing.Size(122, 55)
        Me.butEmitirCambio.TabIndex = 18
        Me.butEmitirCambio.Text = "Cambio"
        Me.butEmitirCambio.UseVisualStyleBackColor = True
        '
        'butEmitirNCA
        '
        Me.butEmitirNCA.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEmitirNCA.Location = New System.Drawing.Point(396, 425)
        Me.butEmitirNCA.Name = "butEmitirNCA"
        Me.butEmitirNCA.Size = New System.Drawing.Size(122, 55)
        Me.butEmitirNCA.TabIndex = 19
        Me.butEmitirNCA.Text = "Emitir NC A"
        Me.butEmitirNCA.UseVisualStyleBackColor = True
        Me.butEmitirNCA.Visible = False
        '
        'txtPerceptionTitle
        '
        Me.txtPerceptionTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPerceptionTitle.Location = New System.Drawing.Point(12, 283)
        Me.txtPerceptionTitle.Name = "txtPerceptionTitle"
        Me.txtPerceptionTitle.Size = New System.Drawing.Size(274, 29)
        Me.txtPerceptionTitle.TabIndex = 21
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 256)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(107, 24)
        Me.Label4.TabIndex = 20
        Me.Label4.Text = "Percepción"
        '
        'txtPerceptionAmount
        '
        Me.txtPerceptionAmount.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPerceptionAmount.Location = New System.Drawing.Point(302, 283)
        Me.txtPerceptionAmount.Name = "txtPerceptionAmount"
        Me.txtPerceptionAmount.Size = New System.Drawing.Size(122, 29)
        Me.txtPerceptionAmount.TabIndex = 22
        '
        'butEjecutarJSON
        '
        Me.butEjecutarJSON.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butEjecutarJSON.Location = New System.Drawing.Point(849, 318)
        Me.butEjecutarJSON.Name = "butEjecutarJSON"
        Me.butEjecutarJSON.Size = New System.Drawing.Size(163, 55)
        Me.butEjecutarJSON.TabIndex = 25
        Me.butEjecutarJSON.Text = "Ejecutar JSON"
        Me.butEjecutarJSON.UseVisualStyleBackColor = True
        '
        'txtJSON
        '
        Me.txtJSON.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtJSON.Location = New System.Drawing.Point(446, 42)
        Me.txtJSON.Multiline = True
        Me.txtJSON.Name = "txtJSON"
        Me.txtJSON.Size = New System.Drawing.Size(566, 270)
        Me.txtJSON.TabIndex = 24
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(442, 15)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 24)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "JSON"
        '
        'butReporttes
        '
        Me.butReporttes.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.butReporttes.Location = New System.Drawing.Point(652, 425)
        Me.butReporttes.Name = "butReporttes"
        Me.butReporttes.Size = New System.Drawing.Size(122, 55)
        Me.butReporttes.TabIndex = 26
        Me.butReporttes.Text = "Reportes"
        Me.butReporttes.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(12, 218)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(26, 24)
        Me.Label6.TabIndex = 28
        Me.Label6.Text = "IP"
        '
        'txtIP
        '
        Me.txtIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtIP.Location = New System.Drawing.Point(92, 215)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(100, 29)
        Me.txtIP.TabIndex = 27
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1039, 494)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.butReporttes)
        Me.Controls.Add(Me.butEjecutarJSON)
        Me.Controls.Add(Me.txtJSON)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtPerceptionAmount)
        Me.Controls.Add(Me.txtPerceptionTitle)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.butEmitirNCA)
        Me.Controls.Add(Me.butEmitirCambio)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtIVA)
        Me.Controls.Add(Me.butEmitirTFA)
        Me.Controls.Add(Me.lblRta)
        Me.Controls.Add(Me.butStatus)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtDNI)
        Me.Controls.Add(Me.butEmitirNCB)
        Me.Controls.Add(Me.butCierreZ)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblPuerto)
        Me.Controls.Add(Me.txtImporte)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtDescripcion)
        Me.Controls.Add(Me.lblDesc)
        Me.Controls.Add(Me.butEmitir)
        Me.Name = "Form1"
        Me.Text = "EPSON 2G"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents butEmitir As System.Windows.Forms.Button
    Friend WithEvents lblDesc As System.Windows.Forms.Label
    Friend WithEvents txtDescripcion As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtImporte As System.Windows.Forms.MaskedTextBox
    Friend WithEvents lblPuerto As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents butCierreZ As System.Windows.Forms.Button
    Friend WithEvents butEmitirNCB As System.Windows.Forms.Button
    Friend WithEvents txtDNI As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents butStatus As System.Windows.Forms.Button
    Friend WithEvents lblRta As System.Windows.Forms.Label
    Friend WithEvents butEmitirTFA As System.Windows.Forms.Button
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtIVA As System.Windows.Forms.TextBox
    Friend WithEvents butEmitirCambio As System.Windows.Forms.Button
    Friend WithEvents butEmitirNCA As System.Windows.Forms.Button
    Friend WithEvents txtPerceptionTitle As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPerceptionAmount As System.Windows.Forms.TextBox
    Friend WithEvents butEjecutarJSON As System.Windows.Forms.Button
    Friend WithEvents txtJSON As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents butReporttes As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtIP As System.Windows.Forms.TextBox

End Class
