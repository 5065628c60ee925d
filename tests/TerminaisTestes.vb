<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs the program's own form against the Wtechlpt stand-in (stubs/), whose concentrator on port 378 is
' the folder lpt378 in the current directory: keys go into N.in, the display is read from N.lcd.
Public Class TerminaisTestes
	Implements IDisposable

	''' <summary>
	''' The folder is relative to the current directory, so the tests and the driver must share one
	''' working directory. Inside it, each N.in, N.lcd and N.com file is named by terminal number.
	''' </summary>
	Const Pasta As String = "lpt378"
	''' <summary>
	''' Tests that open the form through Abrir or directly keep it here so Dispose can close it.
	''' Windows started through Executar are closed by the test's own action instead.
	''' </summary>
	Dim Form As frmTerminaisLPT

	''' <summary>
	''' xUnit builds a new instance for every test, so the folder is wiped and rebuilt each time and
	''' no keys or screens carry over. Parallel runs are turned off at assembly level because all
	''' tests share this folder.
	''' </summary>
	Public Sub New()
		If Directory.Exists(Pasta) Then Directory.Delete(Pasta, True)
		Directory.CreateDirectory(Pasta)
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If Form IsNot Nothing Then Form.Close()
	End Sub

	Sub Teclar(ByVal Terminal As Integer, ByVal Texto As String)
		' Appending, not overwriting, lets keys from several calls queue in order instead of
		' replacing keys the driver has not yet read.
		File.AppendAllText(Pasta & "/" & Terminal & ".in", Texto)
	End Sub

	Function Ler(ByVal Terminal As Integer, ByVal Extensao As String) As String
		Dim Nome As String = Pasta & "/" & Terminal & "." & Extensao
		' A missing file reads as empty, so a terminal never written to looks blank instead of
		' throwing. Checks such as "nothing appeared within 300 ms" depend on this.
		If File.Exists(Nome) Then Return File.ReadAllText(Nome)
		Return ""
	End Function

	Function Tela(ByVal Terminal As Integer) As String
		Return Ler(Terminal, "lcd")
	End Function

	Function Serial(ByVal Terminal As Integer) As String
		Return Ler(Terminal, "com")
	End Function

	' Lets the form's timer poll the terminals until the condition holds or the time runs out.
	Function Esperar(ByVal Condicao As Func(Of Boolean), Optional ByVal Milissegundos As Integer = 10000) As Boolean
		' Pumping messages with DoEvents lets the form's timer run on this same thread; without it
		' the UI would never advance while the test sleeps. Timing out returns False rather than
		' failing, so tests can also assert that something does not happen.
		Dim Fim As Date = Now.AddMilliseconds(Milissegundos)
		While Now < Fim
			Application.DoEvents()
			If Condicao() Then Return True
			Threading.Thread.Sleep(5)
		End While
		' One last check after the deadline still counts a change that landed during the final
		' sleep.
		Return Condicao()
	End Function

	Shared Function Controle(ByVal F As Form, ByVal Nome As String) As Control
		' The lookup searches only the form's direct children by name. A control nested in a
		' container would come back as Nothing.
		Return F.Controls(Nome)
	End Function

	Function Abrir() As frmTerminaisLPT
		' Clicking Iniciar here starts the controller with the port and timeout the form opens
		' with.
		Form = New frmTerminaisLPT()
		Form.Show()
		CType(Controle(Form, "btIniciar"), Button).PerformClick()
		Return Form
	End Function

	' Reads a key through the driver as the program declares it.
	Shared Function LerTecla(ByVal Terminal As Byte) As Char
		' Reflection calls the program's own Dll_Get declaration, so the driver is reached exactly
		' as the form reaches it. The tests expect Chr(0) after the controller is stopped, even
		' when a key is waiting in N.in.
		Return GetType(frmTerminaisLPT).Assembly.GetType("TerminaisLPT.DeclaracaoDLL").GetMethod("Dll_Get").Invoke(Nothing, New Object() {Terminal})
	End Function

	' Runs the built program's entry point; Acao gets its window once it is shown.
	Shared Sub Executar(ByVal Acao As Action(Of Form))
		' Feito makes the action run only on the first Idle event that finds a window, since Idle
		' keeps firing while the loop is alive.
		Dim Feito As Boolean = False
		Dim Ocioso As EventHandler = Sub(s, e)
										 If Not Feito AndAlso Application.OpenForms.Count > 0 Then
											 Feito = True
											 Acao(Application.OpenForms(0))
										 End If
									 End Sub
		AddHandler Application.Idle, Ocioso
		Try
			' The call blocks until the program's message loop ends, so the action must close the
			' window, directly or through Fechar, or the test never returns.
			GetType(frmTerminaisLPT).Assembly.EntryPoint.Invoke(Nothing, Nothing)
		Finally
			' Removing the handler in Finally keeps this action from firing in a later test's
			' message loop.
			RemoveHandler Application.Idle, Ocioso
		End Try
		' This proves the action really ran, rather than the program ending before any window went
		' idle.
		Assert.True(Feito)
	End Sub

	<Fact>
	Public Sub OProgramaAbreAJanela()
		Executar(Sub(F)
					 Assert.IsType(Of frmTerminaisLPT)(F)
					 Assert.Equal("TerminaisLPT VB.NET - v1.0", F.Text)
					 Assert.Equal("378", Controle(F, "tbPortaLPT").Text)
					 Assert.Equal("500", Controle(F, "tbTimeOut").Text)
					 Assert.Equal("Iniciar", Controle(F, "btIniciar").Text)
					 Assert.Equal("Fechar", Controle(F, "btFechar").Text)
					 Assert.NotNull(Controle(F, "tbDados"))
					 F.Close()
				 End Sub)
	End Sub

	<Fact>
	Public Sub IniciarAbreAComutadoraSoNaPortaQueResponde()
		Form = New frmTerminaisLPT()
		Form.Show()
		Dim Iniciar As Button = Controle(Form, "btIniciar")
		' This port has no folder behind it, so opening fails, the caption stays "Iniciar" and no
		' screen is drawn. Only after that does port 378 open and prompt on terminals 0 and 31.
		Controle(Form, "tbPortaLPT").Text = "3BC"
		Iniciar.PerformClick()
		Assert.Contains("Falha na comunicação com a Comutadora!", Controle(Form, "tbDados").Text)
		Assert.Equal("Iniciar", Iniciar.Text)
		Assert.False(Esperar(Function() Tela(0) <> "", 300))

		Controle(Form, "tbPortaLPT").Text = "378"
		Iniciar.PerformClick()
		Assert.Contains("Comunicação com a Comutadora estabelecida.", Controle(Form, "tbDados").Text)
		Assert.Equal("Parar", Iniciar.Text)
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:") And Tela(31).StartsWith("Senha:")))
	End Sub

	<Fact>
	Public Sub PararFechaOControladorEIniciarAbreDeNovo()
		Dim Iniciar As Button = Controle(Abrir(), "btIniciar")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:")))
		Teclar(0, "12")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:** ")))
		Iniciar.PerformClick()
		Assert.Equal("Iniciar", Iniciar.Text)
		' Deleting 0.lcd means any redraw would recreate it. Its absence after a keypress shows
		' the stopped controller no longer polls.
		File.Delete(Pasta & "/0.lcd")
		Teclar(0, "1")
		Assert.False(Esperar(Function() File.Exists(Pasta & "/0.lcd"), 300))
		Assert.Equal(Chr(0), LerTecla(0))

		Iniciar.PerformClick()
		Assert.Equal("Parar", Iniciar.Text)
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:")))
		' The password starts over: two more digits don't complete it.
		Teclar(0, "34")
		Assert.False(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:"), 300))
		Teclar(0, "56")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:")))
	End Sub

	<Fact>
	Public Sub FecharTerminaOProgramaEFechaOControlador()
		' Fechar both ends the entry point's loop, which lets Executar return, and closes the
		' driver; the key typed afterwards is not read.
		Executar(Sub(F)
					 CType(Controle(F, "btIniciar"), Button).PerformClick()
					 Assert.Equal("Parar", Controle(F, "btIniciar").Text)
					 CType(Controle(F, "btFechar"), Button).PerformClick()
				 End Sub)
		Assert.Equal(0, Application.OpenForms.Count)
		Teclar(0, "1")
		Assert.Equal(Chr(0), LerTecla(0))
	End Sub

	<Fact>
	Public Sub UmaComandaCompleta()
		Abrir()
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:")))
		Teclar(0, "12")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:** ")))
		Teclar(0, "34")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:")))
		' Each field ends with vbCr. The screen, the log box and the serial output each format the
		' summary differently, and serial lines end in Chr(10) & Chr(13).
		Teclar(0, "12" & vbCr & "25" & vbCr & "3" & vbCr)
		Assert.True(Esperar(Function() Tela(0).Contains(">>>Resumo da Comanda 12<<<<")))
		Assert.Contains("Produto:25              Quantidade:3", Tela(0))
		Assert.Contains("Terminal:0" & vbNewLine & ">>>Resumo da Comanda 12 <<<" & vbNewLine & "Produto:25" & vbNewLine & "Quantidade:3" & vbNewLine, Controle(Form, "tbDados").Text)
		Dim Fim As String = Chr(10) & Chr(13)
		Assert.True(Esperar(Function() Serial(0) = "Terminal: 0" & Fim & "Comanda: 12" & Fim & "Produto: 25" & Fim & "Quantidade: 3" & Fim & "-----------------------" & Fim))

		' Any key pressed on the summary returns to a fresh comanda prompt.
		Teclar(0, "x")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:")))
	End Sub

	<Fact>
	Public Sub OProduto1EPesadoNaBalanca()
		Abrir()
		' Password 1234, comanda 7 and product 1 are typed in one go. Product 1 asks the scale by
		' sending Chr(5) on the serial port instead of prompting for a quantity.
		Teclar(0, "1234" & "7" & vbCr & "1" & vbCr)
		Assert.True(Esperar(Function() Tela(0).StartsWith("Aguardando Peso...") And Serial(0) = Chr(5)))
		' Esc while waiting for the weight goes back to the product.
		Teclar(0, Chr(27))
		' Each display line is 40 characters plus vbLf: "Numero da Comanda:7" is 19 characters,
		' padded with 21 spaces.
		Assert.True(Esperar(Function() Tela(0) = "Numero da Comanda:7" & Space(21) & vbLf & "Produto:" & Space(32) & vbLf))
		Teclar(0, "1" & vbCr)
		Assert.True(Esperar(Function() Tela(0).StartsWith("Aguardando Peso...") And Serial(0) = Chr(5) & Chr(5)))
		' A third Chr(5) arrives with no key typed, so the request repeats while waiting. The
		' reply framed by Chr(2) and Chr(3) then becomes the quantity.
		Assert.True(Esperar(Function() Serial(0) = Chr(5) & Chr(5) & Chr(5)))
		Teclar(0, Chr(2) & "1.250" & Chr(3))
		Assert.True(Esperar(Function() Tela(0).Contains("Produto:1               Quantidade:1.250")))
	End Sub

	<Fact>
	Public Sub CorrigirEVoltar()
		' A blank 40-column display line.
		Dim LinhaVazia As String = Space(40) & vbLf
		Abrir()
		Teclar(0, "1234" & "12" & vbCr & "25" & vbCr & "3")
		Assert.True(Esperar(Function() Tela(0).Contains("Produto:25               Quantidade:3")))
		' Backspace clears the quantity digit and leaves four spaces. Enter on an empty quantity
		' goes back to an empty product field.
		Teclar(0, Chr(8))
		Assert.True(Esperar(Function() Tela(0).EndsWith("Produto:25               Quantidade:    " & vbLf)))
		Teclar(0, vbCr)
		Assert.True(Esperar(Function() Tela(0).EndsWith(vbLf & "Produto:" & Space(32) & vbLf)))
		Teclar(0, "5")
		Assert.True(Esperar(Function() Tela(0).Contains(vbLf & "Produto:5 ")))
		' The first Esc clears a typed product, and the second returns to an empty comanda.
		' Chr(127) on an empty comanda falls back to the password.
		Teclar(0, Chr(27))
		Assert.True(Esperar(Function() Tela(0).EndsWith(vbLf & "Produto:" & Space(32) & vbLf)))
		Teclar(0, Chr(27))
		Assert.True(Esperar(Function() Tela(0) = "Numero da Comanda:" & Space(22) & vbLf & LinhaVazia))
		Teclar(0, "5")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:5 ")))
		Teclar(0, Chr(127))
		Assert.True(Esperar(Function() Tela(0) = "Numero da Comanda:" & Space(22) & vbLf & LinhaVazia))
		Teclar(0, Chr(127))
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:")))
		Teclar(0, "12")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Senha:** ")))
		Teclar(0, Chr(27))
		Assert.True(Esperar(Function() Tela(0) = "Senha:" & Space(34) & vbLf & LinhaVazia))
		Teclar(0, "1234")
		Assert.True(Esperar(Function() Tela(0).StartsWith("Numero da Comanda:")))
	End Sub

	<Fact>
	Public Sub CadaTerminalGuardaSuaComanda()
		Abrir()
		Teclar(0, "12")
		' Terminal 0 stops after two password digits while terminal 1 goes further. Terminal 0
		' then finishes with "34", showing each terminal's half-typed state survives the other's
		' keys.
		Teclar(1, "1234" & "77" & vbCr)
		Assert.True(Esperar(Function() Tela(1).Contains(vbLf & "Produto:")))
		Assert.StartsWith("Senha:** ", Tela(0))
		Teclar(0, "34" & "88" & vbCr & "5" & vbCr & "6" & vbCr)
		Teclar(1, "9" & vbCr & "2" & vbCr)
		Assert.True(Esperar(Function() Tela(0).Contains("Comanda 88") And Tela(1).Contains("Comanda 77")))
		Assert.Contains("Produto:5               Quantidade:6", Tela(0))
		Assert.Contains("Produto:9               Quantidade:2", Tela(1))
	End Sub

	' Echoed separators: "/" comes by itself and Backspace takes it with the digit before it; "." typed
	' in a picture with a point right-aligns the integer part.
	<Fact>
	Public Sub Gtrtecla_SeparadoresEcoados()
		Abrir()
		' Each Gtrtecla call handles one key and returns True only when the field completes. Here
		' the keys are 1, 2 and Backspace, then 2, 3 and 4, which gives "12/34".
		Form.Gget(5, "99/99")
		Teclar(5, "12" & Chr(8))
		For I As Integer = 1 To 3 : Assert.False(Form.Gtrtecla(5)) : Next
		Assert.StartsWith("1  ", Tela(5))
		Teclar(5, "234")
		For I As Integer = 1 To 2 : Assert.False(Form.Gtrtecla(5)) : Next
		Assert.True(Form.Gtrtecla(5))
		Assert.StartsWith("12/34 ", Tela(5))

		Form.Gclear(5)
		' The five keys fill "999.99". The integer part 12 is right-aligned into three positions,
		' giving " 12.34".
		Form.Gget(5, "999.99")
		Teclar(5, "12." & "34")
		For I As Integer = 1 To 4 : Assert.False(Form.Gtrtecla(5)) : Next
		Assert.True(Form.Gtrtecla(5))
		Assert.StartsWith(" 12.34 ", Tela(5))
	End Sub

	' A key the picture refuses is dropped; the field completes when its last position is filled.
	<Fact>
	Public Sub Gtrtecla_TeclaRecusadaECampoCompleto()
		Abrir()
		Form.Gget(5, "A9")
		' At the A position, 5 is dropped and b is kept. At the 9 position, x is dropped and 7
		' fills the field, so only the fourth call returns True.
		Teclar(5, "5b" & "x7")
		For I As Integer = 1 To 3 : Assert.False(Form.Gtrtecla(5)) : Next
		Assert.True(Form.Gtrtecla(5))
		Assert.StartsWith("b7 ", Tela(5))
	End Sub

	' The serial buffer goes out at most 29 characters a pass; a character the driver did not take is
	' sent again on the next pass.
	<Fact>
	Public Sub Gflushcom_29CaracteresPorPassagem()
		Abrir()
		Dim Texto As String = New String("a"c, 30) & New String("b"c, 30)
		' This first pass sends out whatever was already queued, so the buffer holds just the 60
		' characters.
		Form.Gflushcom(5)
		Form.sprint(5, Texto)
		' A directory named 5.com keeps the driver from taking this pass's output. Once it is
		' removed, 60 characters go out as 29, then 29, then the last 2.
		Directory.CreateDirectory(Pasta & "/5.com")
		Form.Gflushcom(5)
		Directory.Delete(Pasta & "/5.com")
		Form.Gflushcom(5)
		Assert.Equal(Texto.Substring(0, 29), Serial(5))
		Form.Gflushcom(5)
		Assert.Equal(Texto.Substring(0, 58), Serial(5))
		Form.Gflushcom(5)
		Form.Gflushcom(5)
		Assert.Equal(Texto, Serial(5))
	End Sub
End Class
