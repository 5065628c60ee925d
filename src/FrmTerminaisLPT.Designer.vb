Partial Public Class frmTerminaisLPT
	Inherits System.Windows.Forms.Form


#Region " Código gerado pelo Windows Form Designer "

	'Form overrides dispose para limpar a lista de componentes.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Exigido pelo Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'OBSERVAÇÃO: o procedimento abaixo é exigido pelo Windows Form Designer
	'Pode ser modificado usando o Windows Form Designer.  
	'Não o modifique usando o editor de códigos.
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents tbTimeOut As System.Windows.Forms.TextBox
	Friend WithEvents tbPortaLPT As System.Windows.Forms.TextBox
	Friend WithEvents btIniciar As System.Windows.Forms.Button
	Friend WithEvents btFechar As System.Windows.Forms.Button
	Friend WithEvents tbDados As System.Windows.Forms.TextBox
	Friend WithEvents tmPrincipal As System.Windows.Forms.Timer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.tbTimeOut = New System.Windows.Forms.TextBox
        Me.tbPortaLPT = New System.Windows.Forms.TextBox
        Me.btIniciar = New System.Windows.Forms.Button
        Me.btFechar = New System.Windows.Forms.Button
        Me.tbDados = New System.Windows.Forms.TextBox
        Me.tmPrincipal = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(32, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Porta LPT"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(32, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "TimeOut"
        '
        'tbTimeOut
        '
        Me.tbTimeOut.Location = New System.Drawing.Point(32, 96)
        Me.tbTimeOut.Name = "tbTimeOut"
        Me.tbTimeOut.Size = New System.Drawing.Size(72, 20)
        Me.tbTimeOut.TabIndex = 3
        Me.tbTimeOut.Text = "500"
        '
        'tbPortaLPT
        '
        Me.tbPortaLPT.Location = New System.Drawing.Point(32, 40)
        Me.tbPortaLPT.Name = "tbPortaLPT"
        Me.tbPortaLPT.Size = New System.Drawing.Size(72, 20)
        Me.tbPortaLPT.TabIndex = 2
        Me.tbPortaLPT.Text = "378"
        '
        'btIniciar
        '
        Me.btIniciar.Location = New System.Drawing.Point(32, 144)
        Me.btIniciar.Name = "btIniciar"
        Me.btIniciar.Size = New System.Drawing.Size(112, 23)
        Me.btIniciar.TabIndex = 0
        Me.btIniciar.Text = "Iniciar"
        '
        'btFechar
        '
        Me.btFechar.Location = New System.Drawing.Point(32, 176)
        Me.btFechar.Name = "btFechar"
        Me.btFechar.Size = New System.Drawing.Size(112, 23)
        Me.btFechar.TabIndex = 1
        Me.btFechar.Text = "Fechar"
        '
        'tbDados
        '
        Me.tbDados.Location = New System.Drawing.Point(176, 32)
        Me.tbDados.Multiline = True
        Me.tbDados.Name = "tbDados"
        Me.tbDados.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbDados.Size = New System.Drawing.Size(232, 200)
        Me.tbDados.TabIndex = 6
        Me.tbDados.Text = ""
        '
        'tmPrincipal
        '
        Me.tmPrincipal.Interval = 10
        '
        'frmTerminaisLPT
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(424, 245)
        Me.Controls.Add(Me.tbDados)
        Me.Controls.Add(Me.btFechar)
        Me.Controls.Add(Me.btIniciar)
        Me.Controls.Add(Me.tbPortaLPT)
        Me.Controls.Add(Me.tbTimeOut)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.Name = "frmTerminaisLPT"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TerminaisLPT VB.NET - v1.0"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
