// Stand-in for SQL Server: the catalog of each database (assemblies, procedures bound to an
// assembly's class and method, extended properties) and the statements that AtualizaCLR and
// DesatualizaCLR send. Anything else is refused with a syntax error, as SQL Server would refuse
// what it cannot parse.
//
// THE CONTRACT with the assemblies it loads (CLR_Teste, Shop8_CLR_Financeiro,
// Shop8_CLR_Movimento stand-ins):
//   - a procedure runs as a public Shared/static method of the class named in its
//     EXTERNAL NAME [Assembly].[Namespace.Class].[Method], loaded with Assembly.Load from the
//     bytes that CREATE ASSEMBLY stored;
//   - its arguments are the procedure's parameters in order (the programs pass none, so a
//     procedure with parameters answers error 201 when called bare);
//   - a method that returns a value answers a result of one row and one column (nvarchar)
//     holding that value's ToString(); a void method (Sub) answers no rows.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace SqlServerStandIn
{
    class AssemblyCatalogada
    {
        public string Nome;
        public byte[] Bytes;
        public Assembly Carregada;
    }

    class Procedimento
    {
        public string Nome, Assembly, Classe, Metodo;
        public MethodInfo Chamada; // the method bound at CREATE PROCEDURE
        public List<string> Parametros = new List<string>(), Tipos = new List<string>();
        public List<KeyValuePair<string, string>> Propriedades = new List<KeyValuePair<string, string>>();
    }

    class Banco
    {
        public string Nome;
        public Dictionary<string, AssemblyCatalogada> Assemblies = new Dictionary<string, AssemblyCatalogada>(StringComparer.OrdinalIgnoreCase);
        public Dictionary<string, Procedimento> Procedimentos = new Dictionary<string, Procedimento>(StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>What a connection holds: its database and, inside a transaction, the undo steps.</summary>
    class Sessao
    {
        public Banco Banco;
        public List<Action> Desfazer;   // null outside a transaction
        public long Descritor;
    }

    class Resultado
    {
        public bool TemLinha;
        public string Valor;
    }

    class Catalogo
    {
        readonly object trava = new object();
        readonly Dictionary<string, Banco> bancos = new Dictionary<string, Banco>(StringComparer.OrdinalIgnoreCase);
        long ultimoDescritor;

        public Catalogo(params string[] nomes)
        {
            foreach (var n in nomes) bancos[n] = new Banco { Nome = n };
        }

        public Banco Achar(string nome)
        {
            Banco b;
            return bancos.TryGetValue(nome ?? "", out b) ? b : null;
        }

        // ---- transactions: every change inside one records how to undo it
        public void Iniciar(Sessao s)
        {
            lock (trava)
            {
                if (s.Desfazer != null) return;
                s.Desfazer = new List<Action>();
                s.Descritor = ++ultimoDescritor;
            }
        }

        public void Confirmar(Sessao s)
        {
            lock (trava) { s.Desfazer = null; s.Descritor = 0; }
        }

        public void Reverter(Sessao s)
        {
            lock (trava)
            {
                if (s.Desfazer == null) return;
                for (int i = s.Desfazer.Count - 1; i >= 0; i--) s.Desfazer[i]();
                s.Desfazer = null;
                s.Descritor = 0;
            }
        }

        void Registrar(Sessao s, Action desfazer)
        {
            if (s.Desfazer != null) s.Desfazer.Add(desfazer);
        }

        // ---- statements
        /// <summary>Runs one batch. pasta: the folder a relative CREATE ASSEMBLY path is read from (the seed's).</summary>
        public Resultado Executar(string sql, Sessao s, string pasta)
        {
            lock (trava)
            {
                var p = new Leitor(sql);
                Banco b = s.Banco;
                if (p.Palavra("DROP"))
                {
                    if (p.Palavra("PROCEDURE"))
                    {
                        string nome = p.NomeObjeto();
                        p.Fim();
                        Procedimento proc;
                        if (!b.Procedimentos.TryGetValue(nome, out proc))
                            throw new ErroSql(3701, 11, "Cannot drop the procedure 'dbo." + nome + "', because it does not exist or you do not have permission.");
                        b.Procedimentos.Remove(nome);
                        Registrar(s, () => b.Procedimentos[proc.Nome] = proc);
                        return new Resultado();
                    }
                    if (p.Palavra("ASSEMBLY"))
                    {
                        string nome = p.Identificador();
                        p.Fim();
                        AssemblyCatalogada asm;
                        if (!b.Assemblies.TryGetValue(nome, out asm))
                            throw new ErroSql(3701, 11, "Cannot drop the assembly '" + nome + "', because it does not exist or you do not have permission.");
                        var usa = b.Procedimentos.Values.FirstOrDefault(x => string.Equals(x.Assembly, nome, StringComparison.OrdinalIgnoreCase));
                        if (usa != null)
                            throw new ErroSql(6590, 16, "DROP ASSEMBLY failed because '" + asm.Nome + "' is referenced by object '" + usa.Nome + "'.");
                        b.Assemblies.Remove(nome);
                        Registrar(s, () => b.Assemblies[asm.Nome] = asm);
                        return new Resultado();
                    }
                    throw p.ErroSintaxe();
                }
                if (p.Palavra("CREATE"))
                {
                    if (p.Palavra("ASSEMBLY")) return CriarAssembly(p, s, pasta);
                    if (p.Palavra("PROCEDURE")) return CriarProcedimento(p, s);
                    throw p.ErroSintaxe();
                }
                // Only the keyword EXEC is skipped here. A batch that starts with EXECUTE reads
                // EXECUTE as the procedure name, and the name after it then fails Fim with error
                // 102, whereas SQL Server accepts EXECUTE and EXEC alike.
                p.Palavra("EXEC");
                string esquema;
                string proc2 = p.NomeObjeto(out esquema);
                if (string.Equals(proc2, "sp_addextendedproperty", StringComparison.OrdinalIgnoreCase) &&
                    (esquema == null || esquema.Equals("sys", StringComparison.OrdinalIgnoreCase)))
                    return AdicionarPropriedade(p, s);
                p.Fim();
                return ExecutarProcedimento(b, proc2);
            }
        }

        Resultado CriarAssembly(Leitor p, Sessao s, string pasta)
        {
            Banco b = s.Banco;
            string nome = p.Identificador();
            p.Exigir("FROM");
            string caminho = p.Literal();
            if (p.Palavra("WITH"))
            {
                // Only PERMISSION_SET = SAFE parses in this stub. SQL Server also accepts
                // EXTERNAL_ACCESS and UNSAFE, which this stub answers with a syntax error.
                p.Exigir("PERMISSION_SET");
                p.Exigir("=");
                p.Exigir("SAFE");
            }
            p.Fim();
            if (b.Assemblies.ContainsKey(nome))
                throw new ErroSql(6246, 16, "Assembly \"" + nome + "\" already exists in database \"" + b.Nome + "\".");
            // The programs write Windows paths (backslashes); on this machine they name the same file with slashes.
            string arquivo = caminho.Replace('\\', '/');
            if (pasta != null && !Path.IsPathRooted(arquivo)) arquivo = Path.Combine(pasta, arquivo);
            byte[] bytes;
            try { bytes = File.ReadAllBytes(arquivo); }
            catch (Exception e)
            {
                throw new ErroSql(6501, 16, "CREATE ASSEMBLY failed because it could not open the physical file \"" + caminho + "\": " + e.Message);
            }
            Assembly carregada;
            try { carregada = Assembly.Load(bytes); }
            catch (Exception)
            {
                throw new ErroSql(6544, 16, "CREATE ASSEMBLY for assembly '" + nome + "' failed because assembly '" + nome + "' is malformed or not a pure .NET assembly.");
            }
            var asm = new AssemblyCatalogada { Nome = nome, Bytes = bytes, Carregada = carregada };
            b.Assemblies[nome] = asm;
            Registrar(s, () => b.Assemblies.Remove(nome));
            return new Resultado();
        }

        // CREATE PROCEDURE [dbo].[X] @p [type][(n)], ... WITH EXECUTE AS CALLER AS EXTERNAL NAME [A].[Ns.Class].[Method]
        Resultado CriarProcedimento(Leitor p, Sessao s)
        {
            Banco b = s.Banco;
            // The schema before the name is discarded, here and in DROP PROCEDURE, so dbo.X and
            // other.X name the same procedure in this stub, unlike SQL Server, which keeps
            // procedures per schema.
            var proc = new Procedimento { Nome = p.NomeObjeto() };
            while (p.Variavel())
            {
                proc.Parametros.Add(p.Anterior);
                proc.Tipos.Add(p.Identificador());
                if (p.Palavra("("))
                {
                    p.Numero();
                    p.Exigir(")");
                }
                if (!p.Palavra(",")) break;
            }
            // The WITH EXECUTE AS CALLER clause is required here, while SQL Server treats it as
            // optional. Leaving it out gives error 102 in this stub.
            p.Exigir("WITH"); p.Exigir("EXECUTE"); p.Exigir("AS"); p.Exigir("CALLER");
            p.Exigir("AS"); p.Exigir("EXTERNAL"); p.Exigir("NAME");
            proc.Assembly = p.Identificador(); p.Exigir(".");
            proc.Classe = p.Identificador(); p.Exigir(".");
            proc.Metodo = p.Identificador();
            p.Fim();

            if (b.Procedimentos.ContainsKey(proc.Nome))
                throw new ErroSql(2714, 16, "There is already an object named '" + proc.Nome + "' in the database.");
            AssemblyCatalogada asm;
            if (!b.Assemblies.TryGetValue(proc.Assembly, out asm))
                throw new ErroSql(6528, 16, "Assembly '" + proc.Assembly + "' was not found in SQL catalog of database '" + b.Nome + "'.");
            Type tipo = asm.Carregada.GetType(proc.Classe);
            if (tipo == null)
                throw new ErroSql(6505, 16, "Could not find Type '" + proc.Classe + "' in assembly '" + asm.Nome + "'");
            var metodo = tipo.GetMethods(BindingFlags.Public | BindingFlags.Static).FirstOrDefault(m => m.Name == proc.Metodo);
            if (metodo == null)
                throw new ErroSql(6506, 16, "Could not find method '" + proc.Metodo + "' for type '" + proc.Classe + "' in assembly '" + asm.Nome + "'");
            var parametros = metodo.GetParameters();
            if (parametros.Length != proc.Parametros.Count)
                throw new ErroSql(6550, 16, "CREATE PROCEDURE failed because parameter counts do not match.");
            for (int i = 0; i < parametros.Length; i++)
            {
                Type t = parametros[i].ParameterType;
                if (t.IsByRef) t = t.GetElementType();
                string[] aceitos;
                if (!TiposClr.TryGetValue(proc.Tipos[i], out aceitos) || !aceitos.Contains(t.FullName))
                    throw new ErroSql(6552, 16, "CREATE PROCEDURE for \"" + proc.Nome + "\" failed because T-SQL and CLR types for parameter \"" + proc.Parametros[i] + "\" do not match.");
            }
            proc.Chamada = metodo;
            b.Procedimentos[proc.Nome] = proc;
            Registrar(s, () => b.Procedimentos.Remove(proc.Nome));
            return new Resultado();
        }

        // The CLR types SQL Server binds to each T-SQL parameter type that the programs use.
        static readonly Dictionary<string, string[]> TiposClr = new Dictionary<string, string[]>(StringComparer.OrdinalIgnoreCase)
        {
            { "int", new[] { "System.Int32", "System.Data.SqlTypes.SqlInt32" } },
            { "bigint", new[] { "System.Int64", "System.Data.SqlTypes.SqlInt64" } },
            { "datetime", new[] { "System.DateTime", "System.Data.SqlTypes.SqlDateTime" } },
            { "nvarchar", new[] { "System.String", "System.Data.SqlTypes.SqlString", "System.Data.SqlTypes.SqlChars" } },
            { "bit", new[] { "System.Boolean", "System.Data.SqlTypes.SqlBoolean" } },
            { "float", new[] { "System.Double", "System.Data.SqlTypes.SqlDouble" } },
        };

        // [EXEC] sys.sp_addextendedproperty @name=N'..', @value=N'..'|n, @level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'X'
        Resultado AdicionarPropriedade(Leitor p, Sessao s)
        {
            Banco b = s.Banco;
            var args = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string[] aceitos = { "@name", "@value", "@level0type", "@level0name", "@level1type", "@level1name" };
            while (p.Variavel())
            {
                string nome = p.Anterior;
                p.Exigir("=");
                string valor = p.Valor();
                if (!aceitos.Contains(nome, StringComparer.OrdinalIgnoreCase))
                    throw new ErroSql(8145, 16, nome + " is not a parameter for procedure sp_addextendedproperty.");
                args[nome] = valor;
                if (!p.Palavra(",")) break;
            }
            p.Fim();
            string prop, valorProp, t0, n0, t1, n1;
            args.TryGetValue("@name", out prop);
            args.TryGetValue("@value", out valorProp);
            args.TryGetValue("@level0type", out t0);
            args.TryGetValue("@level0name", out n0);
            args.TryGetValue("@level1type", out t1);
            args.TryGetValue("@level1name", out n1);
            if (prop == null)
                throw new ErroSql(201, 16, "Procedure or function 'sp_addextendedproperty' expects parameter '@name', which was not supplied.");
            Procedimento proc;
            // Only a property on a procedure in schema dbo is accepted. SQL Server's
            // sp_addextendedproperty also takes other object types and levels, which this stub
            // refuses with error 15135.
            if (!"SCHEMA".Equals(t0, StringComparison.OrdinalIgnoreCase) || !"dbo".Equals(n0, StringComparison.OrdinalIgnoreCase) ||
                !"PROCEDURE".Equals(t1, StringComparison.OrdinalIgnoreCase) || n1 == null || !b.Procedimentos.TryGetValue(n1, out proc))
                throw new ErroSql(15135, 16, "Object is invalid. Extended properties are not permitted on '" + n0 + "." + n1 + "', or the object does not exist.");
            if (proc.Propriedades.Any(x => x.Key.Equals(prop, StringComparison.OrdinalIgnoreCase)))
                throw new ErroSql(15233, 16, "Property cannot be added. Property '" + prop + "' already exists for '" + n0 + "." + proc.Nome + "'.");
            var par = new KeyValuePair<string, string>(prop, valorProp);
            proc.Propriedades.Add(par);
            Registrar(s, () => proc.Propriedades.Remove(par));
            return new Resultado();
        }

        Resultado ExecutarProcedimento(Banco b, string nome)
        {
            Procedimento proc;
            if (!b.Procedimentos.TryGetValue(nome, out proc))
                throw new ErroSql(2812, 16, "Could not find stored procedure '" + nome + "'.");
            if (proc.Parametros.Count > 0)
                throw new ErroSql(201, 16, "Procedure or function '" + proc.Nome + "' expects parameter '" + proc.Parametros[0] + "', which was not supplied.");
            MethodInfo m = proc.Chamada;
            object r;
            try { r = m.Invoke(null, new object[0]); }
            catch (TargetInvocationException e)
            {
                throw new ErroSql(6522, 16, "A .NET Framework error occurred during execution of user-defined routine or aggregate \"" + proc.Nome + "\": " +
                    Environment.NewLine + e.InnerException.GetType().FullName + ": " + e.InnerException.Message);
            }
            if (m.ReturnType == typeof(void)) return new Resultado();
            return new Resultado { TemLinha = true, Valor = r == null ? null : Convert.ToString(r, CultureInfo.InvariantCulture) };
        }
    }

    /// <summary>T-SQL tokens: words, [bracketed] names, 'strings' and N'strings', numbers, @variables, punctuation.</summary>
    class Leitor
    {
        readonly List<string> fichas = new List<string>();
        int pos;
        public string Anterior;

        public Leitor(string sql)
        {
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                int ini = i;
                if (c == '[')
                {
                    var sb = new StringBuilder("[");
                    i++;
                    while (true)
                    {
                        if (i >= sql.Length) throw new ErroSql(105, 15, "Unclosed quotation mark after the character string '" + sql.Substring(ini) + "'.");
                        if (sql[i] == ']') { if (i + 1 < sql.Length && sql[i + 1] == ']') { sb.Append(']'); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    fichas.Add(sb.ToString());
                }
                else if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < sql.Length && sql[i + 1] == '\''))
                {
                    var sb = new StringBuilder("'");
                    i = sql.IndexOf('\'', i) + 1;
                    while (true)
                    {
                        if (i >= sql.Length) throw new ErroSql(105, 15, "Unclosed quotation mark after the character string '" + sql.Substring(ini) + "'.");
                        if (sql[i] == '\'') { if (i + 1 < sql.Length && sql[i + 1] == '\'') { sb.Append('\''); i += 2; continue; } i++; break; }
                        sb.Append(sql[i++]);
                    }
                    fichas.Add(sb.ToString());
                }
                else if (char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#')
                {
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    fichas.Add(sql.Substring(ini, i - ini));
                }
                else { fichas.Add(c.ToString()); i++; }
            }
        }

        string Atual { get { return pos < fichas.Count ? fichas[pos] : null; } }

        public ErroSql ErroSintaxe()
        {
            string perto = Atual ?? (fichas.Count > 0 ? fichas[fichas.Count - 1] : "");
            if (perto.StartsWith("[")) perto = perto.Substring(1);
            return new ErroSql(102, 15, "Incorrect syntax near '" + perto + "'.");
        }

        /// <summary>The next token if it is this keyword (or punctuation), case-insensitive.</summary>
        public bool Palavra(string p)
        {
            if (Atual != null && string.Equals(Atual, p, StringComparison.OrdinalIgnoreCase)) { pos++; return true; }
            return false;
        }

        public void Exigir(string p) { if (!Palavra(p)) throw ErroSintaxe(); }

        public string Identificador()
        {
            string t = Atual;
            if (t == null || t.StartsWith("'") || t.StartsWith("@")) throw ErroSintaxe();
            if (t.StartsWith("[")) { pos++; return t.Substring(1); }
            if (!(char.IsLetter(t[0]) || t[0] == '_' || t[0] == '#')) throw ErroSintaxe();
            pos++;
            return t;
        }

        public string NomeObjeto() { string e; return NomeObjeto(out e); }

        /// <summary>name or schema.name</summary>
        public string NomeObjeto(out string esquema)
        {
            esquema = null;
            string n = Identificador();
            if (Palavra(".")) { esquema = n; n = Identificador(); }
            return n;
        }

        public bool Variavel()
        {
            if (Atual != null && Atual.StartsWith("@")) { Anterior = Atual; pos++; return true; }
            return false;
        }

        public string Literal()
        {
            if (Atual == null || !Atual.StartsWith("'")) throw ErroSintaxe();
            return fichas[pos++].Substring(1);
        }

        public string Numero()
        {
            if (Atual == null || !char.IsDigit(Atual[0])) throw ErroSintaxe();
            return fichas[pos++];
        }

        public string Valor() { return Atual != null && Atual.StartsWith("'") ? Literal() : Numero(); }

        public void Fim()
        {
            // A batch must hold exactly one statement with nothing after it, so a trailing
            // semicolon or a second statement gives error 102. SQL Server runs several statements
            // in one batch and accepts the semicolon.
            if (Atual != null) throw ErroSintaxe();
        }
    }
}
