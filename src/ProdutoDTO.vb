''' <summary>
''' Holds one product record as public mutable fields with no logic or validation; quantities are
''' Doubles, while the date, codes and messages stay plain Strings.
''' </summary>
Public Class ProdutoDTO

    Public codigo As String
    Public descricao As String
    Public qtdeSolicitada As Double
    Public qtdeAtendida As Double
    Public qtdeEstoque As Double
    Public loteHospital As String
    Public loteFornecedor As String
    Public dataValidade As String
    Public mensagem As String
    Public codigoBarras As String
    Public observacao As String

End Class
