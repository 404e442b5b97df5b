/* Stand-in for the dms_nfse library, a Windows DLL that can't be had here.
 *
 * It exports the calls that Form1 makes, with the parameter order of its Declares, and does their
 * work: it builds the batch as XML, writes it into the XML directory, posts each request to the
 * endpoint given to setURL (its host and port taken from the setting DMS_NFSE_SERVIDOR, default
 * 127.0.0.1:8080) and keeps the answer for the calls that read it by position.
 *
 * What crosses from Mono: a ByVal String is UTF-8 text; a ByRef String is a BSTR (UTF-16, its
 * length in bytes in the 4 bytes before it, malloc'd), replaced by a new one to hand a value back;
 * a String return is malloc'd UTF-8 text. The service answers a line a record, the record's kind
 * first, its fields separated by tabs.
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <curl/curl.h>
#include <iconv.h>
#include <locale.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef uint16_t *BSTR;

enum { OK, SEM_REMESSA, SEM_RPS, DIRETORIO_INVALIDO, FORA_DA_LISTA,
       XML_NAO_GRAVADO, SEM_RESPOSTA, RECUSADO, RESPOSTA_INVALIDA, CODIGOS };

static const char *textos[CODIGOS] = {
    "Sucesso",
    "Nenhuma remessa aberta: chame CriarRemessa antes",
    "A remessa ainda não tem RPS para receber o item ou a dedução",
    "O diretório dos arquivos XML não existe ou não permite gravação",
    "Posição fora da lista",
    "Não foi possível gravar o arquivo XML da remessa",
    "O serviço não respondeu",
    "O serviço recusou o pedido",
    "Resposta inválida do serviço",
};

typedef struct {
    char *tipo;
    char *campo[64];
    int n;
} registro;

static char servidor[1024];   /* the endpoint, with the setting's host and port */
static char diretorio[1024];  /* the XML directory with a closing '/', empty when none is set */
static char *remessa;         /* the batch since CriarRemessa, NULL when none is open */
static size_t tamanho;
static FILE *lote;            /* writes into remessa */
static int rps_aberto;        /* the last receipt's element is still open for items */
static char motivo[1100];     /* why the last request failed */
static char *resposta;        /* the last answer, split in place into lista */
static registro *lista;
static int nlista;

static locale_t c_locale(void)
{
    static locale_t c;
    if (!c)
        c = newlocale(LC_ALL_MASK, "C", (locale_t)0);
    return c;
}

/* n bytes of texto from one encoding to another: malloc'd, with 4 free bytes before the result */
static char *converter(const char *para, const char *de, const char *texto, size_t n, size_t *saida_n)
{
    char *m = calloc(4 + 4 * n + 4, 1), *saida = m + 4, *entrada = (char *)texto;
    size_t livre = 4 * n;
    iconv_t cd = iconv_open(para, de);
    iconv(cd, &entrada, &n, &saida, &livre);
    iconv_close(cd);
    *saida_n = saida - (m + 4);
    return m;
}

static void bstr(BSTR *destino, const char *valor)
{
    size_t n;
    char *m = converter("UTF-16LE", "UTF-8", valor, strlen(valor), &n);
    *(uint32_t *)m = n;
    if (*destino)
        free((char *)*destino - 4);
    *destino = (BSTR)(m + 4);
}

static void texto(FILE *f, const char *nome, const char *valor)
{
    fprintf(f, "<%s>", nome);
    for (; valor && *valor; valor++)
        switch (*valor) {
        case '&': fputs("&amp;", f); break;
        case '<': fputs("&lt;", f); break;
        case '>': fputs("&gt;", f); break;
        default: fputc(*valor, f);
        }
    fprintf(f, "</%s>", nome);
}

static void numero(FILE *f, const char *nome, double valor)
{
    locale_t antes = uselocale(c_locale());
    fprintf(f, "<%s>%.15g</%s>", nome, valor, nome);
    uselocale(antes);
}

/* each writes the parameter of that name as an element named after it */
#define S(x) texto(f, #x, x);
#define I(x) fprintf(f, "<%s>%d</%s>", #x, x, #x);
#define D(x) numero(f, #x, x);

static size_t juntar(char *dados, size_t t, size_t n, void *f)
{
    return fwrite(dados, t, n, f);
}

