''' <summary>
''' A Declare with a ByRef String parameter has the Unicode modifier, so its strings cross to the
''' library as Unicode text; every other Declare has no modifier, and its strings cross as ANSI
''' text. ByRef String parameters let the library hand back a new value, which is copied into the
''' variable after the call.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Sends two values in by value and gets an Integer and a String back through parametro3 and
    ''' parametro4, as well as its Integer result. Declare does not check this signature against the
    ''' library, so the order and types here must match the export exactly. A mismatch is not caught
    ''' at compile time.
    ''' </summary>
    Private Declare Unicode Function Testa Lib "dms_nfse" ( _
                                 ByVal parametro1 As Integer, _
                                 ByVal parametro2 As String, _
                                 ByRef parametro3 As Integer, _
                                 ByRef parametro4 As String) As Integer

    ''' <summary>
    ''' Sets the service endpoint and its WSDL address for later library calls. Each click handler
    ''' below calls it first with its own pair, so no handler depends on what an earlier click set.
    ''' The library is loaded on the first Declare call. If it cannot be found, that call throws
    ''' DllNotFoundException, and no handler here catches it.
    ''' </summary>
    Private Declare Sub setURL Lib "dms_nfse" _
        (ByVal varsRPS_HTTPSURL As String, ByVal varsRPS_HTTPSWSDL As String)

    ''' <summary>
    ''' Takes the folder path for the XML files the library writes. BtnEnviar_Click reads a 0 result
    ''' as success and only then tells the user; any other result passes without a message.
    ''' </summary>
    Private Declare Function setGravaArquivoXML Lib "dms_nfse" _
        (ByVal Caminho As String) As Integer


    ''' <summary>
    ''' Opens a new remittance lot for the given city code and remitter. In BtnEnviar_Click it runs
    ''' before any RPSRemessa, RPSItem or RPSDeducao call. A nonzero result is a status code that
    ''' ErroRetorno turns into text.
    ''' </summary>
    Private Declare Function CriarRemessa Lib "dms_nfse" _
                                    ( _
                                    ByVal CodCidade As Integer, _
                                    ByVal CPFCNPJRemetente As String, _
                                    ByVal RazaoSocialRemetente As String _
                                    ) As Integer

    ''' <summary>
    ''' Adds one RPS to the open lot. All 47 arguments are passed by value and by position, and long
    ''' runs of neighbours share a type (strings, then the Double tax values and rates). A swapped
    ''' argument therefore compiles and reaches the library under the wrong field. CidadeTomador is
    ''' Integer here but String in NotaConsultarNotas.
    ''' </summary>
    Private Declare Function RPSRemessa Lib "dms_nfse" _
                                    ( _
                                             ByVal InscricaoMunicipalPrestador As String, _
                                             ByVal RazaoSocialPrestador As String, _
                                             ByVal TipoRPS As String, _
                                             ByVal SerieRPS As String, _
                                             ByVal NumeroRPS As Integer, _
                                             ByVal DataEmissaoRPS As String, _
                                             ByVal SituacaoRPS As String, _
                                             ByVal SerieRPSSubstituido As String, _
                                             ByVal NumeroRPSSubstituido As Integer, _
                                             ByVal NumeroNFSeSubstituida As Integer, _
                                             ByVal DataEmissaoNFSeSubstituida As String, _
                                             ByVal SeriePrestacao As String, _
                                             ByVal InscricaoMunicipalTomador As String, _
                                             ByVal CPFCNPJTomador As String, _
                                             ByVal RazaoSocialTomador As String, _
                                             ByVal TipoLogradouroTomador As String, _
                                             ByVal LogradouroTomador As String, _
                                             ByVal NumeroEnderecoTomador As String, _
                                             ByVal TipoBairroTomador As String, _
                                             ByVal BairroTomador As String, _
                                             ByVal CidadeTomador As Integer, _
                                             ByVal CidadeTomadorDescricao As String, _
                                             ByVal CEPTomador As String, _
                                             ByVal EmailTomador As String, _
                                             ByVal CodigoAtividade As String, _
                                             ByVal AliquotaAtividade As Double, _
                                             ByVal TipoRecolhimento As String, _
                                             ByVal MunicipioPrestacao As Integer, _
                                             ByVal MunicipioPrestacaoDescricao As String, _
                                             ByVal Operacao As String, _
                                             ByVal Tributacao As String, _
                                             ByVal ValorPIS As Double, _
                                             ByVal ValorCOFINS As Double, _
                                             ByVal ValorINSS As Double, _
                                             ByVal ValorIR As Double, _
                                             ByVal ValorCSLL As Double, _
                                             ByVal AliquotaPIS As Double, _
                                             ByVal AliquotaCOFINS As Double, _
                                             ByVal AliquotaINSS As Double, _
                                             ByVal AliquotaIR As Double, _
                                             ByVal AliquotaCSLL As Double, _
                                             ByVal DescricaoRPS As String, _
                                             ByVal DDDPrestador As String, _
                                             ByVal TelefonePrestador As String, _
                                             ByVal DDDTomador As String, _
                                             ByVal TelefoneTomador As String, _
                                             ByVal MotCancelamento As String _
                                    ) As Integer

    ''' <summary>
    ''' Adds one service line. It takes no RPS number or lot key, so call order decides which RPS it
    ''' goes with: BtnEnviar_Click sends each item right after its RPSRemessa. ValorTotal is passed
    ''' as given; it is not derived from Quantidade times ValorUnitario on this side.
    ''' </summary>
    Private Declare Function RPSItem Lib "dms_nfse" _
                                    ( _
                                             ByVal DiscriminacaoServico As String, _
                                             ByVal Quantidade As Double, _
                                             ByVal ValorUnitario As Double, _
                                             ByVal ValorTotal As Double _
                                    ) As Integer

    ''' <summary>
    ''' Adds one deduction and relies on call order the same way RPSItem does. NumeroNFReferencia is
    ''' the only Integer, and the last three parameters are Double.
    ''' </summary>
    Private Declare Function RPSDeducao Lib "dms_nfse" _
                                    ( _
                                             ByVal DeducaoPor As String, _
                                             ByVal TipoDeducao As String, _
                                             ByVal CPFCNPJReferencia As String, _
                                             ByVal NumeroNFReferencia As Integer, _
                                             ByVal ValorTotalReferencia As Double, _
                                             ByVal PercentualDeduzir As Double, _
                                             ByVal ValorDeduzir As Double _
                                    ) As Integer

    ''' <summary>
    ''' Sends the open lot. DocAssinatura is the only input passed by value. Assincrono is ByRef, so
    ''' the value passed in can be replaced on return. The lot number, processed count, totals and
    ''' the Erros and Alertas counts all come back through ByRef parameters, and Erros bounds the
    ''' later ErrosRetorno positions.
    ''' </summary>
    Private Declare Unicode Function EnviarDeclaracao Lib "dms_nfse" _
                                    ( _
                                             ByVal DocAssinatura As String, _
                                             ByRef Assincrono As String, _
                                             ByRef Sucesso As String, _
                                             ByRef NumeroLote As Integer, _
                                             ByRef QtdNotasProcessadas As Integer, _
                                             ByRef ValorTotalServicos As Double, _
                                             ByRef ValorTotalDeducoes As Double, _
                                             ByRef Erros As Integer, _
                                             ByRef Alertas As Integer _
                                    ) As Integer

    ''' <summary>
    ''' Reads one error from the last result at zero-based position ErroItem, which must stay below
    ''' the Erros count returned with it. The code, the text and the RPS fields of that error come
    ''' back through the ByRef parameters.
    ''' </summary>
    Private Declare Unicode Function ErrosRetorno Lib "dms_nfse" _
                                    ( _
                                             ByVal ErroItem As Integer, _
                                             ByRef CodErro As Integer, _
                                             ByRef Descricao As String, _
                                             ByRef InscricaoPrestador As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String, _
                                             ByRef RazaoSocialPrestador As String _
                                    ) As Integer

    ''' <summary>
    ''' Reads one alert the same way ErrosRetorno reads an error, at a zero-based position below the
    ''' Alertas count. The position parameter is named ErroItem here too.
    ''' </summary>
    Private Declare Unicode Function AlertasRetorno Lib "dms_nfse" _
                                    ( _
                                             ByVal ErroItem As Integer, _
                                             ByRef Codigo As Integer, _
                                             ByRef Descricao As String, _
                                             ByRef InscricaoPrestador As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String, _
                                             ByRef RazaoSocialPrestador As String _
                                    ) As Integer

    ''' <summary>
    ''' Reads the NFSe produced for one processed RPS, at a zero-based position below the
    ''' QtdNotasProcessadas count from EnviarDeclaracao. The field order differs from
    ''' ConsultarNFSeLote: RazaoSocialPrestador comes before SerieRPS here, and those neighbours are
    ''' all strings. Copying an argument list between the two compiles but sends values into the
    ''' wrong fields.
    ''' </summary>
    Private Declare Unicode Function NfseRetorno Lib "dms_nfse" _
                                    ( _
                                             ByVal RetornoItem As Integer, _
                                             ByRef InscricaoPrestador As String, _
                                             ByRef NumeroNFe As Integer, _
                                             ByRef CodigoVerificacao As String, _
                                             ByRef RazaoSocialPrestador As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String _
                                    ) As Integer

    ''' <summary>
    ''' Queries a lot already sent, by city, remitter and lot number. Unlike EnviarDeclaracao,
    ''' Alertas comes before Erros here. Both are ByRef Integer, so swapping them compiles and shows
    ''' each count under the other's label.
    ''' </summary>
    Private Declare Unicode Function ConsultarLote Lib "dms_nfse" _
                                    ( _
                                             ByVal CodCidade As Integer, _
                                             ByVal CPFCNPJRemetente As String, _
                                             ByVal NumeroLote As Integer, _
                                             ByRef Sucesso As String, _
                                             ByRef DataEnvioLote As String, _
                                             ByRef QtdNotasProcessadas As Integer, _
                                             ByRef TempoProcessamento As String, _
                                             ByRef ValorTotalServicos As Double, _
                                             ByRef ValorTotalDeducoes As Double, _
                                             ByRef Alertas As Integer, _
                                             ByRef Erros As Integer _
                                    ) As Integer

    ''' <summary>
    ''' Reads one note of the lot loaded by ConsultarLote, at zero-based NrItem. It also returns the
    ''' collection type, deduction value, total and rate, which NfseRetorno does not return.
    ''' </summary>
    Private Declare Unicode Function ConsultarNFSeLote Lib "dms_nfse" _
                                    ( _
                                             ByVal NrItem As Integer, _
                                             ByRef InscricaoPrestador As String, _
                                             ByRef NumeroNFe As Integer, _
                                             ByRef CodigoVerificacao As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String, _
                                             ByRef RazaoSocialPrestador As String, _
                                             ByRef TipoRecolhimento As String, _
                                             ByRef ValorDeduzir As Double, _
                                             ByRef ValorTotal As Double, _
                                             ByRef Aliquota As Double _
                                    ) As Integer

    ''' <summary>
    ''' Searches by city, remitter, prestador and a date range given as text. Only the number of
    ''' notes found comes back, through QtdNotas; the notes themselves are then fetched one at a
    ''' time with NotaConsultarNotas.
    ''' </summary>
    Private Declare Function ConsultarNotas Lib "dms_nfse" _
                                    ( _
                                             ByVal CodCidade As Integer, _
                                             ByVal CPFCNPJRemetente As String, _
                                             ByVal InscricaoMunicipalPrestador As String, _
                                             ByVal DataInicio As String, _
                                             ByVal DataTermino As String, _
                                             ByRef QtdNotas As Integer _
                                    ) As Integer

    ''' <summary>
    ''' Reads note PosNotaConsulta (zero-based, below QtdNotas) from the last ConsultarNotas result.
    ''' Every field is ByRef. Deducoes and Itens give the counts that bound the positions passed to
    ''' DecucaoNotaConsultarNotas and ItemNotaConsultarNotas for the same note. CidadeTomador comes
    ''' back as a String, although RPSRemessa sends it as an Integer.
    ''' </summary>
    Private Declare Unicode Function NotaConsultarNotas Lib "dms_nfse" _
                                    ( _
                                             ByVal PosNotaConsulta As Integer, _
                                             ByRef NumeroNota As Integer, _
                                             ByRef DataProcessamento As String, _
                                             ByRef NumeroLote As Integer, _
                                             ByRef CodigoVerificacao As String, _
                                             ByRef Assinatura As String, _
                                             ByRef InscricaoMunicipalPrestador As String, _
                                             ByRef RazaoSocialPrestador As String, _
                                             ByRef TipoRPS As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String, _
                                             ByRef SituacaoRPS As String, _
                                             ByRef SerieRPSSubstituido As String, _
                                             ByRef NumeroRPSSubstituido As Integer, _
                                             ByRef NumeroNFSeSubstituida As Integer, _
                                             ByRef DataEmissaoNFSeSubstituida As String, _
                                             ByRef SeriePrestacao As String, _
                                             ByRef InscricaoMunicipalTomador As String, _
                                             ByRef CPFCNPJTomador As String, _
                                             ByRef RazaoSocialTomador As String, _
                                             ByRef TipoLogTomador As String, _
                                             ByRef LogradouroTomador As String, _
                                             ByRef NumeroEnderecoTomador As String, _
                                             ByRef TipoBairroTomador As String, _
                                             ByRef BairroTomador As String, _
                                             ByRef CidadeTomador As String, _
                                             ByRef CidadeTomadorDescricao As String, _
                                             ByRef CEPTomador As String, _
                                             ByRef EmailTomador As String, _
                                             ByRef CodigoAtividade As String, _
                                             ByRef AliquotaAtividade As Double, _
                                             ByRef TipoRecolhimento As String, _
                                             ByRef MunicipioPrestacao As Integer, _
                                             ByRef MunicipioPrestacaoDescricao As String, _
                                             ByRef Operacao As String, _
                                             ByRef Tributacao As String, _
                                             ByRef ValorPIS As Double, _
                                             ByRef ValorCOFINS As Double, _
                                             ByRef ValorINSS As Double, _
                                             ByRef ValorIR As Double, _
                                             ByRef ValorCSLL As Double, _
                                             ByRef AliquotaPIS As Double, _
                                             ByRef AliquotaCOFINS As Double, _
                                             ByRef AliquotaINSS As Double, _
                                             ByRef AliquotaIR As Double, _
                                             ByRef AliquotaCSLL As Double, _
                                             ByRef DescricaoRPS As String, _
                                             ByRef DDDPrestador As String, _
                                             ByRef TelefonePrestador As String, _
                                             ByRef DDDTomador As String, _
                                             ByRef TelefoneTomador As String, _
                                             ByRef MotCancelamento As String, _
                                             ByRef Deducoes As Integer, _
                                             ByRef Itens As Integer _
                                    ) As Integer

    ''' <summary>
    ''' Takes exactly the same parameters as NotaConsultarNotas but binds to a separate export with
    ''' this name, so each of the two Declares must keep matching its own export.
    ''' </summary>
    Private Declare Unicode Function NotaConsultarNotas3 Lib "dms_nfse" _
                                    ( _
                                             ByVal PosNotaConsulta As Integer, _
                                             ByRef NumeroNota As Integer, _
                                             ByRef DataProcessamento As String, _
                                             ByRef NumeroLote As Integer, _
                                             ByRef CodigoVerificacao As String, _
                                             ByRef Assinatura As String, _
                                             ByRef InscricaoMunicipalPrestador As String, _
                                             ByRef RazaoSocialPrestador As String, _
                                             ByRef TipoRPS As String, _
                                             ByRef SerieRPS As String, _
                                             ByRef NumeroRPS As Integer, _
                                             ByRef DataEmissaoRPS As String, _
                                             ByRef SituacaoRPS As String, _
                                             ByRef SerieRPSSubstituido As String, _
                                             ByRef NumeroRPSSubstituido As Integer, _
                                             ByRef NumeroNFSeSubstituida As Integer, _
                                             ByRef DataEmissaoNFSeSubstituida As String, _
                                             ByRef SeriePrestacao As String, _
                                             ByRef InscricaoMunicipalTomador As String, _
                                             ByRef CPFCNPJTomador As String, _
                                             ByRef RazaoSocialTomador As String, _
                                             ByRef TipoLogTomador As String, _
                                             ByRef LogradouroTomador As String, _
                                             ByRef NumeroEnderecoTomador As String, _
                                             ByRef TipoBairroTomador As String, _
                                             ByRef BairroTomador As String, _
                                             ByRef CidadeTomador As String, _
                                             ByRef CidadeTomadorDescricao As String, _
                                             ByRef CEPTomador As String, _
                                             ByRef EmailTomador As String, _
                                             ByRef CodigoAtividade As String, _
                                             ByRef AliquotaAtividade As Double, _
                                             ByRef TipoRecolhimento As String, _
                                             ByRef MunicipioPrestacao As Integer, _
                                             ByRef MunicipioPrestacaoDescricao As String, _
                                             ByRef Operacao As String, _
                                             ByRef Tributacao As String, _
                                             ByRef ValorPIS As Double, _
                                             ByRef ValorCOFINS As Double, _
                                             ByRef ValorINSS As Double, _
                                             ByRef ValorIR As Double, _
                                             ByRef ValorCSLL As Double, _
                                             ByRef AliquotaPIS As Double, _
                                             ByRef AliquotaCOFINS As Double, _
                                             ByRef AliquotaINSS As Double, _
                                             ByRef AliquotaIR As Double, _
                                             ByRef AliquotaCSLL As Double, _
                                             ByRef DescricaoRPS As String, _
                                             ByRef DDDPrestador As String, _
                                             ByRef TelefonePrestador As String, _
                                             ByRef DDDTomador As String, _
                                             ByRef TelefoneTomador As String, _
                                             ByRef MotCancelamento As String, _
                                             ByRef Deducoes As Integer, _
                                             ByRef Itens As Integer _
                                    ) As Integer

    ''' <summary>
    ''' Reads one deduction of a queried note. PosNotaConsulta picks the note, and
    ''' PosDeducaoNotaConsulta, zero-based and below that note's Deducoes, picks the deduction. Its
    ''' outputs mirror the inputs of RPSDeducao.
    ''' </summary>
    Private Declare Unicode Function DecucaoNotaConsultarNotas Lib "dms_nfse" _
                                    ( _
                                             ByVal PosNotaConsulta As Integer, _
                                             ByVal PosDeducaoNotaConsulta As Integer, _
                                             ByRef DeducaoPor As String, _
                                             ByRef TipoDeducao As String, _
                                             ByRef CPFCNPJReferencia As String, _
                                             ByRef NumeroNFReferencia As Integer, _
                                             ByRef ValorTotalReferencia As Double, _
                                             ByRef PercentualDeduzir As Double, _
                                             ByRef ValorDeduzir As Double _
                                    ) As Integer

    ''' <summary>
    ''' Reads one service line of a queried note, addressed by the note position and a zero-based
    ''' item position below that note's Itens. Its outputs mirror the inputs of RPSItem.
    ''' </summary>
    Private Declare Unicode Function ItemNotaConsultarNotas Lib "dms_nfse" _
                                    ( _
                                             ByVal PosNotaConsulta As Integer, _
                                             ByVal PosItemNotaConsulta As Integer, _
                                             ByRef DiscriminacaoServico As String, _
                                             ByRef Quantidade As Double, _
                                             ByRef ValorUnitario As Double, _
                                             ByRef ValorTotal As Double _
                                    ) As Integer


    ''' <summary>
    ''' Turns a nonzero status from another call into message text. Each failure branch in the
    ''' handlers passes that status straight in, so it is always given a code another library call
    ''' has just returned.
    ''' </summary>
    Private Declare Function ErroRetorno Lib "dms_nfse" ( _
                                    ByVal CodErro As Integer _
                                    ) As String


    ''' <summary>
    ''' Asks for the number of the last RPS the service converted for one remitter and prestador.
    ''' The number comes back in NroUltimoRps, and the Integer result is the status.
    ''' </summary>
    Private Declare Function ConsultarSeqRps Lib "dms_nfse" ( _
                                    ByVal CodCidade As Integer, _
                                    ByVal CPFCNPJRemetente As String, _
                                    ByVal InscricaoMunicipalPrestador As String, _
                                    ByRef NroUltimoRps As Integer _
                                    ) As Integer
 
    ''' <summary>
    ''' Builds one lot, sends it and reports the outcome. The order is fixed: setURL and
    ''' setGravaArquivoXML, then CriarRemessa, then for each RPS one RPSRemessa followed by its
    ''' items and deductions, then EnviarDeclaracao, and last the error and note lookups that read
    ''' the send's result. A nonzero status at any build step shows ErroRetorno's text and leaves
    ''' the handler, so EnviarDeclaracao never runs on a partly built lot.
    ''' </summary>
    Private Sub BtnEnviar_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles BtnEnviar.Click
 
        Dim CodCidade As Integer
        Dim CPFCNPJRemetente As String
        Dim NumeroLote As Integer
        Dim RazaoSocialRemetente As String
        Dim Resposta As Integer
        Dim Sucesso As String
        Dim MsgErro As String

        ' Most of these follow the RPSRemessa parameter order, which helps when checking the long
        ' positional call below. CidadeTomador and MunicipioPrestacao are Integer to match that
        ' Declare.
        Dim InscricaoMunicipalPrestador As String
        Dim RazaoSocialPrestador As String
        Dim TipoRPS As String
        Dim SerieRPS As String
        Dim NumeroRPS As Integer
        Dim DataEmissaoRPS As String
        Dim SituacaoRPS As String
        Dim SerieRPSSubstituido As String
        Dim NumeroRPSSubstituido As Integer
        Dim NumeroNFSeSubstituida As Integer
        Dim DataEmissaoNFSeSubstituida As String
        Dim SeriePrestacao As String
        Dim InscricaoMunicipalTomador As String
        Dim CPFCNPJTomador As String
        Dim RazaoSocialTomador As String

        Dim TipoLogradouroTomador As String
        Dim LogradouroTomador As String
        Dim NumeroEnderecoTomador As String
        Dim TipoBairroTomador As String
        Dim BairroTomador As String
        Dim CidadeTomador As Integer
        Dim CidadeTomadorDescricao As String
        Dim CEPTomador As String
        Dim EmailTomador As String
        Dim CodigoAtividade As String
        Dim AliquotaAtividade As Double
        Dim TipoRecolhimento As String
        Dim MunicipioPrestacao As Integer
        Dim MunicipioPrestacaoDescricao As String
        Dim Operacao As String
        Dim Tributacao As String
        Dim ValorPIS As Double
        Dim ValorCOFINS As Double
        Dim ValorINSS As Double
        Dim ValorIR As Double
        Dim ValorCSLL As Double
        Dim AliquotaPIS As Double
        Dim AliquotaCOFINS As Double
        Dim AliquotaINSS As Double
        Dim AliquotaIR As Double
        Dim AliquotaCSLL As Double
        Dim DescricaoRPS As String
        Dim CodigoEvento As String
        Dim DDDPrestador As String
        Dim TelefonePrestador As String
        Dim DDDTomador As String
        Dim TelefoneTomador As String
        Dim MotCancelamento As String

        ' Values for one RPSItem call, assigned afresh on each pass of the item loop.
        Dim DiscriminacaoServico As String
        Dim Quantidade As Double
        Dim ValorUnitario As Double
        Dim ValorTotal As Double

        ' Only the three deduction strings are variables; the numeric deduction values go into the
        ' RPSDeducao call as literals.
        Dim DeducaoPor As String
        Dim TipoDeducao As String
        Dim CPFCNPJReferencia As String
        Dim PercentualDeduzir As Double
        Dim ValorDeduzir As Double
        Dim i As Integer

        Dim DocAssinatura As String

        ' Erros and Alertas are filled by EnviarDeclaracao. CodErro, Descricao and
        ' InscricaoPrestador receive each ErrosRetorno record.
        Dim Erros As Integer
        Dim Alertas As Integer
        Dim CodErro As Integer
        Dim Descricao As String
        Dim InscricaoPrestador As String

        Dim NumeroNFe As Integer
        Dim CodigoVerificacao As String

        Dim TotalRPSs As Integer

        Dim DiscriminacaoItem As String
        Dim Quant As Double
        Dim VrUnitario As Double
        Dim VrTotal As Double

        Dim varsRPS_HTTPSURL As String
        Dim varsRPS_HTTPSWSDL As String
    
        Dim CaminhoXML As String

        Dim QtdDeducoes As Integer
        Dim QtdItems As Integer

        ' Outputs of EnviarDeclaracao. QtdNotasProcessadas also sets the bound of the NfseRetorno
        ' loop at the end.
        Dim QtdNotasProcessadas As Integer
        Dim ValorTotalServicos As Double
        Dim ValorTotalDeducoes As Double
        ' sAssincrono goes to a ByRef parameter, so it has to be a variable for any value the
        ' library writes back to be seen afterwards. A literal would be copied to a temporary and
        ' the returned value lost.
        Dim sAssincrono As String


        ' The endpoint and WSDL pair for this handler, held as plain strings and handed to setURL.
        varsRPS_HTTPSURL = "http://localhost:8080/WsNFe2/LoteRps.jws"
        varsRPS_HTTPSWSDL = "http://localhost:8080/WsNFe2/LoteRps.jws?wsdl"

        ' Set first, ahead of CriarRemessa and EnviarDeclaracao, so every later call in this click
        ' uses this pair rather than one left by another handler.
        setURL( varsRPS_HTTPSURL, _
                varsRPS_HTTPSWSDL )

        ' Folder for the generated XML files, written with its trailing backslash.
        CaminhoXML = "c:\tmp\"

        ' Only a 0 result leads to the message. Any other result is ignored and the handler
        ' carries on, so nothing later depends on XML writing.
        If setGravaArquivoXML(CaminhoXML) = 0 Then
            MsgBox("Os arquivos XML gerados serão gravados em c:\tmp")
        End If

        ' City code and remitter for the lot. The same city code and remitter document appear
        ' again in BtnConsultarLote_Click and BtnConsultarNota_Click.
        CodCidade = 1219
        ' Document numbers are kept as digit strings with no punctuation. As text they keep
        ' leading zeros, as CPFCNPJTomador does below, which an Integer would drop.
        CPFCNPJRemetente = "11222333000181"
        RazaoSocialRemetente = "REMETENTE MODELO S.A."
        ' Must succeed before any RPS is added. On failure the handler stops here and shows the
        ' library's message.
        Resposta = CriarRemessa(CodCidade, CPFCNPJRemetente, RazaoSocialRemetente)
        If Resposta <> 0 Then
            MsgBox("Descrição do erro ocorrido na criação do lote de remessa  " & ErroRetorno(Resposta))
            Exit Sub
        End If

        ' Sets how many RPS go into the lot. Each pass adds one RPS numbered 19 + i. With
        ' TotalRPSs = 1 the only RPS is number 20; with 3 the lot would hold 20, 21 and 22, all
        ' with the same other fields.
        TotalRPSs = 1
        For i = 1 To TotalRPSs

            ' All RPS fields are assigned inside the loop, so each pass sends a complete record;
            ' only NumeroRPS changes between passes.
            InscricaoMunicipalPrestador = "0123456"
            RazaoSocialPrestador = "PRESTADOR TESTE S.A."
            TipoRPS = "RPS"
            SerieRPS = "NF"
            NumeroRPS = 19 + i
            ' Dates cross as formatted text rather than Date values, so the string itself is
            ' exactly what the library receives. This one includes a time; the substituted-note
            ' date below does not.
            DataEmissaoRPS = "01/08/2009 15:30:00"
            SituacaoRPS = "N"
            SerieRPSSubstituido = ""
            NumeroRPSSubstituido = 0
            NumeroNFSeSubstituida = 0
            DataEmissaoNFSeSubstituida = "01/01/1900"
            SeriePrestacao = "99"
            InscricaoMunicipalTomador = "0000000"
            CPFCNPJTomador = "00000000191"
            RazaoSocialTomador = "Pessoa Fisica"
            TipoLogradouroTomador = "Rua"
            LogradouroTomador = "Travessa Modelo"
            NumeroEnderecoTomador = "100"
            TipoBairroTomador = "Bairro"
            BairroTomador = "Centro"
            ' City fields travel as an Integer code paired with a text description in the next
            ' field; MunicipioPrestacao follows the same pattern.
            CidadeTomador = 1219
            CidadeTomadorDescricao = "Teresina"
            CEPTomador = "64000000"
            EmailTomador = "tomador@mail.example"
            CodigoAtividade = "431340000"
            ' The Integer literal widens to the Double parameter, so 5 and 5.0 send the same
            ' value.
            AliquotaAtividade = 5
            TipoRecolhimento = "A"
            MunicipioPrestacao = 1219
            MunicipioPrestacaoDescricao = "Teresina"
            Operacao = "B"
            Tributacao = "T"
            ' Every federal tax value and rate is 0 here. They are Doubles passed straight
            ' through, with no computation on this side.
            ValorPIS = 0
            ValorCOFINS = 0
            ValorINSS = 0
            ValorIR = 0
            ValorCSLL = 0
            AliquotaPIS = 0
            AliquotaCOFINS = 0
            AliquotaINSS = 0
            AliquotaIR = 0
            AliquotaCSLL = 0
            DescricaoRPS = ""
            DDDPrestador = "11"
            TelefonePrestador = "00000000"
            DDDTomador = "11"
            TelefoneTomador = "00000000"
            ' Set inside the RPS loop, so each RPS gets this many items and deductions. With both
            ' at 1, each inner loop below makes one call per RPS.
            QtdItems = 1
            QtdDeducoes = 1
            MotCancelamento = ""

            ' Positional call. Each argument lines up with the Declare parameter of the same name,
            ' in the same order.
            Resposta = RPSRemessa(InscricaoMunicipalPrestador, _
                            RazaoSocialPrestador, _
                            TipoRPS, _
                            SerieRPS, _
                            NumeroRPS, _
                            DataEmissaoRPS, _
                            SituacaoRPS, _
                            SerieRPSSubstituido, _
                            NumeroRPSSubstituido, _
                            NumeroNFSeSubstituida, _
                            DataEmissaoNFSeSubstituida, _
                            SeriePrestacao, _
                            InscricaoMunicipalTomador, _
                            CPFCNPJTomador, _
                            RazaoSocialTomador, _
                            TipoLogradouroTomador, _
                            LogradouroTomador, _
                            NumeroEnderecoTomador, _
                            TipoBairroTomador, _
                            BairroTomador, _
                            CidadeTomador, _
                            CidadeTomadorDescricao, _
                            CEPTomador, _
                            EmailTomador, _
                            CodigoAtividade, _
                            AliquotaAtividade, _
                            TipoRecolhimento, _
                            MunicipioPrestacao, _
                            MunicipioPrestacaoDescricao, _
                            Operacao, _
                            Tributacao, _
                            ValorPIS, _
                            ValorCOFINS, _
                            ValorINSS, _
                            ValorIR, _
                            ValorCSLL, _
                            AliquotaPIS, _
                            AliquotaCOFINS, _
                            AliquotaINSS, _
                            AliquotaIR, _
                            AliquotaCSLL, _
                            DescricaoRPS, _
                            DDDPrestador, _
                            TelefonePrestador, _
                            DDDTomador, _
                            TelefoneTomador, _
                            MotCancelamento)
            ' A failed RPS stops the handler before its items are sent and before
            ' EnviarDeclaracao, so the opened lot is not sent from this click.
            If Resposta <> 0 Then
                MsgBox("Erro no RPS. Descrição do Erro " & ErroRetorno(Resposta))
                Exit Sub
            End If

            ' The loop variable j is scoped to each For, which is why the deduction loop below can
            ' declare it again.
            For j As Integer = 1 To QtdItems

                ' ValorTotal is worked out by hand: 4.0 × 40.0 = 160.0. If Quantidade or
                ' ValorUnitario changes, ValorTotal must be changed to match, because nothing here
                ' recomputes it.
                DiscriminacaoServico = "Serviço ..."
                Quantidade = 4.0
                ValorUnitario = 40.0
                ValorTotal = 160.0

                Resposta = RPSItem(DiscriminacaoServico, _
                                    Quantidade, _
                                    ValorUnitario, _
                                    ValorTotal)
                ' Same rule as for the RPS: the first failing item ends the handler before the
                ' send.
                If Resposta <> 0 Then
                    MsgBox("Erro na item da RPS, Descrição do Erro  " & ErroRetorno(Resposta))
                    Exit Sub
                End If

            Next

            ' With QtdDeducoes = 0, a For from 1 To 0 would already run zero times; the If only
            ' makes that case explicit.
            If QtdDeducoes > 0 Then

                For j As Integer = 1 To QtdDeducoes

                    ' The deduction kind and reference document are literals, so every deduction
                    ' of every RPS carries the same three strings.
                    DeducaoPor = "Percentual"
                    TipoDeducao = "Despesas com Materiais"
                    CPFCNPJReferencia = "22333444000155"
                    ' The literals fill the parameters in order: NumeroNFReferencia gets 48,
                    ' ValorTotalReferencia gets 100.0, PercentualDeduzir gets 5.0 and ValorDeduzir
                    ' gets 0.0. The last three are all Double, so reordering them compiles without
                    ' any warning.
                    Resposta = RPSDeducao(DeducaoPor, _
                                            TipoDeducao, _
                                            CPFCNPJReferencia, _
                                            48, _
                                            100.0, _
                                            5.0, _
                                            0.0)
                    ' A failing deduction ends the handler like a failing item, and the lot is not
                    ' sent.
                    If Resposta <> 0 Then
                        MsgBox("Erro na dedução da RPS, Descrição do Erro  " & ErroRetorno(Resposta))
                        Exit Sub
                    End If

                Next

            End If

        Next

        ' DocAssinatura is sent empty.
        DocAssinatura = ""
        'Assincrono  - Retorno Imediato ou assincrono ?
        'Sim para assincrono
        'Não para retorno imediato, se estiver desligado.
        sAssincrono = "S"
        Sucesso = ""
        ' The Sucesso text, lot number, processed count, totals, error count and alert count all
        ' come back through the ByRef arguments.
        Resposta = EnviarDeclaracao(DocAssinatura _
                                    , sAssincrono _
                                    , Sucesso _
                                    , NumeroLote _
                                    , QtdNotasProcessadas _
                                    , ValorTotalServicos _
                                    , ValorTotalDeducoes _
                                    , Erros _
                                    , Alertas)
        ' Only reached once every RPS, item and deduction has succeeded. A send failure ends the
        ' handler before any result is read.
        If Resposta <> 0 Then
            MsgBox("Erro ao Enviar Declaração. Descrição  " & ErroRetorno(Resposta))
            Exit Sub
        End If

        ' Shows the returned Sucesso text, lot number, processed count and error count together in
        ' one message.
        MsgBox("Sucesso " & Sucesso & _
                "  Lote Gerado  " & NumeroLote & _
                "  Notas Processadas  " & QtdNotasProcessadas & _
                " Erros  " & Erros)

        ' Errors are read by zero-based position. With Erros = 2 the loop asks for positions 0 and
        ' 1.
        If Erros > 0 Then
            For i = 0 To Erros - 1
                ' Only entries the library returns with status 0 are shown. Failing lookups are
                ' skipped without a message.
                If ErrosRetorno(i, CodErro, Descricao, InscricaoPrestador, SerieRPS, NumeroRPS, DataEmissaoRPS, RazaoSocialPrestador) = 0 Then
                    MsgBox("Erro RPS " & NumeroRPS & " - Cod. Erro =" & CodErro & " Descricao " & Descricao)
                End If
            Next
        End If

        ' Each processed note is read back by a zero-based position below QtdNotasProcessadas.
        ' With a count of 0 the block is skipped.
        If QtdNotasProcessadas > 0 Then
            For i = 0 To QtdNotasProcessadas - 1
                ' Earlier values in NumeroRPS and DataEmissaoRPS are overwritten by this call.
                Resposta = NfseRetorno(i, _
                                        InscricaoPrestador, _
                                        NumeroNFe, _
                                        CodigoVerificacao, _
                                        RazaoSocialPrestador, _
                                        SerieRPS, _
                                        NumeroRPS, _
                                        DataEmissaoRPS)
                ' Only successful lookups are shown. A failing position is skipped and the loop
                ' moves on to the next one.
                If Resposta = 0 Then

                    MsgBox("RPS Processado " & NumeroRPS & " - Data Emissao =" & DataEmissaoRPS & " NFE Gerada " & NumeroNFe)

                End If

            Next
        End If

    End Sub


    ''' <summary>
    ''' Queries a lot already on the service and reports its counts, its errors and alerts, and each
    ''' of its notes. ConsultarLote must succeed first, because the counts it returns bound every
    ''' loop after it. The error and alert loops skip failing positions, while the note loop stops
    ''' the handler at the first failure.
    ''' </summary>
    Private Sub BtnConsultarLote_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles BtnConsultarLote.Click

        Dim CodCidade As Integer
        Dim CPFCNPJRemetente As String
        Dim NumeroLote As Integer
        Dim QtdNotasProcessadas As Integer
        Dim Resposta As Integer
        Dim Erros As Integer
        Dim Sucesso As String
        Dim DataEnvioLote As String
        Dim TempoProcessamento As String
        Dim ValorTotalServicos As Double
        Dim ValorTotalDeducoes As Double

        ' Receive each ConsultarNFSeLote record. They are not cleared between notes, so a field
        ' the library does not write keeps the previous note's value.
        Dim InscricaoMunicipalPrestador As String
        Dim NumeroNFe As Integer
        Dim CodigoVerificacao As String
        Dim SerieRPS As String
        Dim NumeroRPS As Integer
        Dim DataEmissaoRPS As String
        Dim RazaoSocialPrestador As String
        Dim TipoRecolhimento As String
        Dim ValorDeduzir As Double
        Dim ValorTotal As Double
        Dim Aliquota As Double
        Dim i As Integer

        Dim CodErro As Integer
        Dim Descricao As String
        Dim InscricaoPrestador As String
        Dim Alertas As Integer

        Dim varsRPS_HTTPSURL As String
        Dim varsRPS_HTTPSWSDL As String

        Dim Erro As Integer

        ' Same endpoint pair as in BtnEnviar_Click, set again because each handler sets its own.
        varsRPS_HTTPSURL = "http://localhost:8080/WsNFe2/LoteRps.jws"
        varsRPS_HTTPSWSDL = "http://localhost:8080/WsNFe2/LoteRps.jws?wsdl"

        setURL( varsRPS_HTTPSURL, _
                varsRPS_HTTPSWSDL )

        CodCidade = 1219
        CPFCNPJRemetente = "11222333000181"
        ' NumeroLote is a local of this handler, so the lot number returned in BtnEnviar_Click
        ' does not carry over; the query uses only the value assigned here.
        NumeroLote = 8834

        ' The counts returned here are the only bounds for the three loops that follow.
        Resposta = ConsultarLote(CodCidade, _
                                CPFCNPJRemetente, _
                                NumeroLote, _
                                Sucesso, _
                                DataEnvioLote, _
                                QtdNotasProcessadas, _
                                TempoProcessamento, _
                                ValorTotalServicos, _
                                ValorTotalDeducoes, _
                                Alertas, _
                                Erros)

        If Resposta <> 0 Then
            MsgBox("Erro ao consultar lote. Descrição " & ErroRetorno(Resposta))
            Exit Sub
        End If

        ' The summary is shown before the per-error, per-alert and per-note messages, in that
        ' order.
        MsgBox(" Lote : " & NumeroLote & _
                " - Qtd. Notas Processadas : " & QtdNotasProcessadas & _
                " Erros : " & Erros & " cpf=" & CPFCNPJRemetente)

        If Erros > 0 Then

            ' Output strings are cleared before each call, so a field the library leaves unwritten
            ' shows as empty instead of holding the previous error's value.
            For i = 0 To Erros - 1
                Descricao = ""
                InscricaoPrestador = ""
                SerieRPS = ""
                DataEmissaoRPS = ""
                RazaoSocialPrestador = ""
                Resposta = ErrosRetorno(i, CodErro, Descricao, InscricaoPrestador, _
                            SerieRPS, NumeroRPS, DataEmissaoRPS, RazaoSocialPrestador)
                If Resposta = 0 Then
                    MsgBox("Erro : " & CodErro & " - " & Descricao & " RPS: " & NumeroRPS)
                End If
            Next

        End If

        If Alertas > 0 Then

            ' Clears the outputs the same way as the error loop, and here NumeroRPS is reset to 0
            ' as well.
            For i = 0 To Alertas - 1
                Descricao = ""
                InscricaoPrestador = ""
                SerieRPS = ""
                NumeroRPS = 0
                DataEmissaoRPS = ""
                RazaoSocialPrestador = ""
                ' AlertasRetorno fills the same shape of record as ErrosRetorno. The alert code
                ' goes into CodErro, and the position is zero-based below Alertas.
                Resposta = AlertasRetorno(i, CodErro, Descricao, InscricaoPrestador, _
                            SerieRPS, NumeroRPS, DataEmissaoRPS, RazaoSocialPrestador)
                If Resposta = 0 Then
                    MsgBox("Alerta :" & CodErro & " - " & Descricao & " RPS: = " & NumeroRPS)
                End If
            Next

        End If

        ' No guard like the one on Erros is needed: with QtdNotasProcessadas = 0, the range 0 To
        ' -1 runs no passes.
        For i = 0 To QtdNotasProcessadas - 1

            ' NrItem is zero-based and must stay below QtdNotasProcessadas as returned by
            ' ConsultarLote.
            Resposta = ConsultarNFSeLote(i, _
                                        InscricaoPrestador, _
                                        NumeroNFe, _
                                        CodigoVerificacao, _
                                        SerieRPS, _
                                        NumeroRPS, _
                                        DataEmissaoRPS, _
                                        RazaoSocialPrestador, _
                                        TipoRecolhimento, _
                                        ValorDeduzir, _
                                        ValorTotal, _
                                        Aliquota)

            ' Unlike the error and alert loops, a failing note ends the whole handler, so notes
            ' after it are not shown.
            If Resposta <> 0 Then
                MsgBox("Erro ao carregar dados da nota  " & ErroRetorno(Resposta))
                Exit Sub
            End If

            MsgBox("Numero Nota  " & NumeroNFe & " - Numero RPS  " & NumeroRPS)

        Next

    End Sub

    ''' <summary>
    ''' Searches notes by remitter, prestador and date range, then reads each note in full, followed
    ''' by its deductions and items. ConsultarNotas must run first because its QtdNotas bounds the
    ''' outer loop. Each NotaConsultarNotas call then supplies the Deducoes and Itens counts that
    ''' bound the two inner loops for the same position i.
    ''' </summary>
    Private Sub BtnConsultarNota_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles BtnConsultarNota.Click
 
        Dim Resposta As Integer
        Dim CodCidade As Integer
        Dim CPFCNPJRemetente As String
        Dim InscricaoMunicipalPrestador As String
        Dim DataInicio As String
        Dim DataTermino As String
        Dim QtdNotas As Integer
        Dim NumeroNota As Integer
        Dim DataProcessamento As String
        Dim NumeroLote As Integer
        Dim CodigoVerificacao As String
        Dim Assinatura As String
        Dim RazaoSocialPrestador As String
        Dim TipoRPS As String
        Dim SerieRPS As String
        Dim NumeroRPS As Integer
        Dim DataEmissaoRPS As String
        Dim SituacaoRPS As String
        Dim SerieRPSSubstituido As String
        Dim NumeroRPSSubstituido As Integer
        Dim NumeroNFSeSubstituida As Integer
        Dim DataEmissaoNFSeSubstituida As String
        Dim SeriePrestacao As String
        Dim InscricaoMunicipalTomador As String
        Dim CPFCNPJTomador As String
        Dim RazaoSocialTomador As String
        Dim TipoLogTomador As String
        Dim LogradouroTomador As String
        Dim NumeroEnderecoTomador As String
        Dim TipoBairroTomador As String
        Dim BairroTomador As String
        Dim CidadeTomador As String
        Dim CidadeTomadorDescricao As String
        Dim CEPTomador As String
        Dim EmailTomador As String
        Dim CodigoAtividade As String
        Dim AliquotaAtividade As Double
        Dim TipoRecolhimento As String
        Dim MunicipioPrestacao As Integer
        Dim MunicipioPrestacaoDescricao As String
        Dim Operacao As String
        Dim Tributacao As String
        Dim ValorPIS As Double
        Dim ValorCOFINS As Double
        Dim ValorINSS As Double
        Dim ValorIR As Double
        Dim ValorCSLL As Double
        Dim AliquotaPIS As Double
        Dim AliquotaCOFINS As Double
        Dim AliquotaINSS As Double
        Dim AliquotaIR As Double
        Dim AliquotaCSLL As Double
        Dim DescricaoRPS As String
        Dim DDDPrestador As String
        Dim TelefonePrestador As String
        Dim DDDTomador As String
        Dim TelefoneTomador As String
        Dim MotCancelamento As String
        Dim Deducoes As Integer
        Dim Itens As Integer
        Dim ValorTotalReferencia As Double

        ' Inner positions for the deductions and items of the current note. Both restart at 0 for
        ' each note.
        Dim PosDeducaoNotaConsulta As Integer
        Dim PosItemNotaConsulta As Integer

        Dim i As Integer

        Dim Erros As Integer

        Dim DeducaoPor As String
        Dim TipoDeducao As String
        Dim CPFCNPJReferencia As String
        Dim NumeroNFReferencia As Integer
        Dim PercentualDeduzir As Double
        Dim ValorDeduzir As Double

        Dim DiscriminacaoItem As String
        Dim Quantidade As Double
        Dim ValorUnitario As Double
        Dim ValorTotal As Double

        Dim varsRPS_HTTPSURL As String
        Dim varsRPS_HTTPSWSDL As String

        ' This handler and Button1_Click point setURL at a different host from the one the first
        ' two handlers use.
        varsRPS_HTTPSURL = "http://203.0.113.10/WsNFe2/LoteRps.jws"
        varsRPS_HTTPSWSDL = "http://203.0.113.10/WsNFe2/LoteRps.jws?wsdl"

        setURL( varsRPS_HTTPSURL, _
                varsRPS_HTTPSWSDL )


        CodCidade = 1219
        CPFCNPJRemetente = "11222333000181"
        InscricaoMunicipalPrestador = "0123456"
        ' The range crosses as two text dates, and the library receives the strings exactly as
        ' written.
        DataInicio = "01/12/2008"
        DataTermino = "30/12/2009"

        Resposta = ConsultarNotas(CodCidade, _
                                CPFCNPJRemetente, _
                                InscricaoMunicipalPrestador, _
                                DataInicio, _
                                DataTermino, _
                                QtdNotas)

        ' Without a count no note can be read, so a failed search ends the handler.
        If Resposta <> 0 Then
            MsgBox("Erro ao consultar notas : " & ErroRetorno(Resposta))
            Exit Sub
        End If

        MsgBox("Foram recebidas " & QtdNotas & " notas na Consulta")

        ' With QtdNotas = 3 the loop reads positions 0, 1 and 2.
        For i = 0 To QtdNotas - 1

            ' Every ByRef output is reset before each note. A field the library leaves untouched
            ' then shows as empty or zero instead of the previous note's value. Deducoes and Itens
            ' start at 0, so a note whose counts are not written runs no inner passes.
            NumeroNota = 0
            DataProcessamento = ""
            NumeroLote = 0
            CodigoVerificacao = ""
            Assinatura = ""
            InscricaoMunicipalPrestador = ""
            RazaoSocialPrestador = ""
            TipoRPS = ""
            SerieRPS = ""
            NumeroRPS = 0
            DataEmissaoRPS = ""
            SituacaoRPS = ""
            SerieRPSSubstituido = ""
            NumeroRPSSubstituido = 0
            NumeroNFSeSubstituida = 0
            DataEmissaoNFSeSubstituida = ""
            SeriePrestacao = ""
            InscricaoMunicipalTomador = ""
            CPFCNPJTomador = ""
            RazaoSocialTomador = ""
            TipoLogTomador = ""
            LogradouroTomador = ""
            NumeroEnderecoTomador = ""
            TipoBairroTomador = ""
            BairroTomador = ""
            CidadeTomador = ""
            CidadeTomadorDescricao = ""
            CEPTomador = ""
            EmailTomador = ""
            CodigoAtividade = ""
            AliquotaAtividade = 0.0
            TipoRecolhimento = ""
            MunicipioPrestacao = 0
            MunicipioPrestacaoDescricao = ""
            Operacao = ""
            Tributacao = ""
            ValorPIS = 0.0
            ValorCOFINS = 0.0
            ValorINSS = 0.0
            ValorIR = 0.0
            ValorCSLL = 0.0
            AliquotaPIS = 0.0
            AliquotaCOFINS = 0.0
            AliquotaINSS = 0.0
            AliquotaIR = 0.0
            AliquotaCSLL = 0.0
            DescricaoRPS = ""
            DDDPrestador = ""
            TelefonePrestador = ""
            DDDTomador = ""
            TelefoneTomador = ""
            MotCancelamento = ""
            Deducoes = 0
            Itens = 0

            ' Position i is the same index passed to the deduction and item calls below, which
            ' read parts of this same note.
            Resposta = NotaConsultarNotas(i, _
                                    NumeroNota, _
                                    DataProcessamento, _
                                    NumeroLote, _
                                    CodigoVerificacao, _
                                    Assinatura, _
                                    InscricaoMunicipalPrestador, _
                                    RazaoSocialPrestador, _
                                    TipoRPS, _
                                    SerieRPS, _
                                    NumeroRPS, _
                                    DataEmissaoRPS, _
                                    SituacaoRPS, _
                                    SerieRPSSubstituido, _
                                    NumeroRPSSubstituido, _
                                    NumeroNFSeSubstituida, _
                                    DataEmissaoNFSeSubstituida, _
                                    SeriePrestacao, _
                                    InscricaoMunicipalTomador, _
                                    CPFCNPJTomador, _
                                    RazaoSocialTomador, _
                                    TipoLogTomador, _
                                    LogradouroTomador, _
                                    NumeroEnderecoTomador, _
                                    TipoBairroTomador, _
                                    BairroTomador, _
                                    CidadeTomador, _
                                    CidadeTomadorDescricao, _
                                    CEPTomador, _
                                    EmailTomador, _
                                    CodigoAtividade, _
                                    AliquotaAtividade, _
                                    TipoRecolhimento, _
                                    MunicipioPrestacao, _
                                    MunicipioPrestacaoDescricao, _
                                    Operacao, _
                                    Tributacao, _
                                    ValorPIS, _
                                    ValorCOFINS, _
                                    ValorINSS, _
                                    ValorIR, _
                                    ValorCSLL, _
                                    AliquotaPIS, _
                                    AliquotaCOFINS, _
                                    AliquotaINSS, _
                                    AliquotaIR, _
                                    AliquotaCSLL, _
                                    DescricaoRPS, _
                                    DDDPrestador, _
                                    TelefonePrestador, _
                                    DDDTomador, _
                                    TelefoneTomador, _
                                    MotCancelamento, _
                                    Deducoes, _
                                    Itens)


            ' A failed note shows a message and the loop goes on to the next position, unlike the
            ' note loop in BtnConsultarLote_Click.
            If Resposta <> 0 Then
                MsgBox("Erro ao buscar dados da nota: " & ErroRetorno(Resposta))
            Else

                MsgBox("NFSe :" & NumeroNota & " - RPS : " & NumeroRPS & _
                        " Quant. Itens : " & Itens)

                ' With Deducoes = 2 this asks for deductions 0 and 1 of note i. Failing positions
                ' are skipped without a message.
                For PosDeducaoNotaConsulta = 0 To Deducoes - 1

                    Resposta = DecucaoNotaConsultarNotas(i, PosDeducaoNotaConsulta, DeducaoPor, TipoDeducao, CPFCNPJReferencia, _
                            NumeroNFReferencia, ValorTotalReferencia, PercentualDeduzir, ValorDeduzir)
                    If Resposta = 0 Then
                        MsgBox("Deducação " & TipoDeducao & " Valor : " & ValorDeduzir)
                    End If

                Next

                ' Items follow the same scheme: with Itens = 3, item positions 0, 1 and 2 of note
                ' i are read, and failures are skipped.
                For PosItemNotaConsulta = 0 To Itens - 1

                    Resposta = ItemNotaConsultarNotas(i, PosItemNotaConsulta, DiscriminacaoItem, _
                            Quantidade, ValorUnitario, ValorTotal)
                    If Resposta = 0 Then
                        MsgBox("Item: " & DiscriminacaoItem & " Quantidade : " & Quantidade & " Vl. Total : " & ValorTotal)
                    End If

                Next

            End If

            ' Runs after either branch. When the lookup failed, it shows the empty text set at the
            ' top of the pass, unless the library wrote the field anyway.
            MsgBox(RazaoSocialPrestador)

        Next

    End Sub

    ''' <summary>
    ''' Asks the service for the last converted RPS number of one remitter and prestador and shows
    ''' it. Only a 0 status shows anything; any other result ends the click with no message and no
    ''' ErroRetorno call.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Button1.Click

        Dim VarsRPS_CodCidade As Integer
        Dim VarsRPS_CPFCNPJRemetente As String
        Dim VarsRPS_InsMunPrestador As String
        Dim nRetVal As Integer
        Dim nNroUltimoRps As Integer

        Dim varsRPS_HTTPSURL As String
        Dim varsRPS_HTTPSWSDL As String

        varsRPS_HTTPSURL = "http://203.0.113.10/WsNFe2/LoteRps.jws"
        varsRPS_HTTPSWSDL = "http://203.0.113.10/WsNFe2/LoteRps.jws?wsdl"

        setURL( varsRPS_HTTPSURL, _
                varsRPS_HTTPSWSDL )

        ' This handler uses its own remitter and prestador values, not the ones set in the other
        ' handlers.
        VarsRPS_CodCidade = 1219
        VarsRPS_CPFCNPJRemetente = "33444555000190"
        VarsRPS_InsMunPrestador = "0654321"

        ' nNroUltimoRps is filled only through the ByRef parameter. As a fresh local it starts at
        ' 0 on each click.
        nRetVal = ConsultarSeqRps(VarsRPS_CodCidade, VarsRPS_CPFCNPJRemetente, _
                                VarsRPS_InsMunPrestador, nNroUltimoRps)
        If nRetVal = 0 Then
            MsgBox("Número do último RPS convertido:" & nNroUltimoRps)
        End If

    End Sub
End Class
