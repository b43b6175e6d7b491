// Stand-in for SQL Server, for AtualizaCLR and DesatualizaCLR: a small TDS server on 127.0.0.1
// with the databases S8_Real and S8_Teste, each holding a catalog of assemblies, procedures and
// extended properties for as long as the server runs.
//
//   mono SqlServerStandIn.exe --port 14330 --login sa --password secret [--seed seed.sql] [S8_Real] [S8_Teste]
//
// --seed runs the file's statements (batches separated by lines holding only GO) against the
// databases named after it (both when none is named); a relative CREATE ASSEMBLY path in it is
// read from the exe's folder, where the build puts seed.sql and the version 3 Shop8 DLLs.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServerStandIn
{
    class Servidor
    {
        public string Login, Senha;
        public Catalogo Catalogo = new Catalogo("S8_Real", "S8_Teste");

        static int Main(string[] args)
        {
            var srv = new Servidor();
            int porta = 0;
            string semente = null;
            var bancos = new System.Collections.Generic.List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--port": porta = int.Parse(args[++i]); break;
                    case "--login": srv.Login = args[++i]; break;
                    case "--password": srv.Senha = args[++i]; break;
                    case "--seed": semente = args[++i]; break;
                    default: bancos.Add(args[i]); break;
                }
            }
            if (porta <= 0 || srv.Login == null || srv.Senha == null)
            {
                Console.Error.WriteLine("usage: SqlServerStandIn.exe --port N --login L --password P [--seed file] [S8_Real] [S8_Teste]");
                return 2;
            }
            if (bancos.Count == 0) bancos.AddRange(new[] { "S8_Real", "S8_Teste" });
            if (semente != null)
            {
                foreach (var nome in bancos)
                {
                    Banco b = srv.Catalogo.Achar(nome);
                    if (b == null) { Console.Error.WriteLine("unknown database " + nome); return 2; }
                    try { srv.Semear(semente, b); }
                    catch (ErroSql e) { Console.Error.WriteLine("seed " + nome + ": " + e.Message); return 1; }
                }
            }
            var escuta = new TcpListener(IPAddress.Loopback, porta);
            escuta.Start();
            Console.WriteLine("SqlServerStandIn listening on 127.0.0.1," + porta);
            while (true)
            {
                TcpClient c = escuta.AcceptTcpClient();
                c.NoDelay = true;
                var t = new Thread(() => new ConexaoTds(c, srv).Atender());
                t.IsBackground = true;
                t.Start();
            }
        }

        void Semear(string arquivo, Banco b)
        {
            var s = new Sessao { Banco = b };
            string pasta = AppDomain.CurrentDomain.BaseDirectory;
            foreach (string lote in Regex.Split(File.ReadAllText(arquivo, Encoding.UTF8), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
            {
                string texto = Regex.Replace(lote, @"--[^\n]*", "");
                if (texto.Trim().Length > 0)
                    Catalogo.Executar(texto, s, pasta);
            }
        }
    }
}