/* Posts xml to the endpoint and keeps its answer, whose first record must be of kind esperado. */
static int postar(const char *xml, const char *esperado)
{
    char *corpo = NULL, *linha, *resto;
    size_t t = 0;
    long http = 0;
    FILE *f = open_memstream(&corpo, &t);
    CURL *c = curl_easy_init();
    struct curl_slist *cabecalho = curl_slist_append(NULL, "Content-Type: text/xml; charset=utf-8");
    curl_easy_setopt(c, CURLOPT_URL, servidor);
    curl_easy_setopt(c, CURLOPT_HTTPHEADER, cabecalho);
    curl_easy_setopt(c, CURLOPT_POSTFIELDS, xml);
    curl_easy_setopt(c, CURLOPT_WRITEFUNCTION, juntar);
    curl_easy_setopt(c, CURLOPT_WRITEDATA, f);
    curl_easy_setopt(c, CURLOPT_TIMEOUT, 60L);
    CURLcode r = curl_easy_perform(c);
    curl_easy_getinfo(c, CURLINFO_RESPONSE_CODE, &http);
    curl_easy_cleanup(c);
    curl_slist_free_all(cabecalho);
    fclose(f);

    free(resposta);
    resposta = corpo;
    nlista = 0;
    if (r != CURLE_OK) {
        snprintf(motivo, sizeof motivo, "%s: %s", servidor, curl_easy_strerror(r));
        return SEM_RESPOSTA;
    }
    for (linha = strtok_r(resposta, "\n", &resto); linha; linha = strtok_r(NULL, "\n", &resto)) {
        lista = realloc(lista, (nlista + 1) * sizeof *lista);
        registro *g = &lista[nlista++];
        g->tipo = strsep(&linha, "\t");
        for (g->n = 0; linha && g->n < 64; g->n++)
            g->campo[g->n] = strsep(&linha, "\t");
    }
    if (nlista && !strcmp(lista[0].tipo, "RECUSA") && lista[0].n) {
        snprintf(motivo, sizeof motivo, "%s", lista[0].campo[0]);
        nlista = 0;
        return RECUSADO;
    }
    if (http != 200 || !nlista || strcmp(lista[0].tipo, esperado)) {
        snprintf(motivo, sizeof motivo, "HTTP %ld de %s", http, servidor);
        nlista = 0;
        return RESPOSTA_INVALIDA;
    }
    return OK;
}

/* Ends the request document that f writes into *xml, posts it and frees it. */
static int enviar(FILE *f, char **xml, const char *raiz, const char *esperado)
{
    fprintf(f, "</%s>\n", raiz);
    fclose(f);
    int r = postar(*xml, esperado);
    free(*xml);
    return r;
}

/* Starts a request document with its root element raiz, written into *xml. */
static FILE *abrir(char **xml, size_t *t, const char *raiz)
{
    FILE *f = open_memstream(xml, t);
    fprintf(f, "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n<%s>", raiz);
    return f;
}

#define PEDIDO(raiz) char *xml; size_t t; FILE *f = abrir(&xml, &t, raiz);

/* The index of the record of kind tipo at zero-based position pos, counted from the record at
 * inicio up to the next one of kind fim (NULL: to the end); -1 when there is none. */
static int procurar(const char *tipo, int pos, int inicio, const char *fim)
{
    for (int i = inicio; i < nlista; i++) {
        if (fim && i > inicio && !strcmp(lista[i].tipo, fim))
            break;
        if (!strcmp(lista[i].tipo, tipo) && pos-- == 0)
            return i;
    }
    return -1;
}

static int contar(const char *tipo, int inicio, const char *fim)
{
    int n = 0;
    while (procurar(tipo, n, inicio, fim) >= 0)
        n++;
    return n;
}

/* Fills the outputs from the fields of record i in order: tipos has a letter a field, i for
 * int *, d for double *, s for BSTR *; a NULL output skips its field. */
static int preencher(int i, const char *tipos, ...)
{
    va_list a;
    if (i < 0)
        return FORA_DA_LISTA;
    va_start(a, tipos);
    for (int k = 0; tipos[k]; k++) {
        void *p = va_arg(a, void *);
        const char *v = k < lista[i].n ? lista[i].campo[k] : "";
        if (!p)
            continue;
        if (tipos[k] == 'i')
            *(int *)p = atoi(v);
        else if (tipos[k] == 'd')
            *(double *)p = strtod_l(v, NULL, c_locale());
        else
            bstr(p, v);
    }
    va_end(a);
    return OK;
}

