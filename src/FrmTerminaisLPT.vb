' Runs a keypad-and-display session for each of up to 32 terminals reached through Dll_ calls,
' once the link is opened with a port address and timeout. A timer visits every terminal on each
' tick, and each terminal moves through its own numbered state machine: password, order number,
' product, then quantity or a scale weight, then a summary. All per-terminal data lives in
' parallel arrays indexed by terminal number. Input is collected over many ticks: Gget arms a
' picture mask, then Gtrtecla is polled until it returns True. Serial and printer output is
' appended to string buffers and drained a few characters per tick by Gflushcom and Gflushprn.
Partial Public Class frmTerminaisLPT
	Inherits System.Windows.Forms.Form

	Public Sub New()
		MyBase.New()

		'Chamada requerida pelo Windows Form Designer.
		InitializeComponent()

		'Adicionar qualquer inicialização depois de chamar InitializeComponent()

	End Sub

	''' <summary>
	''' Arrays declared with this bound have elements 0 to 32, but every loop here covers terminals
	''' 0 to 31 only.
	''' </summary>
	Const QtdTerm As Int16 = 32

	''' <summary>
	''' Set to 1 by Gget while an input is armed and back to 0 when Gtrtecla finishes it, so
	''' repeated Gget calls do not restart an input already in progress.
	''' </summary>
	Dim waitkbd(QtdTerm) As Int16
	Dim teclado(QtdTerm) As String
	Dim picture(QtdTerm) As String
	''' <summary>
	''' 1-based position in picture of the next mask character to fill. It starts at 1 and passes
	''' Len(picture) when the field is full.
	''' </summary>
	Dim pospic(QtdTerm) As Int16
	''' <summary>
	''' Current state number for each terminal, read and advanced by TrataTerminais.
	''' </summary>
	Dim estado(QtdTerm) As Int16
	Dim pprinter(QtdTerm) As String
	Dim sprinter(QtdTerm) As String
	''' <summary>
	''' pinpos counts characters appended and poutpos marks the next one to send. Both start at 0
	''' and are equal, so the first flush resets them to 1 before anything is queued.
	''' </summary>
	Dim pinpos(QtdTerm) As Int32
	Dim poutpos(QtdTerm) As Int32
	Dim sinpos(QtdTerm) As Int32
	Dim soutpos(QtdTerm) As Int32
	''' <summary>
	''' Counts polls spent in state 9, so the weight request can be repeated after 100 ticks.
	''' </summary>
	Dim balanca(QtdTerm) As Int16
	Dim comanda(QtdTerm) As String
	Dim produto(QtdTerm) As String
	Dim quantidade(QtdTerm) As String

	Private Sub btFechar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFechar.Click
		tmPrincipal.Enabled = False
		Me.Close()
	End Sub

	''' <summary>
	''' Resets state and input fields only; output buffers and their positions are left as they are.
	''' </summary>
	Sub Ginicia()
		Dim I As Integer
		For I = 0 To QtdTerm - 1
			estado(I) = 0
			waitkbd(I) = 0
			teclado(I) = ""
			comanda(I) = ""
			produto(I) = ""
			quantidade(I) = ""
			balanca(I) = 0
		Next
	End Sub

	'Ajusta Formatos com casas decimais
	Sub ajusta_ponto(ByVal Terminal As Integer)
		' Right-aligns the digits typed so far in front of the decimal point. Example: picture
		' "999.99", teclado "5", pospic 2 gives pic 4 and aux "  5". One backspace is echoed, "
		' 5" is redrawn, and pospic becomes 4. Gtrtecla then sees "." at position 4 and echoes it.
		Dim pic, col As Int16
		Dim aux As String
		aux = ""
		pic = 1
		While Mid$(picture(Terminal), pic, 1) <> "."
			pic = pic + 1
			' The scan stops at the last mask position, so a picture with no dot, or a dot only at
			' its end, leaves input unchanged.
			If (pic = Len(picture(Terminal))) Then Exit Sub
		End While
		If pic = Len(picture(Terminal)) Then Exit Sub
		col = (pic - 1) - Len(teclado(Terminal))
		While col > 0
			aux = aux & " "
			col = col - 1
		End While
		aux = aux & teclado(Terminal)
		col = pospic(Terminal)
		While col > 1
			Call Gecho(Terminal, Chr(8))
			col = col - 1
		End While
		pospic(Terminal) = pic
		Call Gdisplay(Terminal, aux)
		teclado(Terminal) = aux
	End Sub

	'Display
	Sub Gdisplay(ByVal Terminal As Integer, ByVal Dado As String)
		Call Dll_Display(Terminal, Dado)
	End Sub

	'Gclear
	Sub Gclear(ByVal Terminal As Integer)
		Call Dll_Clear(Terminal)
	End Sub

	'Gposcur
	Sub Gposcur(ByVal Terminal As Integer, ByVal linha As Short, ByVal coluna As Short)
		Call Dll_PosCur(Terminal, linha, coluna)
	End Sub

	'Gtrtecla
	Function Gtrtecla(ByVal Terminal As Integer) As Boolean
		Dim aux As String
		Dim saux As Char

		' Reads one key per call; Chr(0) means no key is waiting.
		saux = Dll_Get(Terminal)
		If saux = Chr(0) Then Return False
		If saux = Chr(27) Or saux = Chr(127) Then
			' ESC or DEL on an empty field completes the input with that key as its value, which
			' callers treat as cancel. Otherwise it only erases what was typed.
			If pospic(Terminal) = 1 Then
				teclado(Terminal) = saux
				waitkbd(Terminal) = 0
				Return True
			Else
				While pospic(Terminal) > 1
					Call Gdisplay(Terminal, Chr(8) + " " + Chr(8))
					pospic(Terminal) = pospic(Terminal) - 1
				End While
				teclado(Terminal) = ""
				Return False
			End If
		End If

		'Apagar
		If (saux = Chr(8)) Then
			' When the previous mask position is a "/" or "." separator, the extra backspace steps
			' over it so the separator and the digit before it are both removed.
			If pospic(Terminal) > 1 Then
				aux = Mid$(picture(Terminal), pospic(Terminal) - 1, 1)
				If aux = "/" Or aux = "." Then
					Call Gdisplay(Terminal, Chr(8) + " " + Chr(8))
					pospic(Terminal) = pospic(Terminal) - 1
				End If
				pospic(Terminal) = pospic(Terminal) - 1
				teclado(Terminal) = Mid$(teclado(Terminal), 1, pospic(Terminal) - 1)
				Call Gdisplay(Terminal, Chr(8) + " " + Chr(8))
			End If
			Return False
		End If
		If (saux = Chr(13)) Then
			waitkbd(Terminal) = 0
			Return True
		End If
		aux = Mid$(picture(Terminal), pospic(Terminal), 1)

		' A Chr(3) mask collects every character except Chr(2) and Chr(3), with no echo and
		' without moving pospic, until Chr(3) arrives.
		If aux = Chr(3) Then
			If saux = Chr(3) Then
				waitkbd(Terminal) = 0
				Return True
			Else
				If saux <> Chr(2) And saux <> Chr(3) Then
					teclado(Terminal) = teclado(Terminal) + saux
				End If
			End If
		ElseIf aux = "X" Then
			teclado(Terminal) = teclado(Terminal) + saux
			pospic(Terminal) = pospic(Terminal) + 1
			Call Gecho(Terminal, saux)
		ElseIf aux = "9" Then
			' Digits, "." and "/" are accepted here; "." realigns the field instead of being
			' stored.
			If saux >= "0" And saux <= "9" Or _
				saux = "." Or saux = "/" Then
				If saux = "." Then
					Call ajusta_ponto(Terminal)
				Else
					teclado(Terminal) = teclado(Terminal) + saux
					pospic(Terminal) = pospic(Terminal) + 1
					Call Gecho(Terminal, saux)
				End If
			End If
		ElseIf aux = "A" Then
			' Only lowercase letters pass; any other key is ignored without advancing.
			If saux >= "a" And saux <= "z" Then
				teclado(Terminal) = teclado(Terminal) + saux
				pospic(Terminal) = pospic(Terminal) + 1
				Call Gecho(Terminal, saux)
			End If
		ElseIf aux = "*" Then
			' Password mask: digits are stored but echoed as "*".
			If saux >= "0" And saux <= "9" Then
				teclado(Terminal) = teclado(Terminal) + saux
				pospic(Terminal) = pospic(Terminal) + 1
				Call Gecho(Terminal, "*")
			End If
		Else
			Return False
		End If

		aux = Mid$(picture(Terminal), pospic(Terminal), 1)
		' Filling the last mask position completes the input without Enter. A literal separator
		' next in the mask is echoed and skipped automatically.
		If pospic(Terminal) = Len(picture(Terminal)) + 1 Then
			Gtrtecla = True
			waitkbd(Terminal) = 0
		ElseIf aux = "/" Then
			pospic(Terminal) = pospic(Terminal) + 1
			Call Gecho(Terminal, "/")
			Return False
		ElseIf aux = "." Then
			pospic(Terminal) = pospic(Terminal) + 1
			Call Gecho(Terminal, ".")
			Return False
		Else
			Return False
		End If
	End Function

	'Gecho
	Sub Gecho(ByVal Terminal As Integer, ByVal stecla As Char)
		Call Dll_Echo(Terminal, stecla)
	End Sub

	'Gwaitkey
	Sub Gget(ByVal Terminal As Integer, ByVal formato As String)
		' Only arms a new field when no input is pending, so states can call it again without
		' losing typed keys.
		If waitkbd(Terminal) = 0 Then
			picture(Terminal) = formato
			pospic(Terminal) = 1
			teclado(Terminal) = ""
			waitkbd(Terminal) = 1
		End If
	End Sub

	''' <summary>
	''' Queues data for Gflushprn; nothing is sent here.
	''' </summary>
	Sub pprint(ByVal Terminal As Integer, ByVal Dados As String)
		pinpos(Terminal) = pinpos(Terminal) + Len(Dados)
		pprinter(Terminal) = pprinter(Terminal) + Dados
	End Sub

	Sub sprint(ByVal Terminal As Integer, ByVal Dados As String)
		sinpos(Terminal) = sinpos(Terminal) + Len(Dados)
		sprinter(Terminal) = sprinter(Terminal) + Dados
	End Sub


	'Trata Terminais Individualmente 
	Sub TrataTerminais(ByVal Terminal As Integer)

		' Each tick first drains pending output for this terminal, then advances its state by one
		' step.
		Call Gflushprn(Terminal)
		Call Gflushcom(Terminal)
		Select Case estado(Terminal)
			Case 0
				Call Gclear(Terminal)
				Call Gdisplay(Terminal, "Senha:")
				Call Gget(Terminal, "****")
				estado(Terminal) = 1
			Case 1
				If (Gtrtecla(Terminal)) Then
					' Empty input, DEL and ESC all count as cancel and return to the password
					' prompt.
					If teclado(Terminal) = "" Or _
					teclado(Terminal) = Chr(127) Or _
					teclado(Terminal) = Chr(27) Then
						estado(Terminal) = 0
					Else
						estado(Terminal) = 2
					End If
				End If
			Case 2
				Call Gclear(Terminal)
				Call Gdisplay(Terminal, "Numero da Comanda:")
				Call Gget(Terminal, "9999")
				estado(Terminal) = 3
			Case 3
				If (Gtrtecla(Terminal)) Then
					If teclado(Terminal) = "" Or _
					teclado(Terminal) = Chr(127) Or _
					teclado(Terminal) = Chr(27) Then
						estado(Terminal) = 0
					Else
						estado(Terminal) = 4
						comanda(Terminal) = teclado(Terminal)
					End If
				End If
			Case 4
				Call Gposcur(Terminal, 1, 0)
				Call Gdisplay(Terminal, "Produto:")
				Call Gget(Terminal, "9999")
				estado(Terminal) = 5
			Case 5
				If (Gtrtecla(Terminal)) Then
					If teclado(Terminal) = "" Or _
					teclado(Terminal) = Chr(127) Or _
					teclado(Terminal) = Chr(27) Then
						estado(Terminal) = 2
					Else
						' Product "1" goes to weighing (state 8); any other product asks for a
						' typed quantity (state 6).
						If teclado(Terminal) = "1" Then
							estado(Terminal) = 8
							produto(Terminal) = teclado(Terminal)
						Else
							estado(Terminal) = 6
							produto(Terminal) = teclado(Terminal)
						End If
					End If
				End If
			Case 6
				Call Gposcur(Terminal, 1, 25)
				Call Gdisplay(Terminal, "Quantidade:")
				Call Gget(Terminal, "9999")
				estado(Terminal) = 7
			Case 7
				If (Gtrtecla(Terminal)) Then
					If teclado(Terminal) = "" Or _
					teclado(Terminal) = Chr(127) Or _
					teclado(Terminal) = Chr(27) Then
						estado(Terminal) = 4
						Call Gposcur(Terminal, 1, 0)
						' Blanks the product and quantity line before the product prompt is drawn
						' again.
						Call Gdisplay(Terminal, "                                        ")
					Else
						quantidade(Terminal) = teclado(Terminal)
						estado(Terminal) = 10
					End If
				End If
			Case 8
				Call Gclear(Terminal)
				Call Gdisplay(Terminal, "Aguardando Peso...")
				' Sends the request byte directly over serial, bypassing the sprint buffer. The
				' Chr(3) mask then collects the reply.
				Call Gbalanca(Terminal)
				Call Gget(Terminal, Chr(3))
				balanca(Terminal) = 0
				estado(Terminal) = 9
			Case 9
				balanca(Terminal) = balanca(Terminal) + 1
				If (Gtrtecla(Terminal)) Then
					If teclado(Terminal) = "" Or _
					teclado(Terminal) = Chr(127) Or _
					teclado(Terminal) = Chr(27) Then
						estado(Terminal) = 4
						' Redraws the order line that the weighing screen cleared.
						Call Gclear(Terminal)
						Call Gdisplay(Terminal, "Numero da Comanda:" + comanda(Terminal))
					Else
						quantidade(Terminal) = teclado(Terminal)
						estado(Terminal) = 10
					End If
				End If
				' After 100 polls with no complete reply, state 8 runs again, which clears the
				' screen and repeats the weight request.
				If balanca(Terminal) = 100 And estado(Terminal) = 9 Then estado(Terminal) = 8
			Case 10
				Call Gclear(Terminal)
				Call Gdisplay(Terminal, "      >>>Resumo da Comanda " + comanda(Terminal) + "<<<<")
				Call Gposcur(Terminal, 1, 0)
				Call Gdisplay(Terminal, "Produto:" + produto(Terminal))
				Call Gposcur(Terminal, 1, 24)
				Call Gdisplay(Terminal, "Quantidade:" + quantidade(Terminal))

				' Each receipt line ends with LF then CR. The receipt goes to the serial buffer,
				' not the printer buffer.
				Call sprint(Terminal, "Terminal: " & Terminal & Chr(10) & Chr(13))
				Call sprint(Terminal, "Comanda: " & comanda(Terminal) & Chr(10) & Chr(13))
				Call sprint(Terminal, "Produto: " & produto(Terminal) & Chr(10) & Chr(13))
				Call sprint(Terminal, "Quantidade: " & quantidade(Terminal) & Chr(10) & Chr(13))
				Call sprint(Terminal, "-----------------------" & Chr(10) & Chr(13))
				estado(Terminal) = 11
				' The "X" mask completes on any single key, so state 11 waits for one keypress
				' before the next order.
				Gget(Terminal, "X")
				tbDados.AppendText("Terminal:" & Terminal & vbNewLine)
				tbDados.AppendText(">>>Resumo da Comanda " & comanda(Terminal) & " <<<" & vbNewLine)
				tbDados.AppendText("Produto:" & produto(Terminal) & vbNewLine)
				tbDados.AppendText("Quantidade:" & quantidade(Terminal) & vbNewLine)
				tbDados.AppendText("-----------------------------------------------------" & vbNewLine)
			Case 11
				If (Gtrtecla(Terminal)) Then estado(Terminal) = 2
			Case 99
				If (Gtrtecla(Terminal)) Then estado(Terminal) = 0
			Case Else
				' Any state not listed restarts at the order-number prompt.
				estado(Terminal) = 2
		End Select
	End Sub

	'Gflushprn
	Sub Gflushprn(ByVal Terminal As Integer)
		Dim A As Integer
		Dim c As Char

		If pinpos(Terminal) <> poutpos(Terminal) Then
			A = 1
			' A starts at 1 and the loop stops at 30, so one call makes at most 29 send attempts.
			' A character Dll_Print refuses (returns 0) uses an attempt and is retried, not
			' skipped.
			While Not (pinpos(Terminal) = poutpos(Terminal) Or A >= 30)
				A = A + 1
				c = CChar(Mid$(pprinter(Terminal), poutpos(Terminal), 1))
				If Dll_Print(Terminal, c) <> 0 Then
					poutpos(Terminal) = poutpos(Terminal) + 1
				End If
			End While
			Exit Sub
		End If
		' The buffer is emptied and both positions return to 1 only once every queued character
		' has been sent.
		pprinter(Terminal) = ""
		poutpos(Terminal) = 1
		pinpos(Terminal) = 1
	End Sub

	'Gflushcom
	Sub Gflushcom(ByVal Terminal As Integer)
		Dim A As Integer
		Dim c As Char

		If sinpos(Terminal) <> soutpos(Terminal) Then
			A = 1
			' Serial counterpart of Gflushprn, with the same 29-attempt limit and the same reset
			' once all characters are sent.
			While Not (sinpos(Terminal) = soutpos(Terminal) Or A >= 30)
				A = A + 1
				c = CChar(Mid$(sprinter(Terminal), soutpos(Terminal), 1))
				If Dll_Serial(Terminal, c) <> 0 Then
					soutpos(Terminal) = soutpos(Terminal) + 1
				End If
			End While
			Exit Sub
		End If
		sprinter(Terminal) = ""
		soutpos(Terminal) = 1
		sinpos(Terminal) = 1
	End Sub

	'Gbalanca
	Sub Gbalanca(ByVal Terminal As Integer)
		Call Dll_Serial(Terminal, Chr(5))
	End Sub

	Private Sub btIniciar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btIniciar.Click
		If btIniciar.Text = "Iniciar" Then
			tbDados.Clear()
			' The port box is read as hexadecimal and the timeout as decimal; "378" becomes &H378,
			' which is 888. CShort throws if either value exceeds the Int16 range.
			If ConfigLpt(CShort(Val("&H" & tbPortaLPT.Text)), CShort(Val(tbTimeOut.Text))) Then
				btIniciar.Text = "Parar"
				' Terminal states are reset only after the link opens, so each start begins at the
				' password prompt.
				Call Ginicia()
				tmPrincipal.Enabled = True
				tbDados.AppendText("Comunicação com a Comutadora estabelecida." & vbNewLine)
				tbDados.AppendText("-----------------------------------------------------" & vbNewLine)
			Else
				tbDados.AppendText("Falha na comunicação com a Comutadora!" & vbNewLine)
			End If
		Else
			btIniciar.Text = "Iniciar"
			tmPrincipal.Enabled = False
			Call Dll_Close()
		End If
	End Sub

	Private Sub tmPrincipal_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmPrincipal.Tick
		Dim A As Integer
		' The timer is off during the pass over all terminals so ticks cannot pile up while a slow
		' pass runs.
		tmPrincipal.Enabled = False
		For A = 0 To QtdTerm - 1
			Call TrataTerminais(A)
		Next
		tmPrincipal.Enabled = True
	End Sub

	Private Sub frmTerminaisLPT_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		' Closes the link on form close as well, covering the case where Stop was never pressed.
		Call Dll_Close()
	End Sub

	Private Sub frmTerminaisLPT_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

	End Sub
End Class
