/*
 * Stand-in for the two INI functions of Windows' Kernel32.dll that modLerInis declares, for Mono
 * on Linux (loaded as libKernel32.so from the program's folder). It does the real work on the
 * file: [section] and key=value lines, names compared without case, '\' in a file name read as
 * '/'. Strings are the UTF-8 that Mono passes for Declare Auto.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* The file name with each backslash read as '/'. */
static void caminho_local(const char *nome, char *caminho, size_t tamanho)
{
    size_t i;
    for (i = 0; nome[i] && i < tamanho - 1; i++)
        caminho[i] = nome[i] == '\\' ? '/' : nome[i];
    caminho[i] = '\0';
}

static char *ler_arquivo(const char *nome)
{
    char caminho[4096];
    caminho_local(nome, caminho, sizeof caminho);
    FILE *f = fopen(caminho, "rb");
    char *texto = NULL;
    long tam = 0;
    if (f) {
        fseek(f, 0, SEEK_END);
        tam = ftell(f);
        fseek(f, 0, SEEK_SET);
    }
    texto = malloc(tam + 1);
    if (f) {
        tam = (long)fread(texto, 1, tam, f);
        fclose(f);
    }
    texto[tam] = '\0';
    return texto;
}

static int gravar_arquivo(const char *nome, const char *texto)
{
    char caminho[4096];
    caminho_local(nome, caminho, sizeof caminho);
    FILE *f = fopen(caminho, "wb");
    if (!f)
        return 0;
    fputs(texto, f);
    fclose(f);
    return 1;
}

/* The text between ini and fim with blanks cut off both ends, compared with nome. */
static int mesmo_nome(const char *ini, const char *fim, const char *nome)
{
    while (ini < fim && isspace((unsigned char)*ini))
        ini++;
    while (fim > ini && isspace((unsigned char)fim[-1]))
        fim--;
    return (size_t)(fim - ini) == strlen(nome) && strncasecmp(ini, nome, fim - ini) == 0;
}

/*
 * Finds the key in the section. *linha_chave points at the key's line (or NULL), *fim_secao
 * at the end of the section's last line (or NULL when there is no such section).
 */
static void procurar(const char *texto, const char *secao, const char *chave,
                     const char **linha_chave, const char **fim_secao)
{
    const char *p = texto;
    int na_secao = 0;
    *linha_chave = NULL;
    *fim_secao = NULL;
    while (*p) {
        const char *fim = strchr(p, '\n');
        const char *prox = fim ? fim + 1 : p + strlen(p);
        const char *ini = p;
        if (!fim)
            fim = prox;
        if (fim > ini && fim[-1] == '\r')
            fim--;
        while (ini < fim && isspace((unsigned char)*ini))
            ini++;
        if (ini < fim && *ini == '[') {
            const char *fecha = memchr(ini, ']', fim - ini);
            na_secao = fecha && mesmo_nome(ini + 1, fecha, secao);
        } else if (na_secao && ini < fim && *ini != ';') {
            const char *igual = memchr(ini, '=', fim - ini);
            if (igual && mesmo_nome(ini, igual, chave)) {
                *linha_chave = p;
                *fim_secao = prox;
                return;
            }
        }
        if (na_secao)
            *fim_secao = prox;
        p = prox;
    }
}

int GetPrivateProfileString(const char *secao, const char *chave, const char *padrao,
                            char *retorno, int tamanho, const char *arquivo)
{
    char *texto = ler_arquivo(arquivo);
    const char *linha, *fim_secao, *valor = padrao ? padrao : "";
    size_t n;
    procurar(texto, secao, chave, &linha, &fim_secao);
    if (linha) {
        valor = strchr(linha, '=') + 1;
        while (*valor == ' ' || *valor == '\t')
            valor++;
        n = strcspn(valor, "\r\n");
    } else {
        n = strlen(valor);
    }
    while (n > 0 && isspace((unsigned char)valor[n - 1]))
        n--;
    if (tamanho <= 0) {
        free(texto);
        return 0;
    }
    if (n > (size_t)tamanho - 1) {
        n = tamanho - 1;
        while (n > 0 && ((unsigned char)valor[n] & 0xC0) == 0x80)
            n--; /* no UTF-8 character cut in half */
    }
    memcpy(retorno, valor, n);
    retorno[n] = '\0';
    free(texto);
    return (int)n;
}

int WritePrivateProfileString(const char *secao, const char *chave, const char *valor,
                              const char *arquivo)
{
    char *texto = ler_arquivo(arquivo);
    const char *linha, *fim_secao, *corte, *resto;
    size_t tam = strlen(texto) + strlen(secao) + strlen(chave) + strlen(valor) + 16;
    char *novo = malloc(tam);
    int ok;
    procurar(texto, secao, chave, &linha, &fim_secao);
    if (linha) {
        /* the key's line is replaced */
        corte = linha;
        resto = linha + strcspn(linha, "\n");
        if (*resto)
            resto++;
    } else if (fim_secao) {
        /* the key is added at the end of its section */
        corte = resto = fim_secao;
    } else {
        corte = resto = texto + strlen(texto);
    }
    memcpy(novo, texto, corte - texto);
    novo[corte - texto] = '\0';
    if (corte > texto && corte[-1] != '\n')
        strcat(novo, "\n");
    if (!linha && !fim_secao)
        sprintf(novo + strlen(novo), "[%s]\n", secao);
    sprintf(novo + strlen(novo), "%s=%s\n", chave, valor);
    strcat(novo, resto);
    ok = gravar_arquivo(arquivo, novo);
    free(texto);
    free(novo);
    return ok;
}
