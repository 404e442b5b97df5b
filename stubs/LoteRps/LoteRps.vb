''' <summary>
''' Stand-in for the municipal service /WsNFe2/LoteRps.jws, which can't be had here. It listens on
''' 127.0.0.1 at the port given first on its command line and keeps its lots in the XML store file
''' named second, which it creates when missing and which can be prepared by hand.
''' Requests are the XML documents that the dms_nfse stand-in posts, named after the library call.
''' Answers are plain text, a line a record: the record's kind, then its fields, separated by tabs.
''' A request it can't serve is answered with a RECUSA record that gives the reason.
''' </summary>
Module LoteRps

    Private Loja As XDocument
    Private Arquivo As String
    Private ReadOnly Invariante As CultureInfo = CultureInfo.InvariantCulture

    Sub Main(ByVal args() As String)
        Arquivo = args(1)
        Loja = If(IO.File.Exists(Arquivo), XDocument.Load(Arquivo), New XDocument(<Lotes/>))
        Dim ouvinte As New HttpListener()
        ouvinte.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        ouvinte.Start()
        Console.WriteLine("LoteRps em 127.0.0.1:" & args(0) & ", lotes em " & Arquivo)
        Do
            Dim contexto = ouvinte.GetContext()
            Dim resposta As String
            Try
                resposta = Atender(XElement.Load(contexto.Request.InputStream))
            Catch ex As Exception
                resposta = Linha("RECUSA", ex.Message)
            End Try
            Dim bytes = Text.Encoding.UTF8.GetBytes(resposta)
            contexto.Response.ContentType = "text/plain; charset=utf-8"
            contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
            contexto.Response.Close()
        Loop
    End Sub

    Private Function Atender(ByVal pedido As XElement) As String
        Select Case pedido.Name.LocalName
            Case "EnviarDeclaracao"
                Return ReceberLote(pedido)
            Case "ConsultarLote"
                Dim lote = Lotes(pedido).FirstOrDefault(Function(l) l.@NumeroLote = pedido.<NumeroLote>.Value)
                If lote Is Nothing Then
                    Return Linha("RECUSA", "Lote " & pedido.<NumeroLote>.Value & " não encontrado para o remetente " & _
                                 pedido.<CPFCNPJRemetente>.Value)
                End If
                Return Resposta(lote)
            Case "ConsultarNotas"
                Return ConsultarNotas(pedido)
            Case "ConsultarSeqRps"
                Return Linha("SEQ", Notas(pedido).Select(Function(r) CInt(r.<NumeroRPS>.Value)).DefaultIfEmpty(0).Max())
        End Select
        Return Linha("RECUSA", "Operação desconhecida: " & pedido.Name.LocalName)
    End Function

    ''' <summary>
    ''' The lots of the request's sender; all of them when the request names none.
    ''' </summary>
    Private Function Lotes(Optional ByVal pedido As XElement = Nothing) As IEnumerable(Of XElement)
        Return Loja.Root.<Lote>.Where(Function(l) pedido Is Nothing OrElse _
                                          l.<CPFCNPJRemetente>.Value = pedido.<CPFCNPJRemetente>.Value)
    End Function

    ''' <summary>
    ''' The invoices of the request's sender and provider.
    ''' </summary>
    Private Function Notas(ByVal pedido As XElement) As IEnumerable(Of XElement)
        Return Lotes(pedido).<RPS>.Where(Function(r) r.<InscricaoMunicipalPrestador>.Value = _
                                             pedido.<InscricaoMunicipalPrestador>.Value)
    End Function

    ''' <summary>
    ''' Processes a lot when it arrives, whatever its Assincrono flag says, and stores it. Each
    ''' receipt becomes an invoice with its provider's next number, unless that provider already
    ''' converted a receipt of that number. A deduction by percentage deducts that percentage of its
    ''' reference value.
    ''' </summary>
    Private Function ReceberLote(ByVal pedido As XElement) As String
        Dim inicio = DateTime.Now
        Dim lote = <Lote NumeroLote=<%= Lotes().Select(Function(l) CInt(l.@NumeroLote)).DefaultIfEmpty(0).Max() + 1 %>
                       DataEnvioLote=<%= inicio.ToString("dd/MM/yyyy HH:mm:ss", Invariante) %>>
                       <%= pedido.<CodCidade> %><%= pedido.<CPFCNPJRemetente> %>
                       <%= pedido.<RazaoSocialRemetente> %><%= pedido.<DocAssinatura> %>
                   </Lote>
        For Each rps In pedido.<RPS>
            Dim prestador = rps.<InscricaoMunicipalPrestador>.Value
            Dim convertidas = Lotes().<RPS>.Concat(lote.<RPS>) _
                .Where(Function(r) r.<InscricaoMunicipalPrestador>.Value = prestador).ToList()
            If convertidas.Any(Function(r) CInt(r.<NumeroRPS>.Value) = CInt(rps.<NumeroRPS>.Value)) Then
                lote.Add(Ocorrencia("Erro", 201, "RPS já convertido em NFS-e por este prestador", rps))
                Continue For
            End If
            For Each item In rps.<Item>
                If Math.Abs(Numero(item.<Quantidade>.Value) * Numero(item.<ValorUnitario>.Value) - _
                            Numero(item.<ValorTotal>.Value)) > 0.005 Then
                    lote.Add(Ocorrencia("Alerta", 301, "Valor total do item " & item.<DiscriminacaoServico>.Value & _
                                        " difere de quantidade x valor unitário", rps))
                End If
            Next
            Dim nota = convertidas.Select(Function(r) CInt(r.@NumeroNota)).DefaultIfEmpty(0).Max() + 1
            Dim convertida = New XElement(rps)
            For Each deducao In convertida.<Deducao>.Where(Function(d) d.<DeducaoPor>.Value = "Percentual")
                deducao.<ValorDeduzir>.Value = (Numero(deducao.<ValorTotalReferencia>.Value) * _
                                                Numero(deducao.<PercentualDeduzir>.Value) / 100).ToString(Invariante)
            Next
            convertida.@NumeroNota = nota
            convertida.@CodigoVerificacao = CodigoVerificacao(prestador, nota, rps.<SerieRPS>.Value, _
                                                              rps.<NumeroRPS>.Value, rps.<DataEmissaoRPS>.Value)
            lote.Add(convertida)
        Next
        lote.Add(New XAttribute("TempoProcessamento", (DateTime.Now - inicio).ToString("c", Invariante)))
        Loja.Root.Add(lote)
        Loja.Save(Arquivo)
        Return Resposta(lote)
    End Function

    Private Function Ocorrencia(ByVal tipo As String, ByVal codigo As Integer, ByVal descricao As String, _
                                ByVal rps As XElement) As XElement
        Return New XElement(tipo, New XAttribute("Codigo", codigo), New XAttribute("Descricao", descricao), _
                            New XAttribute("InscricaoPrestador", rps.<InscricaoMunicipalPrestador>.Value), _
                            New XAttribute("SerieRPS", rps.<SerieRPS>.Value), _
                            New XAttribute("NumeroRPS", rps.<NumeroRPS>.Value), _
                            New XAttribute("DataEmissaoRPS", rps.<DataEmissaoRPS>.Value), _
                            New XAttribute("RazaoSocialPrestador", rps.<RazaoSocialPrestador>.Value))
    End Function

    Private Function CodigoVerificacao(ByVal ParamArray partes() As Object) As String
        Using md5 = Security.Cryptography.MD5.Create()
            Dim hash = md5.ComputeHash(Text.Encoding.UTF8.GetBytes(String.Join("|", partes)))
            Return BitConverter.ToString(hash, 0, 4).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' A lot's status, with the totals of its invoices' items and deductions, then its errors and
    ''' alerts, then its invoices.
    ''' </summary>
    Private Function Resposta(ByVal lote As XElement) As String
        Dim texto = Linha("LOTE", If(lote.<Erro>.Any(), "false", "true"), lote.@NumeroLote, lote.<RPS>.Count(), _
                          Soma(lote.<RPS>.<Item>.<ValorTotal>), Soma(lote.<RPS>.<Deducao>.<ValorDeduzir>), _
                          lote.@DataEnvioLote, lote.@TempoProcessamento)
        For Each o In lote.Elements().Where(Function(e) e.Name = "Erro" OrElse e.Name = "Alerta")
            texto &= Linha(o.Name.LocalName.ToUpperInvariant(), o.@Codigo, o.@Descricao, o.@InscricaoPrestador, _
                           o.@SerieRPS, o.@NumeroRPS, o.@DataEmissaoRPS, o.@RazaoSocialPrestador)
        Next
        For Each rps In lote.<RPS>
            texto &= Linha("NFSE", rps.<InscricaoMunicipalPrestador>.Value, rps.@NumeroNota, rps.@CodigoVerificacao, _
                           rps.<SerieRPS>.Value, rps.<NumeroRPS>.Value, rps.<DataEmissaoRPS>.Value, _
                           rps.<RazaoSocialPrestador>.Value, rps.<TipoRecolhimento>.Value, _
                           Soma(rps.<Deducao>.<ValorDeduzir>), Soma(rps.<Item>.<ValorTotal>), _
                           rps.<AliquotaAtividade>.Value)
        Next
        Return texto
    End Function

    ''' <summary>
    ''' The invoices of the sender and provider whose receipt was issued in the period, each with
    ''' every receipt field in the order of the request, then its deductions and items.
    ''' </summary>
    Private Function ConsultarNotas(ByVal pedido As XElement) As String
        Dim inicio = Data(pedido.<DataInicio>.Value)
        Dim termino = Data(pedido.<DataTermino>.Value)
        Dim texto = Linha("NOTAS")
        For Each rps In Notas(pedido)
            Dim emissao = Data(rps.<DataEmissaoRPS>.Value)
            If emissao < inicio OrElse emissao > termino Then Continue For
            Dim lote = rps.Parent
            texto &= Linha({"NOTA", rps.@NumeroNota, lote.@DataEnvioLote, lote.@NumeroLote, rps.@CodigoVerificacao, _
                            lote.<DocAssinatura>.Value}.Concat(Valores(rps, CamposRPS)).ToArray())
            For Each deducao In rps.<Deducao>
                texto &= Linha({"DEDUCAO"}.Concat(Valores(deducao, CamposDeducao)).ToArray())
            Next
            For Each item In rps.<Item>
                texto &= Linha({"ITEM"}.Concat(Valores(item, CamposItem)).ToArray())
            Next
        Next
        Return texto
    End Function

    ''' <summary>
    ''' The fields of a receipt, a deduction and an item, in the order of the library's calls.
    ''' </summary>
    Private ReadOnly CamposRPS() As String = { _
        "InscricaoMunicipalPrestador", "RazaoSocialPrestador", "TipoRPS", "SerieRPS", "NumeroRPS", _
        "DataEmissaoRPS", "SituacaoRPS", "SerieRPSSubstituido", "NumeroRPSSubstituido", "NumeroNFSeSubstituida", _
        "DataEmissaoNFSeSubstituida", "SeriePrestacao", "InscricaoMunicipalTomador", "CPFCNPJTomador", _
        "RazaoSocialTomador", "TipoLogradouroTomador", "LogradouroTomador", "NumeroEnderecoTomador", _
        "TipoBairroTomador", "BairroTomador", "CidadeTomador", "CidadeTomadorDescricao", "CEPTomador", _
        "EmailTomador", "CodigoAtividade", "AliquotaAtividade", "TipoRecolhimento", "MunicipioPrestacao", _
        "MunicipioPrestacaoDescricao", "Operacao", "Tributacao", "ValorPIS", "ValorCOFINS", "ValorINSS", _
        "ValorIR", "ValorCSLL", "AliquotaPIS", "AliquotaCOFINS", "AliquotaINSS", "AliquotaIR", "AliquotaCSLL", _
        "DescricaoRPS", "DDDPrestador", "TelefonePrestador", "DDDTomador", "TelefoneTomador", "MotCancelamento"}
    Private ReadOnly CamposDeducao() As String = {"DeducaoPor", "TipoDeducao", "CPFCNPJReferencia", _
        "NumeroNFReferencia", "ValorTotalReferencia", "PercentualDeduzir", "ValorDeduzir"}
    Private ReadOnly CamposItem() As String = {"DiscriminacaoServico", "Quantidade", "ValorUnitario", "ValorTotal"}

    Private Function Valores(ByVal elemento As XElement, ByVal campos() As String) As IEnumerable(Of String)
        Return campos.Select(Function(c) CStr(elemento.Element(c)))
    End Function

    ''' <summary>
    ''' The day of a day/month/year date, with or without its time.
    ''' </summary>
    Private Function Data(ByVal texto As String) As DateTime
        Return DateTime.ParseExact(texto.Split(" "c)(0), "dd/MM/yyyy", Invariante)
    End Function

    Private Function Numero(ByVal texto As String) As Double
        Return Double.Parse(texto, Invariante)
    End Function

    Private Function Soma(ByVal valores As IEnumerable(Of XElement)) As Double
        Return valores.Sum(Function(v) Numero(v.Value))
    End Function

    Private Function Linha(ByVal ParamArray campos() As Object) As String
        Return String.Join(vbTab, campos.Select(Function(c) Convert.ToString(c, Invariante) _
                                                    .Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " "))) & vbLf
    End Function

End Module
