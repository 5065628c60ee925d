/* Stand-in for Wtechlpt.dll, the driver of the Wtech terminal concentrator (the "Comutadora") on the
   LPT port, which can't be had here. No hardware: the concentrator on port P is the folder "lpt" + P in
   lower-case hex (888 -> lpt378) in the current directory, and terminal N (0 to 31) is a set of files in it:
   N.in   its keyboard (and what its scale sends back), read one byte a call; append to it to type.
          Bytes already in it when the concentrator is opened count as read.
   N.lcd  its two-line display of 40 columns, written again after each change.
   N.prn  its parallel printer; N.com its serial port (a serial printer or the scale).
   Built with: gcc -shared -fPIC -o stubs/libWtechlpt.so stubs/Wtechlpt.c */
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>

#define TERMINAIS 32
#define COLUNAS 40

static char pasta[16];                         /* "" while the concentrator is closed */
static long lidos[TERMINAIS];                  /* bytes of N.in already read */
static char tela[TERMINAIS][2][COLUNAS];
static int linha[TERMINAIS], coluna[TERMINAIS];

static int caminho(unsigned char t, const char *ext, char *nome, size_t tam)
{
	if (!pasta[0] || t >= TERMINAIS) return 0;
	snprintf(nome, tam, "%s/%u.%s", pasta, t, ext);
	return 1;
}

static void grava_tela(unsigned char t)
{
	char nome[32];
	FILE *f;
	if (!caminho(t, "lcd", nome, sizeof nome) || !(f = fopen(nome, "w"))) return;
	for (int l = 0; l < 2; l++) {
		fwrite(tela[t][l], 1, COLUNAS, f);
		fputc('\n', f);
	}
	fclose(f);
}

static void escreve(unsigned char t, unsigned char c)
{
	if (c == 8) {
		if (coluna[t] > 0) coluna[t]--;
	} else if (c >= 32 && coluna[t] < COLUNAS) {
		tela[t][linha[t]][coluna[t]++] = c;
	}
}

static unsigned char anexa(unsigned char t, const char *ext, unsigned char c)
{
	char nome[32];
	FILE *f;
	int ok;
	if (!caminho(t, ext, nome, sizeof nome) || !(f = fopen(nome, "a"))) return 0;
	ok = fputc(c, f) != EOF;
	return (fclose(f) == 0 && ok) ? 1 : 0;
}

int ConfigLpt(short Porta, short TimeOut)
{
	char nome[16], arquivo[32];
	struct stat st;
	(void)TimeOut;
	snprintf(nome, sizeof nome, "lpt%x", (unsigned short)Porta);
	if (stat(nome, &st) != 0 || !S_ISDIR(st.st_mode)) return 0;
	strcpy(pasta, nome);
	memset(tela, ' ', sizeof tela);
	for (int t = 0; t < TERMINAIS; t++) {
		linha[t] = coluna[t] = 0;
		caminho(t, "in", arquivo, sizeof arquivo);
		lidos[t] = stat(arquivo, &st) == 0 ? st.st_size : 0;
	}
	return 1;
}

void Dll_Close(void)
{
	pasta[0] = 0;
}

unsigned char Dll_Get(unsigned char Terminal)
{
	char nome[32];
	FILE *f;
	int c = EOF;
	if (!caminho(Terminal, "in", nome, sizeof nome) || !(f = fopen(nome, "rb"))) return 0;
	if (fseek(f, lidos[Terminal], SEEK_SET) == 0) c = fgetc(f);
	fclose(f);
	if (c == EOF) return 0;
	lidos[Terminal]++;
	return (unsigned char)c;
}

void Dll_Clear(unsigned char Terminal)
{
	if (!pasta[0] || Terminal >= TERMINAIS) return;
	memset(tela[Terminal], ' ', sizeof tela[Terminal]);
	linha[Terminal] = coluna[Terminal] = 0;
	grava_tela(Terminal);
}

void Dll_PosCur(unsigned char Terminal, unsigned char Lin, unsigned char Col)
{
	if (!pasta[0] || Terminal >= TERMINAIS) return;
	linha[Terminal] = Lin > 1 ? 1 : Lin;
	coluna[Terminal] = Col > COLUNAS ? COLUNAS : Col;
}

void Dll_Display(short Terminal, const char *Dado)
{
	if (!pasta[0] || Terminal < 0 || Terminal >= TERMINAIS) return;
	while (*Dado) escreve(Terminal, (unsigned char)*Dado++);
	grava_tela(Terminal);
}

void Dll_Echo(unsigned char Terminal, unsigned char Dado)
{
	if (!pasta[0] || Terminal >= TERMINAIS) return;
	escreve(Terminal, Dado);
	grava_tela(Terminal);
}

unsigned char Dll_Print(unsigned char Terminal, unsigned char Dado)
{
	return anexa(Terminal, "prn", Dado);
}

unsigned char Dll_Serial(unsigned char Terminal, unsigned char Dado)
{
	return anexa(Terminal, "com", Dado);
}
