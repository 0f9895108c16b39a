' STAND-IN for smart.ucom_invoke_function, the hospital system's own component, which can't be had here.
' The service finds it unchanged through CreateObject("smart.ucom_invoke_function"): it Adds "metodo" and the
' parameters, calls Invoke and reads the answers with Get. Invoke computes each answer from dados.txt, loaded once
' and kept in memory, so that what one call changes shows in later calls. Lists: fields joined by "|", rows ended by "§".

''' <summary>
''' Stand-in for the hospital system's component, answering from dados.txt.
''' </summary>
<ProgId("smart.ucom_invoke_function")>
Public Class ucom_invoke_function

    Private Class Usuario
        Public Matricula, Login, Nome As String, Almoxarifados As String()
    End Class

    Private Class Prescricao
        Public Id, Passagem, Paciente, Profissional, QuartoLeito, CenCusto As String, Status As Integer
    End Class

    Private Class Item
        Public Prescricao As Prescricao, Id, Produto, Almox, Grupo As String, Horario As Date, Qtde, QtdeDisp As Double
    End Class

    Private Class Produto
        Public Descricao, Apresentacao, Localizacao As String
    End Class

    Private Class Lote
        Public CodBarras, Produto, Almox, LoteHosp, LoteForn, Validade As String, Estoque As Double
    End Class

    Private Const FormatoData As String = "dd/MM/yyyy HH:mm"
    Private Shared ReadOnly trava As New Object
    Private Shared ReadOnly usuarios As New List(Of Usuario), prescricoes As New List(Of Prescricao)
    Private Shared ReadOnly itens As New List(Of Item), lotes As New List(Of Lote)
    Private Shared ReadOnly almoxarifados As New Dictionary(Of String, String), centros As New Dictionary(Of String, String)
    Private Shared ReadOnly produtos As New Dictionary(Of String, Produto)

    Private ReadOnly entrada As New Dictionary(Of String, String), saida As New Dictionary(Of String, String)

    Shared Sub New()
        Dim inv = CultureInfo.InvariantCulture
        Dim arquivo = Path.Combine(Path.GetDirectoryName(GetType(ucom_invoke_function).Assembly.Location), "dados.txt")
        For Each linha In File.ReadAllLines(arquivo)
            Dim c = linha.Split("|"c)
            Select Case c(0)
                Case "USUARIO" : usuarios.Add(New Usuario With {.Matricula = c(1), .Login = c(2), .Nome = c(3), .Almoxarifados = c(4).Split(","c)})
                Case "ALMOXARIFADO" : almoxarifados.Add(c(1), c(2))
                Case "CENTRO_CUSTO" : centros.Add(c(1), c(2))
                Case "PRESCRICAO" : prescricoes.Add(New Prescricao With {.Id = c(1), .Passagem = c(2), .Paciente = c(3), .Profissional = c(4), .QuartoLeito = c(5), .CenCusto = c(6), .Status = CInt(c(7))})
                Case "ITEM" : itens.Add(New Item With {.Prescricao = prescricoes.Find(Function(p) p.Id = c(1)), .Id = c(2), .Horario = Date.ParseExact(c(3), FormatoData, inv),
                                                       .Qtde = Double.Parse(c(4), inv), .QtdeDisp = Double.Parse(c(5), inv), .Produto = c(6), .Almox = c(7), .Grupo = c(8)})
                Case "PRODUTO" : produtos.Add(c(1), New Produto With {.Descricao = c(2), .Apresentacao = c(3), .Localizacao = c(4)})
                Case "LOTE" : lotes.Add(New Lote With {.CodBarras = c(1), .Produto = c(2), .Almox = c(3), .LoteHosp = c(4), .LoteForn = c(5), .Validade = c(6), .Estoque = Double.Parse(c(7), inv)})
            End Select
        Next
    End Sub

    Public Sub Add(ByVal nome As String, ByVal valor As String)
        entrada(nome) = valor
    End Sub

    Public Function [Get](ByVal nome As String) As String
        Return Valor(saida, nome)
    End Function

    Public Sub Invoke(ByVal funcao As String, ByVal biblioteca As String)
        SyncLock trava
            saida.Clear()
            saida("msgErro") = Executa(Param("metodo"))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Answers the metodo into saida; returns msgErro, "" when it worked.
    ''' </summary>
    Private Function Executa(ByVal metodo As String) As String
        Dim p As Prescricao = prescricoes.Find(Function(x) x.Id = Param("num") & Param("serie"))
        If p Is Nothing AndAlso Param("serie") <> "" Then Return "Prescricao nao encontrada: " & Param("num") & Param("serie")
        Select Case metodo
            Case "getUsuario"
                Dim u = usuarios.Find(Function(x) x.Matricula = Param("matricula"))
                If u Is Nothing Then Return "Matricula nao cadastrada: " & Param("matricula")
                saida("login") = u.Login
                saida("nome") = u.Nome
            Case "getAlmoxarifado"
                Dim u = usuarios.Find(Function(x) x.Login = Param("login"))
                If u Is Nothing Then Return "Usuario nao cadastrado: " & Param("login")
                saida("lstAlmoxarifados") = Lista(From a In almoxarifados Where u.Almoxarifados.Contains(a.Key) Select a.Key & "|" & a.Value)
            Case "getUnidades"
                saida("lstUnidades") = Lista(From c In centros Let n = Pacientes(c.Key, "TODOS").Count() Where n > 0 Select c.Key & "|" & c.Value & "|" & n)
            Case "getPacientes"
                saida("lstPacientes") = Lista(From x In Pacientes(Param("codUnidade"), Param("grupo")) Order By x.QuartoLeito
                                              Select String.Join("|", x.Id, x.Paciente, x.Profissional, x.QuartoLeito, x.Passagem))
            Case "setBloqueiaPaciente", "setLiberaPaciente"
                p.Status = If(metodo = "setBloqueiaPaciente", 3, 2)
            Case "getGrupoItem"
                saida("lstGrupoItem") = Lista(From g In {"TODOS", "NORMAL", "MATERIAL", "CONTROLADO", "DIETA"} Let n = Devidos(p, g).Count() Where n > 0 Select g & "|" & n)
            Case "getItensPaciente"
                saida("lstPacientes") = Lista(From i In Devidos(p, Param("grupo")) Where p.CenCusto = Param("codUnidade") Let d = produtos(i.Produto) Order By d.Localizacao
                                              Select String.Join("|", p.Id, i.Id, i.Horario.ToString(FormatoData), i.Qtde, i.QtdeDisp, i.Produto, i.Almox, p.CenCusto, d.Descricao, d.Localizacao, d.Apresentacao))
            Case "getValidaCodigoBarras"
                Dim l = lotes.Find(Function(x) x.CodBarras = Param("codBarras") AndAlso x.Almox = Param("codAlmox"))
                If l Is Nothing Then Return "Codigo de barras nao encontrado no almoxarifado " & Param("codAlmox") & ": " & Param("codBarras")
                saida("produto") = String.Join("|", l.Produto, l.Validade, l.LoteForn, l.Estoque, l.LoteHosp)
            Case "setFinalizarDispensacao"
                If Not usuarios.Exists(Function(x) x.Login = Param("login")) Then Return "Usuario nao cadastrado: " & Param("login")
                saida("lstItens") = ""
                For Each linha In Param("lstItens").Split({"§"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim c = linha.Split("|"c)
                    saida("lstItens") &= c(1) & "|" & Dispensa(c) & "§"
                Next
            Case Else
                Return "Metodo desconhecido: " & metodo
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The prescription's items due: from the warehouse codAlmox (any, when not given), at a time on data up to hora,
    ''' with less dispensed than prescribed, in the group (TODOS is every group).
    ''' </summary>
    Private Function Devidos(ByVal p As Prescricao, ByVal grupo As String) As IEnumerable(Of Item)
        Dim limite = Date.ParseExact(Param("data") & " " & Param("hora"), FormatoData, CultureInfo.InvariantCulture)
        Return From i In itens Where i.Prescricao Is p AndAlso (Param("codAlmox") = "" OrElse i.Almox = Param("codAlmox")) AndAlso
                                     i.Horario.Date = limite.Date AndAlso i.Horario <= limite AndAlso i.QtdeDisp < i.Qtde AndAlso
                                     (grupo = "TODOS" OrElse i.Grupo = grupo)
    End Function

    ''' <summary>
    ''' Prescriptions of the cost centre, released (2) or being separated (3), that have items due.
    ''' </summary>
    Private Function Pacientes(ByVal cenCusto As String, ByVal grupo As String) As IEnumerable(Of Prescricao)
        Return From x In prescricoes Where x.CenCusto = cenCusto AndAlso (x.Status = 2 OrElse x.Status = 3) AndAlso Devidos(x, grupo).Any()
    End Function

    ''' <summary>
    ''' Dispenses one item, MTCAB_ID|MTITEM_ID|PROD_COD|ALMOX_COD|quantity now|LOTE_HOSP: returns why it is refused, or ""
    ''' when the quantity was added to what was dispensed and taken off the lot's stock.
    ''' </summary>
    Private Shared Function Dispensa(ByVal c As String()) As String
        Dim qtde = CDbl(c(4))
        Dim item = itens.Find(Function(i) i.Prescricao.Id = c(0) AndAlso i.Id = c(1))
        Dim l = lotes.Find(Function(x) x.LoteHosp = c(5) AndAlso x.Produto = c(2) AndAlso x.Almox = c(3))
        If item Is Nothing Then Return "Item " & c(1) & " nao encontrado na prescricao " & c(0)
        If l Is Nothing Then Return "Lote " & c(5) & " nao e do produto " & c(2) & " no almoxarifado " & c(3)
        If qtde > l.Estoque Then Return "Quantidade maior que o estoque do lote " & c(5) & ": " & l.Estoque
        If item.QtdeDisp + qtde > item.Qtde Then Return "Quantidade alem da prescrita: faltam " & (item.Qtde - item.QtdeDisp)
        item.QtdeDisp += qtde
        l.Estoque -= qtde
        Return ""
    End Function

    Private Function Param(ByVal nome As String) As String
        Return Valor(entrada, nome)
    End Function

    Private Shared Function Valor(ByVal d As Dictionary(Of String, String), ByVal nome As String) As String
        Return If(d.ContainsKey(nome), d(nome), "")
    End Function

    Private Shared Function Lista(ByVal linhas As IEnumerable(Of String)) As String
        Return String.Concat(linhas.Select(Function(l) l & "§"))
    End Function

End Class