void setURL(const char *varsRPS_HTTPSURL, const char *varsRPS_HTTPSWSDL)
{
    const char *setting = getenv("DMS_NFSE_SERVIDOR");
    const char *host = strstr(varsRPS_HTTPSURL, "://");
    const char *caminho = host ? strchr(host + 3, '/') : NULL;
    snprintf(servidor, sizeof servidor, "%.*s://%s%s", host ? (int)(host - varsRPS_HTTPSURL) : 4,
             host ? varsRPS_HTTPSURL : "http", setting ? setting : "127.0.0.1:8080", caminho ? caminho : "/");
}

int setGravaArquivoXML(const char *Caminho)
{
    struct stat st;
    if (isalpha((unsigned char)Caminho[0]) && Caminho[1] == ':')
        Caminho += 2;
    snprintf(diretorio, sizeof diretorio - 1, "%s", Caminho);
    for (char *p = diretorio; *p; p++)
        if (*p == '\\')
            *p = '/';
    if (!*diretorio || diretorio[strlen(diretorio) - 1] != '/')
        strcat(diretorio, "/");
    if (stat(diretorio, &st) || !S_ISDIR(st.st_mode) || access(diretorio, W_OK)) {
        *diretorio = 0;
        return DIRETORIO_INVALIDO;
    }
    return OK;
}

int CriarRemessa(int CodCidade, const char *CPFCNPJRemetente, const char *RazaoSocialRemetente)
{
    if (lote) {
        fclose(lote);
        free(remessa);
    }
    FILE *f = lote = abrir(&remessa, &tamanho, "EnviarDeclaracao");
    rps_aberto = 0;
    I(CodCidade) S(CPFCNPJRemetente) S(RazaoSocialRemetente)
    return OK;
}

int RPSRemessa(const char *InscricaoMunicipalPrestador, const char *RazaoSocialPrestador,
               const char *TipoRPS, const char *SerieRPS, int NumeroRPS, const char *DataEmissaoRPS,
               const char *SituacaoRPS, const char *SerieRPSSubstituido, int NumeroRPSSubstituido,
               int NumeroNFSeSubstituida, const char *DataEmissaoNFSeSubstituida,
               const char *SeriePrestacao, const char *InscricaoMunicipalTomador,
               const char *CPFCNPJTomador, const char *RazaoSocialTomador,
               const char *TipoLogradouroTomador, const char *LogradouroTomador,
               const char *NumeroEnderecoTomador, const char *TipoBairroTomador,
               const char *BairroTomador, int CidadeTomador, const char *CidadeTomadorDescricao,
               const char *CEPTomador, const char *EmailTomador, const char *CodigoAtividade,
               double AliquotaAtividade, const char *TipoRecolhimento, int MunicipioPrestacao,
               const char *MunicipioPrestacaoDescricao, const char *Operacao,
               const char *Tributacao, double ValorPIS, double ValorCOFINS, double ValorINSS,
               double ValorIR, double ValorCSLL, double AliquotaPIS, double AliquotaCOFINS,
               double AliquotaINSS, double AliquotaIR, double AliquotaCSLL,
               const char *DescricaoRPS, const char *DDDPrestador, const char *TelefonePrestador,
               const char *DDDTomador, const char *TelefoneTomador, const char *MotCancelamento)
{
    FILE *f = lote;
    if (!f)
        return SEM_REMESSA;
    fputs(rps_aberto ? "</RPS><RPS>" : "<RPS>", f);
    rps_aberto = 1;
    S(InscricaoMunicipalPrestador) S(RazaoSocialPrestador) S(TipoRPS) S(SerieRPS) I(NumeroRPS)
    S(DataEmissaoRPS) S(SituacaoRPS) S(SerieRPSSubstituido) I(NumeroRPSSubstituido)
    I(NumeroNFSeSubstituida) S(DataEmissaoNFSeSubstituida) S(SeriePrestacao)
    S(InscricaoMunicipalTomador) S(CPFCNPJTomador) S(RazaoSocialTomador) S(TipoLogradouroTomador)
    S(LogradouroTomador) S(NumeroEnderecoTomador) S(TipoBairroTomador) S(BairroTomador)
    I(CidadeTomador) S(CidadeTomadorDescricao) S(CEPTomador) S(EmailTomador) S(CodigoAtividade)
    D(AliquotaAtividade) S(TipoRecolhimento) I(MunicipioPrestacao) S(MunicipioPrestacaoDescricao)
    S(Operacao) S(Tributacao) D(ValorPIS) D(ValorCOFINS) D(ValorINSS) D(ValorIR) D(ValorCSLL)
    D(AliquotaPIS) D(AliquotaCOFINS) D(AliquotaINSS) D(AliquotaIR) D(AliquotaCSLL)
    S(DescricaoRPS) S(DDDPrestador) S(TelefonePrestador) S(DDDTomador) S(TelefoneTomador)
    S(MotCancelamento)
    return OK;
}

