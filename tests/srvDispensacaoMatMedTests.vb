''' <summary>
''' Chama os metodos web de srvDispensacaoMatMed como o host os chama, em pt-BR como no Web.config.
''' </summary>
Public Class srvDispensacaoMatMedTests

    Private ReadOnly servico As New srvDispensacaoMatMed

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
    End Sub

    Private Shared Function Coluna(ds As DataSet, nome As String) As String()
        Return ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(nome))).ToArray
    End Function

    <Fact>
    Public Sub getDataHora_DaDataEHoraDoServidor()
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

End Class
