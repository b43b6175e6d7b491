''' <summary>
''' Grava na pasta do programa as assemblies que ele leva dentro de si (recursos CLR_Teste.dll,
''' Shop8_CLR_Financeiro.dll e Shop8_CLR_Movimento.dll), de onde o CREATE ASSEMBLY as lê e de onde
''' o final do processo as apaga. Em caso de erro avisa em Mensagem e marca Glob_Erro.
''' </summary>
Partial Public Class Principal

    Private Sub Gravar_Assembly_Teste()
        Gravar_Assembly("CLR_Teste.dll")
    End Sub

    Private Sub Gravar_Assembly_S8_CLR_Financeiro()
        Gravar_Assembly("Shop8_CLR_Financeiro.dll")
    End Sub

    Private Sub Gravar_Assembly_S8_CLR_Movimento()
        Gravar_Assembly("Shop8_CLR_Movimento.dll")
    End Sub

    Private Sub Gravar_Assembly(ByVal Nome_Arquivo As String)
        Try
            Using Recurso As System.IO.Stream = GetType(Principal).Assembly.GetManifestResourceStream(Nome_Arquivo)
                Using Arquivo As New System.IO.FileStream(Application.StartupPath & "\" & Nome_Arquivo, System.IO.FileMode.Create)
                    Recurso.CopyTo(Arquivo)
                End Using
            End Using
        Catch ex As Exception
            Mensagem.Text = "Erro ao gravar a assembly " & Nome_Arquivo & ". - " & ex.Message
            Glob_Erro = True
        End Try
    End Sub

End Class
