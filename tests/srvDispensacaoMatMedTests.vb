''' <summary>
''' Chama os metodos web de srvDispensacaoMatMed como o host os chama, em pt-BR como no Web.config,
''' com o stand-in de smart.ucom_invoke_function (stubs/dados.txt) ao lado de DispensacaoWS.dll.
''' </summary>
Public Class srvDispensacaoMatMedTests

    ''' <summary>
    ''' Every query that takes a date and time gets this same moment, so the expected rows and
    ''' counts below hold only for the items the data schedules on 16/12/2026 up to 10:00.
    ''' </summary>
    Private Const Dia As String = "16/12/2026", Hora As String = "10:00"
    ''' <summary>
    ''' The stub keeps its data in Shared fields that are loaded once, so changes made through this
    ''' service (status changes, dispensed quantities, lot stock) carry over to later tests in the
    ''' same run.
    ''' </summary>
    Private ReadOnly servico As New srvDispensacaoMatMed

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
    End Sub

    ''' <summary>
    ''' Reads one column of the first table in row order, turned into text by CStr, so numeric
    ''' columns are compared as strings, e.g. "3" rather than 3.
    ''' </summary>
    Private Shared Function Coluna(ds As DataSet, nome As String) As String()
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(nome))).ToArray
    End Function

    ''' <summary>
    ''' Os itens de getItensPaciente como o app os devolve: so os dispensados, com a quantidade de agora e o lote lido.
    ''' </summary>
    Private Function Dispensados(mtcabid As Integer, ParamArray itens() As (Id As Integer, Qtde As Decimal, Lote As String)) As DataSet
        ' The items due for the prescription in unit 10, all groups, are the rows that each test
        ' trims down to what it dispenses.
        Dim ds = servico.getItensPaciente(mtcabid, 1, Dia, Hora, 10, "TODOS")
        ' Select() returns an array of the rows, so removing rows inside the loop does not disturb
        ' the iteration.
        For Each r In ds.Tables(0).Select()
            Dim item = itens.FirstOrDefault(Function(i) i.Id = CInt(r("MTITEM_ID")))
            ' An item that is not listed yields the default tuple, whose Lote is Nothing; e.g.
            ' Dispensados(1001, (2, 2D, "LH100")) keeps item 2 and drops item 1.
            If item.Lote Is Nothing Then
                ds.Tables(0).Rows.Remove(r)
            Else
                ' This overwrites the row's dispensed quantity with the amount for this
                ' dispensation alone, not a running total.
                r("MTITEM_QTDEDISP") = item.Qtde
                r("LOTE_HOSP") = item.Lote
            End If
        Next
        Return ds
    End Function

    <Fact>
    Public Sub getDataHora_DaDataEHoraDoServidor()
        ' The string has no seconds and uses ';' between date and time, so the parsed time can
        ' trail Date.Now by up to a minute; the two-minute range covers that plus run time.
        Dim dataHora = Date.ParseExact(servico.getDataHora(), "dd/MM/yyyy;HH:mm", Nothing)
        Assert.InRange(Date.Now - dataHora, TimeSpan.Zero, TimeSpan.FromMinutes(2))
    End Sub

    <Fact>
    Public Sub getTipoDispensacao_ListaOsTipos()
        Assert.Equal({"PACIENTE", "RESSUPRIMENTO", "CONSUMO C.CUSTO"}, Coluna(servico.getTipoDispensacao(), "TIPO_DISPENSACAO"))
    End Sub

    <Fact>
    Public Sub getImpressora_ListaAsImpressorasESair()
        Assert.Equal({"IMPRESSORA 1", "IMPRESSORA 2", "SAIR"}, Coluna(servico.getImpressora(1), "IMPRESSORA"))
    End Sub

    <Fact>
    Public Sub getUsuario_DaLoginENomeDaMatricula()
        Dim usuario = servico.getUsuario("123")
        Assert.Equal({"jsilva"}, Coluna(usuario, "USUARIO_IDENT"))
        Assert.Equal({"JOSE DA SILVA"}, Coluna(usuario, "USUARIO_NOME"))
    End Sub

    <Fact>
    Public Sub getUsuario_MatriculaDesconhecidaEFalha()
        ' The stub answers an unknown registration with an error text; the service must turn it
        ' into an exception whose message still names 999.
        Assert.Contains("999", Assert.ThrowsAny(Of Exception)(Function() servico.getUsuario("999")).Message)
    End Sub

    <Fact>
    Public Sub getAlmoxarifado_ListaOsDoUsuario()
        Assert.Equal({"FARMACIA CENTRAL", "FARMACIA SATELITE"}, Coluna(servico.getAlmoxarifado("jsilva"), "ALMOX_DESC"))
    End Sub

    <Fact>
    Public Sub getUnidades_ContaPacientesComItensNoHorario()
        Assert.Equal({"10", "UTI ADULTO", "2"}, servico.getUnidades("1", Dia, Hora, "PACIENTE").Tables(0).Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub getPacientes_ListaLiberadosEEmSeparacaoPorQuartoLeito()
        ' 2001 comes before 1001 because the list is sorted by room and bed, not by id.
        Assert.Equal({"2001", "1001"}, Coluna(servico.getPacientes(1, 10, Dia, Hora, "TODOS"), "MTCAB_ID"))
    End Sub

    Private Function PacientesDaUnidade20() As String()
        Return Coluna(servico.getPacientes(1, 20, Dia, Hora, "TODOS"), "MTCAB_ID")
    End Function

    <Fact>
    Public Sub setBloqueiaPaciente_PoeEmSeparacao()
        ' A prescription shows in the unit 20 list only with status 2 or 3 and items due; blocking
        ' sets status 3, so the first check assumes nothing earlier in the run changed 3001.
        Assert.DoesNotContain("3001", PacientesDaUnidade20())
        Assert.Equal("", servico.setBloqueiaPaciente(3001))
        Assert.Contains("3001", PacientesDaUnidade20())
    End Sub

    <Fact>
    Public Sub setLiberaPaciente_Libera()
        Assert.DoesNotContain("4001", PacientesDaUnidade20())
        Assert.Equal("", servico.setLiberaPaciente(4001))
        Assert.Contains("4001", PacientesDaUnidade20())
        ' An unknown prescription comes back as a returned message naming it, not as an exception.
        Assert.Contains("9001", servico.setLiberaPaciente(9001))
    End Sub

    <Fact>
    Public Sub getGrupoItem_ContaItensDevidosPorGrupo()
        Dim grupos = servico.getGrupoItem(1001, 1, Dia, Hora, 10)
        Assert.Equal({"TODOS", "NORMAL", "MATERIAL"}, Coluna(grupos, "GRUPO"))
        Assert.Equal({"3", "2", "1"}, Coluna(grupos, "QTDE_ITENS"))
    End Sub

    <Fact>
    Public Sub getItensPaciente_ListaItensDevidosDoAlmoxarifadoPorLocalizacao()
        IO.File.Delete("C:\LOG\Teste.txt")
        Dim itens = servico.getItensPaciente(1001, 1, Dia, Hora, 10, "TODOS")
        Assert.DoesNotContain("DIPIRONA", IO.File.ReadAllText("C:\LOG\Teste.txt"))
        ' Item 2 comes before item 1 because rows are sorted by the product's storage location.
        Assert.Equal({"2", "1"}, Coluna(itens, "MTITEM_ID"))
        Assert.Equal({"DIPIRONA 500MG", "SERINGA 5ML"}, Coluna(itens, "PRODE_DESC"))
        Assert.Equal({"16/12/2026 08:00:00", "16/12/2026 08:00:00"}, Coluna(itens, "DATAHORA_APRAZ"))
        Assert.Equal({"16/12/2026 08:00:00", "16/12/2026 08:00:00"}, Coluna(itens, "MTITEM_HORARIO"))
        Assert.Equal({"7"}, Coluna(servico.getItensPaciente(2001, 1, Dia, Hora, 10, "MATERIAL"), "MTITEM_ID"))
    End Sub

    <Fact>
    Public Sub getValidaCodigoBarras_DaLoteEEstoqueDoAlmoxarifado()
        Dim produto = servico.getValidaCodigoBarras(1, "7891000300011", 1)
        Assert.Equal({"P300", "31/01/2027", "LF300", "LH300"}, {produto.codigo, produto.dataValidade, produto.loteFornecedor, produto.loteHospital})
        Assert.Equal(10.0, produto.qtdeEstoque)
        Assert.ThrowsAny(Of Exception)(Function() servico.getValidaCodigoBarras(1, "7891000300011", 2))
    End Sub

    <Fact>
    Public Sub setFinalizarDispensacao_DispensaOQueOLoteTem()
        ' LH100 covers item 6's single unit, but LH200 holds fewer than 3, so only item 7 gets a
        ' refusal message.
        Dim resposta = servico.setFinalizarDispensacao(Dispensados(2001, (6, 1D, "LH100"), (7, 3D, "LH200")), "jsilva")
        Assert.Equal({"6", "7"}, Coluna(resposta, "MTITEM_ID"))
        Dim mensagens = Coluna(resposta, "MENSAGEM")
        Assert.Equal("", mensagens(0))
        Assert.Contains("estoque do lote LH200", mensagens(1))
        Assert.Equal(49.0, servico.getValidaCodigoBarras(1, "7891000100017", 1).qtdeEstoque)
        ' Item 6 is still due after 1 unit, and its dispensed quantity now reads "1".
        Assert.Equal({"1"}, Coluna(servico.getItensPaciente(2001, 1, Dia, Hora, 10, "NORMAL"), "MTITEM_QTDEDISP"))
    End Sub

    <Fact>
    Public Sub setFinalizarDispensacao_RecusaLoteDeOutroProdutoQuantidadeAlemDaPrescritaEUsuarioDesconhecido()
        Dim ds = Dispensados(2001, (6, 10D, "LH100"), (8, 1D, "LH100"))
        Dim mensagens = Coluna(servico.setFinalizarDispensacao(ds, "jsilva"), "MENSAGEM")
        Assert.Contains("alem da prescrita", mensagens(0))
        Assert.Contains("nao e do produto P300", mensagens(1))
        Assert.Contains("ninguem", Assert.ThrowsAny(Of Exception)(Function() servico.setFinalizarDispensacao(ds, "ninguem")).Message)
    End Sub

    <Fact>
    Public Sub setGeraEtiqueta_EscreveEtiquetaEplNaImpressora()
        Dim ds = Dispensados(1001, (2, 2D, "LH100"), (1, 1D, "LH200"))
        Assert.Equal("", servico.setGeraEtiqueta("IMPRESSORA 2", "UTI ADULTO", "P0001", "MARIA SOUZA", "102-A", ds))
        Dim linhas = IO.File.ReadAllLines("impressora2.epl")
        Assert.Equal("N", linhas.First)
        Assert.Contains("B20,130,0,1,2,4,60,B,""P0001""", linhas)
        ' After the six header lines, each kept row prints its quantity and description 25 dots
        ' lower than the one before (230, 255); P1 then prints a single label.
        Assert.Equal({"A20,230,0,2,1,1,N,""2 DIPIRONA 500MG""", "A20,255,0,2,1,1,N,""1 SERINGA 5ML""", "P1"}, linhas.Skip(6))
    End Sub

    <Fact>
    Public Sub setGeraEtiqueta_ImpressoraSemConfiguracaoOuCaminhoInvalidoDaMensagem()
        Dim ds = Dispensados(1001, (2, 2D, "LH100"))
        Assert.Contains("SAIR", servico.setGeraEtiqueta("SAIR", "UTI ADULTO", "P0001", "MARIA SOUZA", "102-A", ds))
        ' Any non-empty message passes for a printer whose output cannot be written.
        Assert.NotEqual("", servico.setGeraEtiqueta("IMPRESSORA 1", "UTI ADULTO", "P0001", "MARIA SOUZA", "102-A", ds))
    End Sub

End Class