/* Items and deductions belong to the last receipt of the open batch. */
static int sem_rps(void)
{
    return !lote ? SEM_REMESSA : !rps_aberto ? SEM_RPS : OK;
}

int RPSItem(const char *DiscriminacaoServico, double Quantidade, double ValorUnitario, double ValorTotal)
{
    FILE *f = lote;
    int r = sem_rps();
    if (r != OK)
        return r;
    fputs("<Item>", f);
    S(DiscriminacaoServico) D(Quantidade) D(ValorUnitario) D(ValorTotal)
    fputs("</Item>", f);
    return OK;
}

int RPSDeducao(const char *DeducaoPor, const char *TipoDeducao, const char *CPFCNPJReferencia,
               int NumeroNFReferencia, double ValorTotalReferencia, double PercentualDeduzir,
               double ValorDeduzir)
{
    FILE *f = lote;
    int r = sem_rps();
    if (r != OK)
        return r;
    fputs("<Deducao>", f);
    S(DeducaoPor) S(TipoDeducao) S(CPFCNPJReferencia) I(NumeroNFReferencia)
    D(ValorTotalReferencia) D(PercentualDeduzir) D(ValorDeduzir)
    fputs("</Deducao>", f);
    return OK;
}

/* Writes the batch into the XML directory, when one is set. */
static int gravar(const char *xml)
{
    char nome[1200];
    time_t agora = time(NULL);
    if (!*diretorio)
        return OK;
    snprintf(nome, sizeof nome, "%s", diretorio);
    strftime(nome + strlen(nome), 40, "Remessa-%Y%m%d-%H%M%S.xml", localtime(&agora));
    FILE *arquivo = fopen(nome, "w");
    if (!arquivo || fputs(xml, arquivo) < 0 || fclose(arquivo)) {
        snprintf(motivo, sizeof motivo, "%s", nome);
        return XML_NAO_GRAVADO;
    }
    return OK;
}

int EnviarDeclaracao(const char *DocAssinatura, BSTR *Assincrono, BSTR *Sucesso, int *NumeroLote,
                     int *QtdNotasProcessadas, double *ValorTotalServicos,
                     double *ValorTotalDeducoes, int *Erros, int *Alertas)
{
    FILE *f = lote;
    size_t n;
    if (!f)
        return SEM_REMESSA;
    char *a = *Assincrono ? converter("UTF-8", "UTF-16LE", (char *)*Assincrono,
                                      ((uint32_t *)*Assincrono)[-1], &n) : calloc(5, 1);
    if (rps_aberto)
        fputs("</RPS>", f);
    S(DocAssinatura) texto(f, "Assincrono", a + 4);
    free(a);
    lote = NULL;
    fputs("</EnviarDeclaracao>\n", f);
    fclose(f);
    int r = gravar(remessa);
    if (r == OK)
        r = postar(remessa, "LOTE");
    free(remessa);
    remessa = NULL;
    if (r != OK)
        return r;
    *Erros = contar("ERRO", 0, NULL);
    *Alertas = contar("ALERTA", 0, NULL);
    return preencher(0, "siidd", Sucesso, NumeroLote, QtdNotasProcessadas, ValorTotalServicos,
                     ValorTotalDeducoes);
}

int ErrosRetorno(int ErroItem, int *CodErro, BSTR *Descricao, BSTR *InscricaoPrestador,
                 BSTR *SerieRPS, int *NumeroRPS, BSTR *DataEmissaoRPS, BSTR *RazaoSocialPrestador)
{
    return preencher(procurar("ERRO", ErroItem, 0, NULL), "isssiss", CodErro, Descricao,
                     InscricaoPrestador, SerieRPS, NumeroRPS, DataEmissaoRPS, RazaoSocialPrestador);
}

int AlertasRetorno(int ErroItem, int *Codigo, BSTR *Descricao, BSTR *InscricaoPrestador,
                   BSTR *SerieRPS, int *NumeroRPS, BSTR *DataEmissaoRPS, BSTR *RazaoSocialPrestador)
{
    return preencher(procurar("ALERTA", ErroItem, 0, NULL), "isssiss", Codigo, Descricao,
                     InscricaoPrestador, SerieRPS, NumeroRPS, DataEmissaoRPS, RazaoSocialPrestador);
}

