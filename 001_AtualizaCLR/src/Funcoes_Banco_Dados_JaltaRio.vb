Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Module Funcoes_Banco_Dados_JaltaRio

    ''' <summary>
    ''' Set by Abre_ARQID only after the settings file is read successfully. Abre_BD shows it in its
    ''' error message, so it stays empty if Abre_ARQID never succeeded.
    ''' </summary>
    Public Glob_Caminho_ARQID As String

    ''' <summary>
    ''' Opens BD and, when Testar_Tabela is True, checks the connection by running a one-row select
    ''' and closing the reader at once. On any failure it asks the user whether to retry. It loops
    ''' until it succeeds (True) or the user answers No (False).
    ''' </summary>
    Public Function Abre_BD(ByRef BD As SqlClient.SqlConnection, _
                            Optional ByVal Nome_Tabela As String = "", _
                            Optional ByVal Nome_Campo As String = "", _
                            Optional ByVal Testar_Tabela As Boolean = True) As Boolean

        Dim Retornar As String
        Dim Connect_Temp As String = ""
        Dim RS_Temp As New SqlClient.SqlCommand
        Dim RD_Temp As SqlClient.SqlDataReader
        Dim Sair_ok As Boolean
        Dim Achou_Senha, Achou_Mais As Integer

        Dim Temp_CMD As String
        Temp_CMD = "Select Top 1 Cod From Z_JaltaRio"
        ' The custom table and field replace the default query only when both names are non-empty;
        ' with just one given, the default query is used.
        If Nome_Tabela <> "" And Nome_Campo <> "" Then Temp_CMD = "Select Top 1 " & Nome_Campo & " From " & Nome_Tabela

        Do
            Try
                ' Each pass assumes success; only the Yes branch of the catch clears this to loop
                ' again.
                Sair_ok = True

                BD.Open()

                If Testar_Tabela = True Then
                    RS_Temp.Connection = BD
                    RS_Temp.CommandType = CommandType.Text
                    RS_Temp.CommandText = Temp_CMD
                    RD_Temp = RS_Temp.ExecuteReader
                    RD_Temp.Close()
                    RS_Temp.Dispose()
                End If
            Catch ex As Exception
                ' Closed before retrying, because calling Open on an already open SqlConnection
                ' throws.
                BD.Close()
                Retornar = "ATENÇÃO." & vbCrLf & _
                    "Houve o erro abaixo ao tentar abrir a base de dados."

                Retornar = Retornar & vbCrLf & vbCrLf & "Erro:" & ex.Message & " " & Err.Number

                'Tirar o Password da Conexão:
                Achou_Senha = InStr(BD.ConnectionString, "Password")              'Achar o Password
                ' InStr positions are 1-based, hence Achou_Senha - 1 for the 0-based Remove. With
                ' the string built by Abre_ARQID, Password comes right before Persist Security
                ' Info, so the text from Password up to Persist is cut from the copy shown to the
                ' user.
                If Achou_Senha > 0 Then
                    Connect_Temp = BD.ConnectionString
                    Achou_Mais = InStr(Connect_Temp, "Persist")               'Achar a próxima informação
                    If Achou_Mais > 0 Then
                        Connect_Temp = Connect_Temp.Remove(Achou_Senha - 1, Achou_Mais - Achou_Senha)
                    Else
                        ' Without a Persist key, only 11 characters starting at "Password" are
                        ' removed.
                        Connect_Temp = Connect_Temp.Remove(Achou_Senha - 1, 11)
                    End If
                End If

                Retornar = Retornar & vbCrLf & vbCrLf & "Conexão usada: " & Connect_Temp
                Retornar = Retornar & vbCrLf & "ARQID usado: " & Glob_Caminho_ARQID
                Retornar = Retornar & vbCrLf & vbCrLf & "Quer que o sistema tente abrir o banco de dados novamente ? Ao clicar Não o sistema será encerrado."

                ' Achou_Senha is reused to hold the reply; 7 is MsgBoxResult.No.
                Achou_Senha = MsgBox(Retornar, MsgBoxStyle.YesNo, "ATENÇÃO")
                If Achou_Senha = 7 Then
                    Abre_BD = False
                    Exit Function
                Else
                    Sair_ok = False
                End If
            End Try
        Loop Until Sair_ok = True
        Abre_BD = True
    End Function
    ''' <summary>
    ''' Builds a SQL Server connection string for Nome_BD from ARQID.TXT, taken from Pasta_Inicial
    ''' or else from C:\. The file's lines are read in order as server, user id, password and
    ''' timeout. It returns an empty string on any read error. On success it also passes back the
    ''' server, the decoded password and, if numeric, the timeout through the ByRef arguments.
    ''' </summary>
    Public Function Abre_ARQID(ByVal Nome_BD As String, ByVal Pasta_Inicial As String, _
        ByRef Senha1 As String, _
        Optional ByRef Nome_Servidor As String = "", Optional ByRef Timeout_BD As Integer = 30) As String

        Dim Caminho_ARQID As String
        Dim Codigo As String
        Dim Nome_Server As String
        Dim Retornar As String
        Dim Senha_Login As String
        Dim TimeOut_ARQID As String

        Caminho_ARQID = Pasta_Inicial
        ' Ensures one separator, so "D:\App" and "D:\App\" both give "D:\App\ARQID.TXT".
        If VB.Right(Caminho_ARQID, 1) <> "\" Then Caminho_ARQID = Caminho_ARQID & "\"
        Caminho_ARQID = Caminho_ARQID & "ARQID.TXT"

        If Dir(Caminho_ARQID) = "" Then   'Não achou este para abrir, então pegar do C:
            Caminho_ARQID = "C:\ARQID.TXT"
        End If

        Try
            ' File number 1 is fixed, so it must not already be open elsewhere when this runs. The
            ' catch closes it as well.
            FileOpen(1, Caminho_ARQID, OpenMode.Input)
            Nome_Server = LineInput(1)
            Senha_Login = LineInput(1)
            Codigo = LineInput(1)
            ' Descrip_Texto returns the line unchanged unless it starts with Chr(230).
            Codigo = Descrip_Texto(Codigo)
            TimeOut_ARQID = LineInput(1)
            FileClose(1)

            Glob_Caminho_ARQID = Caminho_ARQID
        Catch ex As Exception
            FileClose(1)
            VB.MsgBox("Não foi possível abrir o arquivo ARQID.TXT")
            VB.MsgBox(ex.Message)
            VB.MsgBox(ex.ToString)
            Abre_ARQID = ""
            Exit Function
        End Try

        Retornar = "Data Source=" & Nome_Server
        Retornar = Retornar & "; Initial Catalog=" & Nome_BD
        Retornar = Retornar & "; User Id=" & Senha_Login
        ' Abre_BD depends on Password appearing before Persist to hide the password in its
        ' messages.
        Retornar = Retornar & "; Password='" & Codigo & "'"
        Retornar = Retornar & "; Persist Security Info=TRUE"

        Nome_Servidor = Nome_Server
        Senha1 = Codigo

        ' Int truncates, so "45.7" gives 45. A non-numeric or empty line leaves the caller's
        ' Timeout_BD (default 30) unchanged.
        If IsNumeric(TimeOut_ARQID) = True Then Timeout_BD = Int(TimeOut_ARQID)

        Abre_ARQID = Retornar
    End Function
    ''' <summary>
    ''' Input is returned as is unless it starts with Chr(230). Otherwise the characters at even
    ''' positions are kept, and each one's code is lowered by 5.
    ''' </summary>
    Public Function Descrip_Texto(ByVal Original As String) As String

        Dim Criptografado As String
        Dim Descriptado As String
        Dim i As Integer, Caract As String, Tamanho As Integer
        Dim Novo_Carac As Integer

        If Original = "" Then
            Descrip_Texto = ""
            Exit Function
        End If

        Caract = Microsoft.VisualBasic.Left(Original, 1)
        If Asc(Caract) <> 230 Then      'Começar com Chr(230)
            Descrip_Texto = Original    'Já está descriptado
            Exit Function
        End If

        Tamanho = Len(Original)
        Criptografado = ""
        ' Odd positions, including the leading Chr(230), are dropped; a five-character input keeps
        ' positions 2 and 4.
        For i = 1 To Tamanho    'Tirar o Chr(230),Chr(240)
            If i Mod 2 = 0 Then     ' Se for divisível por 2
                Criptografado = Criptografado & Mid(Original, i, 1)
            End If
        Next

        Descriptado = ""
        Tamanho = Len(Criptografado)
        For i = 1 To Tamanho
            Caract = Mid(Criptografado, i, 1)   'Pegar um caractere
            Novo_Carac = Asc(Caract)
            ' A kept character with code 70 becomes code 65.
            Novo_Carac = Novo_Carac - 5         ' Diminuir 5
            Caract = Chr(Novo_Carac)            'Converter para caractere normal
            Descriptado = Descriptado & Caract  ' Adicionar à descrição
        Next

        Descrip_Texto = Descriptado

    End Function

End Module
