<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test a job through Form1's own buttons, then the error paths and branches they rest on.
''' Lotes.xml is a store prepared by hand; Nothing starts the service with an empty store.
''' </summary>
Public Class Jobs

    ''' <summary>
    ''' Each click of BtnEnviar shows this message first, before any line built from the service's
    ''' answer.
    ''' </summary>
    Private Const Diretorio = "Os arquivos XML gerados serão gravados em c:\tmp"

    <Fact>
    Public Sub ProgramOpensFormWithItsFourButtons()
        ' The program's entry point must be declared on Form1, so starting the program opens this
        ' form.
        Assert.Equal(GetType(Form1), GetType(Form1).Assembly.EntryPoint.DeclaringType)
        Using form As New Form1()
            form.Show()
            Assert.Equal({"Enviar Declaracao", "Consultar Lote", "Consultar Nota", "Consulta Sequencial Rps"}, _
                         {"BtnEnviar", "BtnConsultarLote", "BtnConsultarNota", "Button1"}.Select(Function(b) form.Controls(b).Text))
        End Using
    End Sub

    <Fact>
    Public Sub EnviarDeclaracaoSendsTheLotWritesItsXmlAndShowsItsInvoice()
        Dim xmls = New IO.DirectoryInfo("/tmp")
        ' Old remittance files are removed so that Single() below finds only the file this send
        ' writes.
        For Each antigo In xmls.GetFiles("Remessa-*.xml")
            antigo.Delete()
        Next
        ' The service numbers a new lot one above the highest lot in its store, and a new invoice
        ' one above the highest note its provider already has.
        Using New Servico("Lotes.xml")
            Assert.Equal({Diretorio, _
                          "Sucesso true  Lote Gerado  8836  Notas Processadas  1 Erros  0", _
                          "RPS Processado 20 - Data Emissao =01/08/2009 15:30:00 NFE Gerada 4"}, _
                         Clicar("BtnEnviar"))
        End Using
        Dim xml = XElement.Load(xmls.GetFiles("Remessa-*.xml").Single().FullName)
        Assert.Equal("20", xml.<RPS>.<NumeroRPS>.Value)
        Assert.Equal("160", xml.<RPS>.<Item>.<ValorTotal>.Value)
        Assert.Equal("5", xml.<RPS>.<Deducao>.<PercentualDeduzir>.Value)
    End Sub

    ''' <summary>
    ''' On an empty store the first send converts receipt 20 and shows three messages, which Skip(3)
    ''' drops. The second send lands in lot 2 and meets a receipt of the same number and provider.
    ''' It gets error 201 instead of an invoice, and any Erro in a lot makes its status false.
    ''' </summary>
    <Fact>
    Public Sub EnviarDeclaracaoTwiceGivesTheReceiptsErrorAndNoInvoice()
        Using New Servico(Nothing)
            Dim mensagens = Clicar("BtnEnviar", "BtnEnviar")
            Assert.Equal({Diretorio, _
                          "Sucesso false  Lote Gerado  2  Notas Processadas  0 Erros  1", _
                          "Erro RPS 20 - Cod. Erro =201 Descricao RPS já convertido em NFS-e por este prestador"}, _
                         mensagens.Skip(3))
        End Using
    End Sub

    <Fact>
    Public Sub EnviarDeclaracaoWithNoServiceShowsWhy()
        ' PortaLivre stops its listener before returning, so nothing listens on this port while
        ' the library is pointed at it and the send cannot connect.
        Dim porta = Servico.PortaLivre()
        Assert.Equal({Diretorio, "Erro ao Enviar Declaração. Descrição  O serviço não respondeu: http://127.0.0.1:" & _
                                 porta & "/WsNFe2/LoteRps.jws: Couldn't connect to server"}, _
                     Clicar("BtnEnviar"))
    End Sub

    <Fact>
    Public Sub ConsultarLoteShowsTheLotItsErrorsAlertsAndInvoices()
        Using New Servico("Lotes.xml")
            ' The service lists a lot's errors first, then its alerts, then its invoices, and the
            ' form shows them in that order.
            Assert.Equal({" Lote : 8834 - Qtd. Notas Processadas : 1 Erros : 1 cpf=11222333000181", _
                          "Erro : 201 - RPS já convertido em NFS-e por este prestador RPS: 5", _
                          "Alerta :301 - Valor total do item Obra difere de quantidade x valor unitário RPS: = 6", _
                          "Numero Nota  3 - Numero RPS  6"}, _
                         Clicar("BtnConsultarLote"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultarLoteOfAMissingLotShowsTheServicesReason()
        Using New Servico(Nothing)
            ' With an empty store the service answers with a RECUSA record, and its reason appears
            ' after the form's own prefix.
            Assert.Equal({"Erro ao consultar lote. Descrição O serviço recusou o pedido: " & _
                          "Lote 8834 não encontrado para o remetente 11222333000181"}, _
                         Clicar("BtnConsultarLote"))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultarNotaShowsTheNotesOfThePeriodWithDeductionsAndItems()
        ' The send comes first so the store holds a note issued in the queried period. Its three
        ' messages are skipped.
        Using New Servico("Lotes.xml")
            Assert.Equal({"Foram recebidas 1 notas na Consulta", _
                          "NFSe :4 - RPS : 20 Quant. Itens : 1", _
                          "Deducação Despesas com Materiais Valor : 5", _
                          "Item: Serviço ... Quantidade : 4 Vl. Total : 160", _
                          "PRESTADOR TESTE S.A."}, _
                         Clicar("BtnEnviar", "BtnConsultarNota").Skip(3))
        End Using
    End Sub

    <Fact>
    Public Sub ConsultarNotaWithNoNoteInThePeriodShowsNone()
        Using New Servico("Lotes.xml")
            ' Without a send, the store holds no note of this sender and provider issued in the
            ' queried period.
            Assert.Equal({"Foram recebidas 0 notas na Consulta"}, Clicar("BtnConsultarNota"))
        End Using
    End Sub

    ''' <summary>
    ''' The service gives the provider's highest converted receipt number, or 0 when it has none.
    ''' </summary>
    <Theory>
    <InlineData("Lotes.xml", 12)>
    <InlineData(Nothing, 0)>
    Public Sub ConsultaSequencialRpsShowsTheProvidersHighestReceipt(ByVal dados As String, ByVal numero As Integer)
        Using New Servico(dados)
            Assert.Equal({"Número do último RPS convertido:" & numero}, Clicar("Button1"))
        End Using
    End Sub

End Class