int NfseRetorno(int RetornoItem, BSTR *InscricaoPrestador, int *NumeroNFe, BSTR *CodigoVerificacao,
                BSTR *RazaoSocialPrestador, BSTR *SerieRPS, int *NumeroRPS, BSTR *DataEmissaoRPS)
{
    return preencher(procurar("NFSE", RetornoItem, 0, NULL), "sississ", InscricaoPrestador,
                     NumeroNFe, CodigoVerificacao, SerieRPS, NumeroRPS, DataEmissaoRPS,
                     RazaoSocialPrestador);
}

int ConsultarLote(int CodCidade, const char *CPFCNPJRemetente, int NumeroLote, BSTR *Sucesso,
                  BSTR *DataEnvioLote, int *QtdNotasProcessadas, BSTR *TempoProcessamento,
                  double *ValorTotalServicos, double *ValorTotalDeducoes, int *Alertas, int *Erros)
{
    PEDIDO("ConsultarLote")
    I(CodCidade) S(CPFCNPJRemetente) I(NumeroLote)
    int r = enviar(f, &xml, "ConsultarLote", "LOTE");
    if (r != OK)
        return r;
    *Alertas = contar("ALERTA", 0, NULL);
    *Erros = contar("ERRO", 0, NULL);
    return preencher(0, "siiddss", Sucesso, NULL, QtdNotasProcessadas, ValorTotalServicos,
                     ValorTotalDeducoes, DataEnvioLote, TempoProcessamento);
}

int ConsultarNFSeLote(int NrItem, BSTR *InscricaoPrestador, int *NumeroNFe, BSTR *CodigoVerificacao,
                      BSTR *SerieRPS, int *NumeroRPS, BSTR *DataEmissaoRPS,
                      BSTR *RazaoSocialPrestador, BSTR *TipoRecolhimento, double *ValorDeduzir,
                      double *ValorTotal, double *Aliquota)
{
    return preencher(procurar("NFSE", NrItem, 0, NULL), "sississsddd", InscricaoPrestador,
                     NumeroNFe, CodigoVerificacao, SerieRPS, NumeroRPS, DataEmissaoRPS,
                     RazaoSocialPrestador, TipoRecolhimento, ValorDeduzir, ValorTotal, Aliquota);
}

int ConsultarNotas(int CodCidade, const char *CPFCNPJRemetente,
                   const char *InscricaoMunicipalPrestador, const char *DataInicio,
                   const char *DataTermino, int *QtdNotas)
{
    PEDIDO("ConsultarNotas")
    I(CodCidade) S(CPFCNPJRemetente) S(InscricaoMunicipalPrestador) S(DataInicio) S(DataTermino)
    int r = enviar(f, &xml, "ConsultarNotas", "NOTAS");
    if (r == OK)
        *QtdNotas = contar("NOTA", 0, NULL);
    return r;
}

