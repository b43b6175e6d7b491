// Stand-in for SQL Server: the TDS side (MS-TDS) of the stand-in server, as far as the managed
// System.Data.SqlClient of Mono speaks it to AtualizaCLR and DesatualizaCLR: PRELOGIN (answered
// without encryption), LOGIN7 with a SQL login, SQL batches, transaction-manager requests
// (begin, commit, rollback), attention; answers with LOGINACK, ENVCHANGE, COLMETADATA, ROW,
// ERROR and DONE tokens.
using System;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace SqlServerStandIn
{
    /// <summary>An error that the client receives as an ERROR token (and SqlException).</summary>
    public class ErroSql : Exception
    {
        public int Numero, Classe;
        public ErroSql(int numero, int classe, string mensagem) : base(mensagem) { Numero = numero; Classe = classe; }
    }

    /// <summary>One client connection: reads packets, answers them.</summary>
    class ConexaoTds
    {
        const byte SqlBatch = 0x01, Tabular = 0x04, Attention = 0x06, TransMgr = 0x0E, Login7 = 0x10, PreLogin = 0x12;
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS

        readonly NetworkStream rede;
        readonly Servidor servidor;
        readonly Sessao sessao = new Sessao();
        int tamanhoPacote = 4096;
        byte status;

        public ConexaoTds(TcpClient cliente, Servidor servidor)
        {
            rede = cliente.GetStream();
            this.servidor = servidor;
        }

        public void Atender()
        {
            try
            {
                byte tipo;
                byte[] msg;
                while ((msg = LerMensagem(out tipo)) != null)
                {
                    var saida = new MemoryStream();
                    // A reset here only rolls back an open transaction. SQL Server's connection
                    // reset also clears the rest of the session's state.
                    if ((status & 0x08) != 0) servidor.Catalogo.Reverter(sessao); // RESETCONNECTION
                    switch (tipo)
                    {
                        case PreLogin: ResponderPreLogin(saida); break;
                        case Login7: if (!Logar(msg, saida)) { Enviar(saida); return; } break;
                        case SqlBatch: Lote(msg, saida); break;
                        case TransMgr: Transacao(msg, saida); break;
                        case Attention: Done(saida, 0x0020, 0, 0); break;
                        default: return;
                    }
                    Enviar(saida);
                }
            }
            catch (Exception) { } // a request it can't serve ends that connection, not the server
            finally
            {
                servidor.Catalogo.Reverter(sessao); // a connection that ends inside a transaction rolls it back
                rede.Close();
            }
        }

        // A message is one or more packets; the last has status bit EOM (0x01).
        byte[] LerMensagem(out byte tipo)
        {
            var corpo = new MemoryStream();
            var cab = new byte[8];
            tipo = 0;
            while (true)
            {
                if (!LerTudo(cab, 8)) return null;
                tipo = cab[0];
                if (corpo.Length == 0) status = cab[1];
                int tam = (cab[2] << 8) | cab[3];
                var dados = new byte[tam - 8];
                if (!LerTudo(dados, dados.Length)) return null;
                corpo.Write(dados, 0, dados.Length);
                if ((cab[1] & 0x01) != 0) return corpo.ToArray();
            }
        }

        bool LerTudo(byte[] b, int n)
        {
            int lido = 0;
            while (lido < n)
            {
                int r = rede.Read(b, lido, n - lido);
                if (r <= 0) return false;
                lido += r;
            }
            return true;
        }

        void Enviar(MemoryStream saida)
        {
            byte[] dados = saida.ToArray();
            int max = tamanhoPacote - 8, pos = 0;
            byte id = 1;
            do
            {
                int n = Math.Min(max, dados.Length - pos);
                var pacote = new byte[n + 8];
                pacote[0] = Tabular;
                pacote[1] = (byte)(pos + n >= dados.Length ? 1 : 0);
                pacote[2] = (byte)((n + 8) >> 8);
                pacote[3] = (byte)(n + 8);
                pacote[6] = id++;
                Buffer.BlockCopy(dados, pos, pacote, 8, n);
                rede.Write(pacote, 0, pacote.Length);
                pos += n;
            } while (pos < dados.Length);
            rede.Flush();
        }

        void ResponderPreLogin(MemoryStream s)
        {
            // options VERSION, ENCRYPTION (2 = not supported), INSTOPT (0 = instance ok), MARS (0 = off)
            byte[] opcoes = { 0x00, 0x01, 0x02, 0x04 };
            byte[][] valores = { new byte[] { 11, 0, 0, 0, 0, 0 }, new byte[] { 0x02 }, new byte[] { 0x00 }, new byte[] { 0x00 } };
            int pos = opcoes.Length * 5 + 1;
            var b = new BinaryWriter(s);
            for (int i = 0; i < opcoes.Length; i++)
            {
                b.Write(opcoes[i]);
                b.Write((byte)(pos >> 8)); b.Write((byte)pos);
                b.Write((byte)0); b.Write((byte)valores[i].Length);
                pos += valores[i].Length;
            }
            b.Write((byte)0xFF);
            foreach (var v in valores) b.Write(v);
        }

        static string Texto(byte[] m, int posCampo)
        {
            int ofs = BitConverter.ToUInt16(m, posCampo), n = BitConverter.ToUInt16(m, posCampo + 2);
            return Encoding.Unicode.GetString(m, ofs, n * 2);
        }

        bool Logar(byte[] m, MemoryStream s)
        {
            string usuario = Texto(m, 40), banco = Texto(m, 68);
            int ofs = BitConverter.ToUInt16(m, 44), n = BitConverter.ToUInt16(m, 46);
            var senha = new byte[n * 2];
            for (int i = 0; i < senha.Length; i++)
            {
                int x = m[ofs + i] ^ 0xA5;
                senha[i] = (byte)(((x & 0x0F) << 4) | (x >> 4));
            }
            int pedido = BitConverter.ToInt32(m, 8);
            if (pedido >= 512 && pedido <= 32767) tamanhoPacote = pedido;

            if (usuario != servidor.Login || Encoding.Unicode.GetString(senha) != servidor.Senha)
            {
                Erro(s, new ErroSql(18456, 14, "Login failed for user '" + usuario + "'."));
                Done(s, 0x0002, 0, 0);
                return false;
            }
            Banco b = servidor.Catalogo.Achar(banco);
            if (b == null)
            {
                Erro(s, new ErroSql(4060, 11, "Cannot open database \"" + banco + "\" requested by the login. The login failed."));
                Erro(s, new ErroSql(18456, 14, "Login failed for user '" + usuario + "'."));
                Done(s, 0x0002, 0, 0);
                return false;
            }
            sessao.Banco = b;
            EnvChange(s, 1, Bv(b.Nome), Bv("master"));
            EnvChange(s, 7, Bb(Collation), Bb(new byte[0]));
            EnvChange(s, 2, Bv("us_english"), Bv(""));
            var ack = new MemoryStream();
            ack.WriteByte(1);
            ack.Write(new byte[] { 0x74, 0x00, 0x00, 0x04 }, 0, 4); // TDS 7.4
            byte[] nome = Bv("Microsoft SQL Server");
            ack.Write(nome, 0, nome.Length);
            // The version in LOGINACK is fixed at 11 in this stub, unlike SQL Server, which
            // reports its own build.
            ack.Write(new byte[] { 11, 0, 0, 0 }, 0, 4);
            Token(s, 0xAD, ack.ToArray());
            EnvChange(s, 4, Bv(tamanhoPacote.ToString()), Bv("4096"));
            Done(s, 0, 0, 0);
            return true;
        }

        // ALL_HEADERS precede the request (TDS 7.2+): its first 4 bytes are its total length.
        static int Inicio(byte[] m) { return BitConverter.ToInt32(m, 0); }

        void Lote(byte[] m, MemoryStream s)
        {
            int ini = Inicio(m);
            string sql = Encoding.Unicode.GetString(m, ini, m.Length - ini);
            try
            {
                Resultado r = servidor.Catalogo.Executar(sql, sessao, null);
                if (r.TemLinha)
                {
                    Colunas(s);
                    Linha(s, r.Valor);
                    Done(s, 0x0010, 0xC1, 1);
                }
                else Done(s, 0, 0, 0);
            }
            catch (ErroSql e)
            {
                Erro(s, e);
                Done(s, 0x0002, 0, 0);
            }
        }

        void Transacao(byte[] m, MemoryStream s)
        {
            // Only the request type is read. The isolation level and transaction name that a begin
            // request carries are ignored, unlike SQL Server, which applies them.
            int tipo = BitConverter.ToUInt16(m, Inicio(m));
            var anterior = sessao.Descritor;
            switch (tipo)
            {
                case 5: // TM_BEGIN_XACT
                    servidor.Catalogo.Iniciar(sessao);
                    EnvChange(s, 8, Bb(BitConverter.GetBytes(sessao.Descritor)), Bb(new byte[0]));
                    break;
                case 7: // TM_COMMIT_XACT
                    servidor.Catalogo.Confirmar(sessao);
                    EnvChange(s, 9, Bb(new byte[0]), Bb(BitConverter.GetBytes(anterior)));
                    break;
                case 8: // TM_ROLLBACK_XACT
                    servidor.Catalogo.Reverter(sessao);
                    EnvChange(s, 10, Bb(new byte[0]), Bb(BitConverter.GetBytes(anterior)));
                    break;
                default:
                    Erro(s, new ErroSql(102, 15, "Incorrect syntax near 'TRANSACTION'."));
                    Done(s, 0x0002, 0, 0);
                    return;
            }
            Done(s, 0, 0, 0);
        }

        // ---- tokens
        static byte[] Bv(string t) // B_VARCHAR
        {
            var b = new byte[1 + t.Length * 2];
            b[0] = (byte)t.Length;
            Encoding.Unicode.GetBytes(t, 0, t.Length, b, 1);
            return b;
        }

        static byte[] Bb(byte[] v) // B_VARBYTE
        {
            var b = new byte[1 + v.Length];
            b[0] = (byte)v.Length;
            Buffer.BlockCopy(v, 0, b, 1, v.Length);
            return b;
        }

        static void Token(MemoryStream s, byte tok, byte[] corpo)
        {
            s.WriteByte(tok);
            s.WriteByte((byte)corpo.Length); s.WriteByte((byte)(corpo.Length >> 8));
            s.Write(corpo, 0, corpo.Length);
        }

        static void EnvChange(MemoryStream s, byte tipo, byte[] novo, byte[] velho)
        {
            var c = new MemoryStream();
            c.WriteByte(tipo);
            c.Write(novo, 0, novo.Length);
            c.Write(velho, 0, velho.Length);
            Token(s, 0xE3, c.ToArray());
        }

        static void Erro(MemoryStream s, ErroSql e)
        {
            var c = new BinaryWriter(new MemoryStream());
            c.Write(e.Numero);
            // The state and the line number are always 1, and the server name is always
            // SqlServerStandIn, whereas SQL Server reports the real state and the line in the
            // batch that failed.
            c.Write((byte)1);           // state
            c.Write((byte)e.Classe);
            string msg = e.Message.Length > 4000 ? e.Message.Substring(0, 4000) : e.Message;
            c.Write((ushort)msg.Length);
            c.Write(Encoding.Unicode.GetBytes(msg));
            c.Write(Bv("SqlServerStandIn"));
            c.Write(Bv(""));            // procedure
            c.Write(1);                 // line
            Token(s, 0xAA, ((MemoryStream)c.BaseStream).ToArray());
        }

        static void Done(MemoryStream s, ushort st, ushort cmd, long linhas)
        {
            var b = new BinaryWriter(s);
            b.Write((byte)0xFD);
            b.Write(st);
            b.Write(cmd);
            b.Write(linhas);
        }

        // One column, nvarchar(4000), no name.
        static void Colunas(MemoryStream s)
        {
            var b = new BinaryWriter(s);
            b.Write((byte)0x81);
            b.Write((ushort)1);
            b.Write(0);                 // user type
            b.Write((ushort)0x0001);    // nullable
            b.Write((byte)0xE7);
            b.Write((ushort)8000);
            b.Write(Collation);
            b.Write((byte)0);
        }

        static void Linha(MemoryStream s, string valor)
        {
            var b = new BinaryWriter(s);
            b.Write((byte)0xD1);
            if (valor == null) { b.Write((ushort)0xFFFF); return; }
            if (valor.Length > 4000) valor = valor.Substring(0, 4000);
            b.Write((ushort)(valor.Length * 2));
            b.Write(Encoding.Unicode.GetBytes(valor));
        }
    }
}
