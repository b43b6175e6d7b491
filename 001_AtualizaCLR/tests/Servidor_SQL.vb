Imports System.Data.SqlClient
Imports System.IO

' Inicia o substituto do SQL Server (stubs/SqlServerStandIn) com a semente numa porta livre de
' 127.0.0.1 e grava o ARQID.TXT (servidor, login, senha, timeout) na pasta do programa.
Friend Class Servidor_SQL
    Implements IDisposable

    Private Const Senha As String = "S3nha!"
    Private ReadOnly Porta As Integer
    Private ReadOnly Processo As Process

    ' Os testes dos dois programas rodam em processos paralelos com a mesma pasta do programa (a do
    ' testhost): a trava (fcntl) na pasta temporária faz um esperar o outro.
    Private ReadOnly Trava As FileStream = New FileStream(Path.Combine(Path.GetTempPath(), "ARQID.trava"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)

    Public Sub New()
        Do
            Try
                Trava.Lock(0, 1)
                Exit Do
            Catch ex As IOException
                Threading.Thread.Sleep(200)
            End Try
        Loop
        Dim Escuta As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Escuta.Start()
        Porta = CType(Escuta.LocalEndpoint, Net.IPEndPoint).Port
        Escuta.Stop()

        Dim Pasta As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(Pasta, "stubs", "SqlServerStandIn"))
            Pasta = Path.GetDirectoryName(Pasta)
        Loop
        Dim Exe As String = Directory.GetFiles(Path.Combine(Pasta, "stubs", "SqlServerStandIn", "bin"), "SqlServerStandIn.exe", SearchOption.AllDirectories)(0)
        Dim Inicio As New ProcessStartInfo("mono", """" & Exe & """ --port " & Porta & " --login sa --password " & Senha &
                                           " --seed """ & Path.Combine(Path.GetDirectoryName(Exe), "seed.sql") & """")
        Inicio.UseShellExecute = False
        Inicio.RedirectStandardOutput = True
        Processo = Process.Start(Inicio)
        Assert.StartsWith("SqlServerStandIn listening", Processo.StandardOutput.ReadLine())

        Gravar_ARQID(Senha)
    End Sub

    ' ARQID.TXT: servidor (host,porta), login, senha, timeout, um por linha.
    Public Sub Gravar_ARQID(ByVal Senha_ARQID As String)
        File.WriteAllText(Path.Combine(Application.StartupPath, "ARQID.TXT"),
                          "127.0.0.1," & Porta & vbCrLf & "sa" & vbCrLf & Senha_ARQID & vbCrLf & "30" & vbCrLf)
    End Sub

    ' A janela Principal de um dos programas como o seu My.Application a cria (OnCreateMainForm), aberta.
    Public Shared Function Abrir_Principal(ByVal Programa As Assembly) As Form
        Dim Tipo As Type = Programa.GetTypes().First(Function(T) T.Name = "MyApplication")
        Dim Aplicacao As Object = Activator.CreateInstance(Tipo, True)
        Tipo.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Aplicacao, Nothing)
        Dim Janela As Form = Tipo.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Aplicacao, Nothing)
        Janela.Show()
        Application.DoEvents()
        Return Janela
    End Function

    ' Escolhe o banco na janela, clica no botão e devolve o que ficou em Mensagem.
    Public Shared Function Clicar(ByVal Janela As Form, ByVal Banco As String) As String
        CType(Janela.Controls.Find(Banco, True)(0), RadioButton).Checked = True
        CType(Janela.Controls.Find("B_Atualizar", True)(0), Button).PerformClick()
        Return Janela.Controls.Find("Mensagem", True)(0).Text
    End Function

    ' ExecuteScalar de um comando no banco, como texto.
    Public Function Consultar(ByVal Banco As String, ByVal Comando As String) As String
        Using Cn As New SqlConnection("Data Source=127.0.0.1," & Porta & "; Initial Catalog=" & Banco & "; User Id=sa; Password='" & Senha & "'; Pooling=false")
            Cn.Open()
            Return CStr(New SqlCommand(Comando, Cn).ExecuteScalar())
        End Using
    End Function

    ' Para o servidor; tira da pasta do programa o ARQID.TXT e as DLLs que uma saída antecipada deixa.
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Processo.HasExited Then Processo.Kill()
            Processo.WaitForExit()
            SqlConnection.ClearAllPools()
            For Each Arquivo As String In {"ARQID.TXT", "CLR_Teste.dll", "Shop8_CLR_Financeiro.dll", "Shop8_CLR_Movimento.dll"}
                File.Delete(Path.Combine(Application.StartupPath, Arquivo))
            Next
        Finally
            Trava.Close()
        End Try
    End Sub

End Class
