Namespace Util

    ''' <summary>
    ''' Log do servico em arquivo texto.
    ''' </summary>
    Public Class LOGWriter

        ''' <summary>
        ''' Acrescenta o texto, com data e hora, ao arquivo; cria a pasta do caminho quando ele tem uma.
        ''' </summary>
        Public Shared Sub EscreveLOG(ByVal caminho As String, ByVal texto As String)
            Dim pasta As String = IO.Path.GetDirectoryName(caminho)
            If pasta <> String.Empty Then IO.Directory.CreateDirectory(pasta)

            IO.File.AppendAllText(caminho, Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & texto & Environment.NewLine)
        End Sub

    End Class

End Namespace