int NotaConsultarNotas(int PosNotaConsulta, int *NumeroNota, BSTR *DataProcessamento,
                       int *NumeroLote, BSTR *CodigoVerificacao, BSTR *Assinatura,
                       BSTR *InscricaoMunicipalPrestador, BSTR *RazaoSocialPrestador,
                       BSTR *TipoRPS, BSTR *SerieRPS, int *NumeroRPS, BSTR *DataEmissaoRPS,
                       BSTR *SituacaoRPS, BSTR *SerieRPSSubstituido, int *NumeroRPSSubstituido,
                       int *NumeroNFSeSubstituida, BSTR *DataEmissaoNFSeSubstituida,
                       BSTR *SeriePrestacao, BSTR *InscricaoMunicipalTomador,
                       BSTR *CPFCNPJTomador, BSTR *RazaoSocialTomador, BSTR *TipoLogTomador,
                       BSTR *LogradouroTomador, BSTR *NumeroEnderecoTomador,
                       BSTR *TipoBairroTomador, BSTR *BairroTomador, BSTR *CidadeTomador,
                       BSTR *CidadeTomadorDescricao, BSTR *CEPTomador, BSTR *EmailTomador,
                       BSTR *CodigoAtividade, double *AliquotaAtividade, BSTR *TipoRecolhimento,
                       int *MunicipioPrestacao, BSTR *MunicipioPrestacaoDescricao,
                       BSTR *Operacao, BSTR *Tributacao, double *ValorPIS, double *ValorCOFINS,
                       double *ValorINSS, double *ValorIR, double *ValorCSLL,
                       double *AliquotaPIS, double *AliquotaCOFINS, double *AliquotaINSS,
                       double *AliquotaIR, double *AliquotaCSLL, BSTR *DescricaoRPS,
                       BSTR *DDDPrestador, BSTR *TelefonePrestador, BSTR *DDDTomador,
                       BSTR *TelefoneTomador, BSTR *MotCancelamento, int *Deducoes, int *Itens)
{
    int i = procurar("NOTA", PosNotaConsulta, 0, NULL);
    if (i < 0)
        return FORA_DA_LISTA;
    *Deducoes = contar("DEDUCAO", i, "NOTA");
    *Itens = contar("ITEM", i, "NOTA");
    return preencher(i, "isiss" "ssssisssiisssssssssssssssdsisss" "dddddddddd" "ssssss",
                     NumeroNota, DataProcessamento, NumeroLote, CodigoVerificacao, Assinatura,
                     InscricaoMunicipalPrestador, RazaoSocialPrestador, TipoRPS, SerieRPS,
                     NumeroRPS, DataEmissaoRPS, SituacaoRPS, SerieRPSSubstituido,
                     NumeroRPSSubstituido, NumeroNFSeSubstituida, DataEmissaoNFSeSubstituida,
                     SeriePrestacao, InscricaoMunicipalTomador, CPFCNPJTomador,
                     RazaoSocialTomador, TipoLogTomador, LogradouroTomador,
                     NumeroEnderecoTomador, TipoBairroTomador, BairroTomador, CidadeTomador,
                     CidadeTomadorDescricao, CEPTomador, EmailTomador, CodigoAtividade,
                     AliquotaAtividade, TipoRecolhimento, MunicipioPrestacao,
                     MunicipioPrestacaoDescricao, Operacao, Tributacao, ValorPIS, ValorCOFINS,
                     ValorINSS, ValorIR, ValorCSLL, AliquotaPIS, AliquotaCOFINS, AliquotaINSS,
                     AliquotaIR, AliquotaCSLL, DescricaoRPS, DDDPrestador, TelefonePrestador,
                     DDDTomador, TelefoneTomador, MotCancelamento);
}

/* The record of kind tipo at position pos below the note at PosNotaConsulta. */
static int da_nota(int PosNotaConsulta, const char *tipo, int pos)
{
    int i = procurar("NOTA", PosNotaConsulta, 0, NULL);
    return i < 0 ? -1 : procurar(tipo, pos, i, "NOTA");
}

int DecucaoNotaConsultarNotas(int PosNotaConsulta, int PosDeducaoNotaConsulta, BSTR *DeducaoPor,
                              BSTR *TipoDeducao, BSTR *CPFCNPJReferencia, int *NumeroNFReferencia,
                              double *ValorTotalReferencia, double *PercentualDeduzir,
                              double *ValorDeduzir)
{
    return preencher(da_nota(PosNotaConsulta, "DEDUCAO", PosDeducaoNotaConsulta), "sssiddd",
                     DeducaoPor, TipoDeducao, CPFCNPJReferencia, NumeroNFReferencia,
                     ValorTotalReferencia, PercentualDeduzir, ValorDeduzir);
}

int ItemNotaConsultarNotas(int PosNotaConsulta, int PosItemNotaConsulta, BSTR *DiscriminacaoServico,
                           double *Quantidade, double *ValorUnitario, double *ValorTotal)
{
    return preencher(da_nota(PosNotaConsulta, "ITEM", PosItemNotaConsulta), "sddd",
                     DiscriminacaoServico, Quantidade, ValorUnitario, ValorTotal);
}

int ConsultarSeqRps(int CodCidade, const char *CPFCNPJRemetente,
                    const char *InscricaoMunicipalPrestador, int *NroUltimoRps)
{
    PEDIDO("ConsultarSeqRps")
    I(CodCidade) S(CPFCNPJRemetente) S(InscricaoMunicipalPrestador)
    int r = enviar(f, &xml, "ConsultarSeqRps", "SEQ");
    return r != OK ? r : preencher(0, "i", NroUltimoRps);
}

char *ErroRetorno(int CodErro)
{
    char t[1400];
    if (CodErro < 0 || CodErro >= CODIGOS)
        snprintf(t, sizeof t, "Código de erro desconhecido: %d", CodErro);
    else if (CodErro >= XML_NAO_GRAVADO)
        snprintf(t, sizeof t, "%s: %s", textos[CodErro], motivo);
    else
        snprintf(t, sizeof t, "%s", textos[CodErro]);
    return strdup(t);
}
