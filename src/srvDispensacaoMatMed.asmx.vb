Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel

''' <summary>
''' Each web method below follows the same pattern: it forwards its arguments through
''' CreatePbObject, then reads named outputs back from the returned object. List outputs arrive as
''' one string in which records are separated by "§" and fields by "|". These are rebuilt into typed
''' DataTables inside a new DataSet. No state is kept between calls.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://www.evlelia.com.br")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class srvDispensacaoMatMed
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns one table with a code and a description for each record in the "lstAlmoxarifados"
    ''' output. Both columns stay as text.
    ''' </summary>
    <WebMethod(Description:="Lista os almoxarifados disponiveis.")> _
    Public Function getAlmoxarifado(ByVal codUsuario As String) As DataSet
        Dim retorno As DataSet
        Dim obj = CreatePbObject("getAlmoxarifado", _
                                 "login", codUsuario)
        ' Any non-empty msgErro aborts the call before any DataSet is built, so the client gets a
        ' SOAP fault instead of a partial or empty result.
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtAlmox As DataTable
        Dim sDados As String
        Dim aDados() As String
        Dim aCabecalho() As String

        Try
            dtAlmox = New DataTable("Table")
            dtAlmox.Columns.Add("ALMOX_COD", Type.GetType("System.String"))
            dtAlmox.Columns.Add("ALMOX_DESC", Type.GetType("System.String"))
            dtAlmox.AcceptChanges()

            ' Writes the raw list text through Util.LOGWriter before parsing, so the log shows
            ' exactly what was received even if parsing later fails.
            Util.LOGWriter.EscreveLOG("C:\LOG\Teste.txt", obj.Get("lstAlmoxarifados"))

            sDados = obj.Get("lstAlmoxarifados")

            ' Only data containing at least one "§" is parsed. A single record without a trailing
            ' "§" is ignored and the table is returned empty.
            If sDados.Trim.Length > 0 AndAlso sDados.IndexOf("§") > -1 Then
                aCabecalho = sDados.Split("§")

                ' Splitting "A|x§B|y§" yields "A|x", "B|y" and a trailing empty segment. The Trim
                ' check skips that empty segment and any other blank ones.
                For i As Integer = 0 To aCabecalho.Length - 1
                    If aCabecalho(i).Trim <> String.Empty Then
                        aDados = aCabecalho(i).Split("|")

                        If aDados.Length > 0 Then
                            Dim dtRow As DataRow = dtAlmox.NewRow

                            ' Each record needs at least two fields. A record with only one field
                            ' makes aDados(1) throw IndexOutOfRangeException, which propagates to
                            ' the client.
                            dtRow("ALMOX_COD") = aDados(0)
                            dtRow("ALMOX_DESC") = aDados(1)

                            dtAlmox.Rows.Add(dtRow)
                            ' AcceptChanges moves the row from Added to Unchanged, so the returned
                            ' DataSet carries no pending-change state.
                            dtRow.AcceptChanges()
                        End If
                    End If
                Next
            End If

            retorno.Tables.Add(dtAlmox)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    <WebMethod()> _
    Public Function getDataHora() As String

        ' In a custom format string, "/" is replaced by the current culture's date separator and
        ' ":" by its time separator. The output is day, month and four-digit year, then a
        ' semicolon, then 24-hour time.
        Return Date.Now.ToString("dd/MM/yyyy;HH:mm")

    End Function

    <WebMethod(Description:="Grupo de Item: TODOS, NORMAL, MATERIAL, CONTROLADO, DIETA")> _
    Public Function getGrupoItem(ByVal mtcabid As Integer, ByVal codAlmox As Integer, ByVal data As String, ByVal hora As String, ByVal codUnidade As Integer) As DataSet
        Dim retorno As DataSet
        ' mtcabid packs two keys in its decimal digits: the last three are the serie and the rest
        ' is num. For example, 123456 gives num "123" and serie "456". A value with fewer than
        ' three digits makes Substring throw ArgumentOutOfRangeException.
        Dim len As Long = mtcabid.ToString.Length
        Dim num As String = mtcabid.ToString.Substring(0, len - 3)
        Dim serie As String = mtcabid.ToString.Substring(len - 3)
        Dim obj = CreatePbObject("getGrupoItem", _
                                 "serie", serie, _
                                 "num", num, _
                                 "data", data, _
                                 "hora", hora)

        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtRetorno As DataTable
        Dim sDados As String
        Dim aDados() As String
        Dim aCabecalho() As String

        Try
            dtRetorno = New DataTable
            dtRetorno.Columns.Add("GRUPO", Type.GetType("System.String"))
            dtRetorno.Columns.Add("QTDE_ITENS", Type.GetType("System.String"))
            dtRetorno.AcceptChanges()

            sDados = obj.Get("lstGrupoItem")

            If sDados.Trim.Length > 0 AndAlso sDados.IndexOf("§") > -1 Then
                aCabecalho = sDados.Split("§")

                For i As Integer = 0 To aCabecalho.Length - 1
                    If aCabecalho(i).Trim <> String.Empty Then
                        aDados = aCabecalho(i).Split("|")

                        If aDados.Length > 0 Then
                            Dim dtRow As DataRow = dtRetorno.NewRow

                            dtRow("GRUPO") = aDados(0)
                            ' CDbl checks that the count is numeric, using the current culture,
                            ' before it is stored back as text in the String column. Non-numeric
                            ' text throws InvalidCastException.
                            dtRow("QTDE_ITENS") = CDbl(aDados(1))

                            dtRetorno.Rows.Add(dtRow)
                            dtRow.AcceptChanges()
                        End If
                    End If
                Next
            End If

            retorno.Tables.Add(dtRetorno)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    <WebMethod(Description:="Selecionar Impressora: IMPRESSORA 1; IMPRESSORA 2; SAIR. Na farmacia central possuem duas impressoras.")> _
    Public Function getImpressora(ByVal codAlmox As Integer) As DataSet
        ' Builds a fixed list and calls no backend. If a client passes one of these texts back to
        ' setGeraEtiqueta, that text is used there as the AppSettings key.
        Dim retorno As DataSet = New DataSet
        Dim dtRow As DataRow
        Dim dt As DataTable

        Try
            dt = New DataTable
            dt.Columns.Add("IMPRESSORA", Type.GetType("System.String"))
            dt.AcceptChanges()

            dtRow = dt.NewRow
            dtRow("IMPRESSORA") = "IMPRESSORA 1"
            dt.Rows.Add(dtRow)

            dtRow = dt.NewRow
            dtRow("IMPRESSORA") = "IMPRESSORA 2"
            dt.Rows.Add(dtRow)

            dtRow = dt.NewRow
            dtRow("IMPRESSORA") = "SAIR"
            dt.Rows.Add(dtRow)
            dtRow.AcceptChanges()

            retorno.Tables.Add(dt)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    <WebMethod(Description:="Lista itens do paciente, ordenado em Localizacao, com filtro por Almoxarifado, Centro de Custo, Horario e Grupo de Item: TODOS, NORMAL, MATERIAL, CONTROLADO, DIETA")> _
    Public Function getItensPaciente(ByVal mtcabid As Integer, ByVal codAlmox As Integer, ByVal data As String, ByVal hora As String, ByVal codUnidade As Integer, _
                                     ByVal grupo As String) As DataSet
        Dim retorno As DataSet
        ' mtcabid is split into num and serie exactly as in getGrupoItem, and the same three-digit
        ' minimum applies.
        Dim len As Long = mtcabid.ToString.Length
        Dim num As String = mtcabid.ToString.Substring(0, len - 3)
        Dim serie As String = mtcabid.ToString.Substring(len - 3)
        ' The String ParamArray requires the integer filters to be converted to text explicitly.
        Dim obj = CreatePbObject("getItensPaciente", _
                                 "serie", serie, _
                                 "num", num, _
                                 "data", data, _
                                 "hora", hora, _
                                 "codAlmox", codAlmox.ToString, _
                                 "codUnidade", codUnidade.ToString, _
                                 "grupo", grupo)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtItens As DataTable
        Dim sDados As String
        Dim aDados() As String
        Dim aCabecalho() As String

        Try
            ' Column types are fixed here. The incoming text is converted either by the explicit
            ' CDbl/CDate calls or implicitly by DataRow when a String is assigned to a Decimal
            ' column.
            dtItens = New DataTable("Table")
            dtItens.Columns.Add("MTCAB_ID", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("MTITEM_ID", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("MTITEM_HORARIO", Type.GetType("System.DateTime"))
            dtItens.Columns.Add("MTITEM_QTDE", Type.GetType("System.Double"))
            dtItens.Columns.Add("MTITEM_QTDEDISP", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("PROD_COD", Type.GetType("System.String"))
            dtItens.Columns.Add("ALMOX_COD", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("CENTROCUSTO_COD", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("PRODE_DESC", Type.GetType("System.String"))
            dtItens.Columns.Add("PRODE_CBARRA", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("PRODCLAS_COD", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("PRODGRUPO_COD", Type.GetType("System.String"))
            dtItens.Columns.Add("EMPRESA_COD", Type.GetType("System.Decimal"))
            dtItens.Columns.Add("ESTQ_LOCALIZACAO", Type.GetType("System.String"))
            dtItens.Columns.Add("APRES_DESC", Type.GetType("System.String"))
            dtItens.Columns.Add("LOTE_HOSP", Type.GetType("System.String"))
            dtItens.Columns.Add("DATAHORA_APRAZ", Type.GetType("System.String"))
            dtItens.AcceptChanges()

            Util.LOGWriter.EscreveLOG("C:\LOG\Teste.txt", "getItensPaciente")

            sDados = obj.Get("lstPacientes")

            If sDados.Trim.Length > 0 AndAlso sDados.IndexOf("§") > -1 Then
                aCabecalho = sDados.Split("§")

                For i As Integer = 0 To aCabecalho.Length - 1
                    If aCabecalho(i).Trim <> String.Empty Then
                        aDados = aCabecalho(i).Split("|")

                        If aDados.Length > 0 Then
                            Dim dtRow As DataRow = dtItens.NewRow

                            ' Each record must carry at least eleven fields, in this order: header
                            ' id, item id, schedule date/time, quantity, dispensed quantity,
                            ' product, store, cost centre, description, location, presentation.
                            ' CDate and CDbl parse using the current culture.
                            dtRow("MTCAB_ID") = CDbl(aDados(0))
                            dtRow("MTITEM_ID") = aDados(1)
                            dtRow("MTITEM_HORARIO") = CDate(aDados(2))
                            dtRow("MTITEM_QTDE") = CDbl(aDados(3))
                            dtRow("MTITEM_QTDEDISP") = CDbl(aDados(4))
                            dtRow("PROD_COD") = aDados(5)
                            dtRow("ALMOX_COD") = aDados(6)
                            dtRow("CENTROCUSTO_COD") = aDados(7)
                            dtRow("PRODE_DESC") = aDados(8)
                            ' These columns are not in the backend record. They are filled with
                            ' constants or DBNull so the client always receives the full column
                            ' set.
                            dtRow("PRODE_CBARRA") = "1"
                            dtRow("PRODCLAS_COD") = DBNull.Value
                            dtRow("PRODGRUPO_COD") = ""
                            dtRow("EMPRESA_COD") = DBNull.Value
                            dtRow("ESTQ_LOCALIZACAO") = aDados(9)
                            dtRow("APRES_DESC") = aDados(10)
                            dtRow("LOTE_HOSP") = ""
                            ' Reuses field 2, rendered with day and month without leading zeros
                            ' and with seconds. The "/" separators again follow the current
                            ' culture.
                            dtRow("DATAHORA_APRAZ") = CDate(aDados(2)).ToString("d/M/yyyy HH:mm:ss")

                            dtItens.Rows.Add(dtRow)
                            dtRow.AcceptChanges()
                        End If
                    End If
                Next
            End If

            retorno.Tables.Add(dtItens)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Returns one row per record of the "lstPacientes" output, which uses a different field layout
    ''' from the "lstPacientes" read in getItensPaciente.
    ''' </summary>
    <WebMethod(Description:="Lista pacientes com situacao liberado (2- liberado; 3-em separacao), ordenado em Quarto/Leito, disponiveis por Almoxarifado, Centro de Custo, Horario e Grupo de Item: TODOS, NORMAL, MATERIAL, CONTROLADO, DIETA")> _
    Public Function getPacientes(ByVal codAlmox As Integer, ByVal codUnidade As Integer, ByVal data As String, ByVal hora As String, _
                                 ByVal grupo As String) As DataSet
        Dim retorno As DataSet
        Dim obj = CreatePbObject("getPacientes", _
                                 "codAlmox", codAlmox.ToString, _
                                 "codUnidade", codUnidade.ToString, _
                                 "data", data, _
                                 "hora", hora, _
                                 "grupo", grupo)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtRetorno As DataTable
        Dim sDados As String
        Dim aDados() As String
        Dim aCabecalho() As String

        Try
            dtRetorno = New DataTable("Table")
            dtRetorno.Columns.Add("MTCAB_PASSAGEM", Type.GetType("System.String"))
            dtRetorno.Columns.Add("MTCAB_PACIENTE", Type.GetType("System.String"))
            dtRetorno.Columns.Add("MTCAB_NOMEPROFISS", Type.GetType("System.String"))
            dtRetorno.Columns.Add("MTCAB_QUARTO_LEITO", Type.GetType("System.String"))
            dtRetorno.Columns.Add("MTCAB_ID", Type.GetType("System.Double"))
            dtRetorno.AcceptChanges()

            sDados = obj.Get("lstPacientes")

            If sDados.Trim.Length > 0 AndAlso sDados.IndexOf("§") > -1 Then
                aCabecalho = sDados.Split("§")

                For i As Integer = 0 To aCabecalho.Length - 1
                    If aCabecalho(i).Trim <> String.Empty Then
                        aDados = aCabecalho(i).Split("|")

                        If aDados.Length > 0 Then
                            Dim dtRow As DataRow = dtRetorno.NewRow

                            ' Field order differs from column order: field 0 is the numeric id,
                            ' and the passagem arrives last as field 4. A record needs all five
                            ' fields.
                            dtRow("MTCAB_ID") = CDbl(aDados(0))
                            dtRow("MTCAB_PACIENTE") = aDados(1)
                            dtRow("MTCAB_NOMEPROFISS") = aDados(2)
                            dtRow("MTCAB_QUARTO_LEITO") = aDados(3)
                            dtRow("MTCAB_PASSAGEM") = aDados(4)

                            dtRetorno.Rows.Add(dtRow)
                            dtRow.AcceptChanges()
                        End If
                    End If
                Next
            End If

            retorno.Tables.Add(dtRetorno)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Builds a fixed list of three rows in this order, without calling the backend.
    ''' </summary>
    <WebMethod(Description:="Tipo dispensacao: PACIENTE, RESSUPRIMENTO, CONSUMO C.CUSTO.")> _
    Public Function getTipoDispensacao() As DataSet
        Dim retorno As DataSet = New DataSet
        Dim dtRow As DataRow
        Dim dt As DataTable

        Try
            dt = New DataTable
            dt.Columns.Add("TIPO_DISPENSACAO", Type.GetType("System.String"))
            dt.AcceptChanges()

            dtRow = dt.NewRow
            dtRow("TIPO_DISPENSACAO") = "PACIENTE"
            dt.Rows.Add(dtRow)

            dtRow = dt.NewRow
            dtRow("TIPO_DISPENSACAO") = "RESSUPRIMENTO"
            dt.Rows.Add(dtRow)

            dtRow = dt.NewRow
            dtRow("TIPO_DISPENSACAO") = "CONSUMO C.CUSTO"
            dt.Rows.Add(dtRow)
            dtRow.AcceptChanges()

            retorno.Tables.Add(dt)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Each returned record needs three fields, and the third must be numeric.
    ''' </summary>
    <WebMethod(Description:="Apresenta as opções de centros de custo disponiveis que possuem itens para dispensar por horario.")> _
    Public Function getUnidades(ByVal codAlmox As String, ByVal data As String, ByVal hora As String, _
                                ByVal tpDispensacao As String) As DataSet
        Dim retorno As DataSet
        ' codAlmox is already a String here, so it is forwarded without conversion.
        Dim obj = CreatePbObject("getUnidades", _
                                 "codAlmox", codAlmox, _
                                 "data", data, _
                                 "hora", hora)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtRetorno As DataTable
        Dim sDados As String
        Dim aDados() As String
        Dim aCabecalho() As String

        Try
            dtRetorno = New DataTable("Table")
            dtRetorno.Columns.Add("CENCUSTO_COD", Type.GetType("System.String"))
            dtRetorno.Columns.Add("CENCUSTO_DESC", Type.GetType("System.String"))
            dtRetorno.Columns.Add("QTDE_PACIENTE", Type.GetType("System.String"))
            dtRetorno.AcceptChanges()

            sDados = obj.Get("lstUnidades")

            If sDados.Trim.Length > 0 AndAlso sDados.IndexOf("§") > -1 Then
                aCabecalho = sDados.Split("§")

                For i As Integer = 0 To aCabecalho.Length - 1
                    If aCabecalho(i).Trim <> String.Empty Then
                        aDados = aCabecalho(i).Split("|")

                        If aDados.Length > 0 Then
                            Dim dtRow As DataRow = dtRetorno.NewRow

                            dtRow("CENCUSTO_COD") = aDados(0)
                            dtRow("CENCUSTO_DESC") = aDados(1)
                            ' The patient count is validated with CDbl and stored as text, as in
                            ' getGrupoItem.
                            dtRow("QTDE_PACIENTE") = CDbl(aDados(2))

                            dtRetorno.Rows.Add(dtRow)
                            dtRow.AcceptChanges()
                        End If
                    End If
                Next
            End If

            retorno.Tables.Add(dtRetorno)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' Always returns exactly one row, built from the "login" and "nome" outputs, even when those
    ''' outputs are empty.
    ''' </summary>
    <WebMethod()> _
    Public Function getUsuario(ByVal codMatricula As String) As DataSet
        Dim retorno As DataSet
        Dim obj = CreatePbObject("getUsuario", _
                                 "matricula", codMatricula)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        retorno = New DataSet
        Dim dtRetorno As DataTable
        Dim dtRow As DataRow
        Dim login As String
        Dim Nome As String

        Try
            dtRetorno = New DataTable
            dtRetorno.Columns.Add("USUARIO_IDENT", Type.GetType("System.String"))
            dtRetorno.Columns.Add("USUARIO_NOME", Type.GetType("System.String"))
            dtRetorno.AcceptChanges()

            login = obj.Get("login")
            Nome = obj.Get("nome")

            dtRow = dtRetorno.NewRow
            dtRow("USUARIO_IDENT") = login
            dtRow("USUARIO_NOME") = Nome

            dtRetorno.Rows.Add(dtRow)
            dtRow.AcceptChanges()
            retorno.Tables.Add(dtRetorno)

        Catch ex As Exception
            Throw ex
        End Try

        Return retorno
    End Function

    ''' <summary>
    ''' When the "produto" output is blank, the returned ProdutoDTO keeps its default field values.
    ''' A non-blank result must have at least five "|" fields.
    ''' </summary>
    <WebMethod(Description:="Metodo para validar o codigo de barras lido. Retorna dados do item: codigo interno, qtde estoque, lote, validade e mensagem com informacoes de alerta.")> _
    Public Function getValidaCodigoBarras(ByVal codEmpresa As Integer, ByVal codigoBarras As String, ByVal codAlmox As Integer) As ProdutoDTO
        Dim resultado As String
        Dim produto() As String
        ' codAlmox is an Integer passed into the String ParamArray, so it is converted to text
        ' implicitly. codigoBarras is forwarded unchanged.
        Dim obj = CreatePbObject("getValidaCodigoBarras", _
                                 "codBarras", codigoBarras, _
                                 "codAlmox", codAlmox)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        resultado = obj.Get("produto")
        Dim prod As ProdutoDTO = New ProdutoDTO
        If resultado.Trim.Length > 0 Then
            produto = resultado.Split("|")
            prod.codigo = produto(0)
            prod.dataValidade = produto(1)
            prod.loteFornecedor = produto(2)
            ' Stock quantity is parsed with CDbl in the current culture. The date and lot fields
            ' are copied as text.
            prod.qtdeEstoque = CDbl(produto(3))
            prod.loteHospital = produto(4)
        End If

        Return prod
    End Function

    ''' <summary>
    ''' Unlike the list methods, this one does not throw on a backend error. It returns msgErro as
    ''' is, so callers must inspect the returned text.
    ''' </summary>
    <WebMethod(Description:="Bloqueia o paciente alterando o status para (3) em separacao.")> _
    Public Function setBloqueiaPaciente(ByVal mtcabID As Integer) As String
        ' Uses the same three-digit serie/num split as getGrupoItem. An mtcabID below 100 throws
        ' before the backend is called.
        Dim len As Long = mtcabID.ToString.Length
        Dim num As String = mtcabID.ToString.Substring(0, len - 3)
        Dim serie As String = mtcabID.ToString.Substring(len - 3)
        Dim obj = CreatePbObject("setBloqueiaPaciente", _
                                 "serie", serie, _
                                 "num", num)
        Dim msgErro As String = obj.Get("msgErro")
        Return msgErro
    End Function

    ''' <summary>
    ''' Serialises the first table of ds into the "§"/"|" format, sends it with the user's login,
    ''' and returns one row per record in the backend's reply.
    ''' </summary>
    <WebMethod(Description:="Metodo para validar dispensacao: verificar qtde dispensada, saldo, lote, grava log dos itens dispensados.")> _
    Public Function setFinalizarDispensacao(ds As DataSet, codUsuario As String) As DataSet
        Dim retorno As DataSet = New DataSet
        Dim sItens As String = String.Empty

        ' ds must contain a table with MTCAB_ID, MTITEM_ID, PROD_COD, ALMOX_COD, MTITEM_QTDEDISP
        ' and LOTE_HOSP columns, because a missing column throws ArgumentException here. An empty
        ' table sends an empty list.
        For Each dr As DataRow In ds.Tables(0).Rows
            ' Every row, including the last, ends with "§". For example, a row with 123456, 7, P1,
            ' 2, 3 and L becomes "123456|7|P1|2|3|L§".
            sItens &= dr("MTCAB_ID") & "|" & dr("MTITEM_ID") & "|" & dr("PROD_COD") & "|" & dr("ALMOX_COD") & "|" & _
                      dr("MTITEM_QTDEDISP") & "|" & dr("LOTE_HOSP") & "§"
        Next

        Dim obj = CreatePbObject("setFinalizarDispensacao", _
                                 "login", codUsuario, _
                                 "lstItens", sItens)
        Dim msgErro As String = obj.Get("msgErro")
        If msgErro <> String.Empty Then Throw New Exception(msgErro)

        Dim dtRetorno As DataTable = New DataTable("Table")
        dtRetorno.Columns.Add("MTITEM_ID", Type.GetType("System.String"))
        dtRetorno.Columns.Add("MENSAGEM", Type.GetType("System.String"))

        ' There is no "§" guard here, so a single record without a separator is still parsed.
        ' Blank segments are skipped.
        Dim sDados As String = obj.Get("lstItens")
        For Each sItem As String In sDados.Split("§")
            ' The split String array becomes the row's values: field 0 goes to MTITEM_ID and field
            ' 1 to MENSAGEM. A record with more than two fields makes Rows.Add throw
            ' ArgumentException.
            If sItem.Trim <> String.Empty Then dtRetorno.Rows.Add(sItem.Split("|"))
        Next

        retorno.Tables.Add(dtRetorno)
        Return retorno
    End Function

    ''' <summary>
    ''' Builds a printer command script as text, writes it to the path configured for the chosen
    ''' printer, and returns an error message instead of throwing.
    ''' </summary>
    <WebMethod(Description:="Gera etiqueta com codigo de barras Zebra EPL")> _
    Public Function setGeraEtiqueta(ByVal impressora As String, ByVal descUnidade As String, ByVal passagem As String, ByVal paciente As String, _
                                    ByVal quartoLeito As String, ByVal dsDispensados As DataSet) As String
        Dim msgErro As String = ""
        Dim sEtiqueta As String
        ' Vertical position in dots for the first item line. It starts below the barcode, which
        ' begins at y 130 and is 60 dots tall.
        Dim linha As Integer = 230

        Try
            ' "N" starts a new label. The four "A" lines print unit, patient, room/bed and
            ' passagem at x 20, spaced 30 dots apart. The "B" line prints passagem again as a
            ' barcode, with its text shown. Values are placed inside double quotes unchanged.
            sEtiqueta = "N" & vbCrLf & _
                        "A20,10,0,3,1,1,N,""" & descUnidade & """" & vbCrLf & _
                        "A20,40,0,3,1,1,N,""" & paciente & """" & vbCrLf & _
                        "A20,70,0,3,1,1,N,""" & quartoLeito & """" & vbCrLf & _
                        "A20,100,0,3,1,1,N,""" & passagem & """" & vbCrLf & _
                        "B20,130,0,1,2,4,60,B,""" & passagem & """" & vbCrLf

            For Each dr As DataRow In dsDispensados.Tables(0).Rows
                ' One line per dispensed row, combining quantity and description and moving down
                ' 25 dots each time. For example, the third item prints at 230 + 2 × 25 = 280. The
                ' first table needs MTITEM_QTDEDISP and PRODE_DESC columns.
                sEtiqueta &= "A20," & linha & ",0,2,1,1,N,""" & dr("MTITEM_QTDEDISP") & " " & dr("PRODE_DESC") & """" & vbCrLf
                linha += 25
            Next
            ' "P1" tells the printer to print one copy of the label built above.
            sEtiqueta &= "P1" & vbCrLf

            ' The printer name is used as an AppSettings key whose value is the output path. A
            ' missing key is reported through the returned message.
            Dim caminho As String = System.Configuration.ConfigurationManager.AppSettings(impressora)
            If caminho Is Nothing Then Throw New Exception("Impressora nao configurada: " & impressora)
            ' WriteAllText creates or overwrites the target with the whole script in one write.
            IO.File.WriteAllText(caminho, sEtiqueta)

        Catch ex As Exception
            ' Any failure, including a missing dispensed table or an I/O error, is turned into the
            ' returned text, so callers must check the result rather than expect a fault.
            msgErro = ex.Message
        End Try

        Return msgErro
    End Function

    ''' <summary>
    ''' Mirrors setBloqueiaPaciente. It uses the same serie/num split and returns the backend's
    ''' msgErro instead of throwing.
    ''' </summary>
    <WebMethod(Description:="Libera o paciente alterando o status para (2) liberado.")> _
    Public Function setLiberaPaciente(ByVal mtcabID As Integer) As String
        Dim num As String = ""
        Dim serie As String = ""
        Dim len As Long = mtcabID.ToString.Length
        num = mtcabID.ToString.Substring(0, len - 3)
        serie = mtcabID.ToString.Substring(len - 3)
        Dim obj = CreatePbObject("setLiberaPaciente", _
                                 "serie", serie, _
                                 "num", num)
        Dim msgErro As String = obj.Get("msgErro")
        Return msgErro
    End Function

    ''' <summary>
    ''' Every web method reaches the backend only through this helper. It loads "metodo" and the
    ''' name/value pairs into a COM object, invokes a fixed function in a fixed library, and hands
    ''' back the object so callers can read outputs with Get.
    ''' </summary>
    Private Function CreatePbObject(ByVal metodo As String, ParamArray parametros() As String) As Object
        ' Arguments must come as name/value pairs. An odd count throws before any COM object is
        ' created.
        If parametros.Length Mod 2 > 0 Then
            Throw New Exception("Lista de parâmetros deve conter o parâmetro e o respectivo valor")
        End If
        ' The object is late-bound, so Add, Invoke and Get are resolved at run time. A missing
        ' registration or member fails only when the call is made.
        Dim srvUtil = CreateObject("smart.ucom_invoke_function")
        srvUtil.Add("metodo", metodo)

        ' Walks the pairs two at a time. For example, ("serie", "456", "num", "123") produces
        ' Add("serie", "456") then Add("num", "123"), after "metodo" was added first.
        For i As Integer = 0 To parametros.Length - 2 Step 2
            srvUtil.Add(parametros(i), parametros(i + 1))
        Next

        ' All inputs must be added before Invoke. Outputs such as msgErro are read from the same
        ' object only after this call returns.
        srvUtil.Invoke("uof_dispensacao_webservice", "b2b.pbd")
        Return srvUtil
    End Function


End Class
