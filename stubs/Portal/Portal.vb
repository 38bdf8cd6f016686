' Stand-in for the vendor's update portal (ErpWsService), which can't be had here: a SOAP 1.1
' EnviaRecebeDados service on http://127.0.0.1:<port>/ that answers from a releases folder,
' one subfolder a release, named by its whole-number version (also its release id), whose files
' are named by their file ids. Usage: Portal.exe <port> <releases folder>
Imports System.IO
Imports System.IO.Compression
Imports System.Net

Public Module Portal
    Sub Main(args As String())
        Dim ouvinte As New HttpListener()
        ouvinte.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        ouvinte.Start()
        Do
            Dim contexto = ouvinte.GetContext()
            Dim pedido = XDocument.Load(contexto.Request.InputStream)
            Dim texto = Responder(args(1), pedido...<nomeServico>.Value, pedido...<conteudo>.Value)
            Dim resposta = <s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/"><s:Body><r:EnviaRecebeDadosResponse xmlns:r="http://ws.erpvendor.example/"><return><%= texto %></return></r:EnviaRecebeDadosResponse></s:Body></s:Envelope>
            Dim dados = Text.Encoding.UTF8.GetBytes(resposta.ToString())
            contexto.Response.ContentType = "text/xml; charset=utf-8"
            contexto.Response.OutputStream.Write(dados, 0, dados.Length)
            contexto.Response.Close()
        Loop
    End Sub

    Function Responder(pasta As String, servico As String, conteudo As String) As String
        Dim retorno As String
        Try
            Select Case servico
                Case "RETORNA_VERSAO_ATUAL_SISTEMA"
                    Dim versao = Directory.GetDirectories(pasta).Max(Function(d) CInt(Path.GetFileName(d)))
                    retorno = versao & "|" & conteudo & "|" & Directory.GetLastWriteTime(Path.Combine(pasta, versao)).ToString("dd/MM/yyyy") & "|" & versao
                Case "RETORNA_LISTA_ARQUIVOS_SISTEMA"
                    retorno = String.Join("#", New DirectoryInfo(Path.Combine(pasta, conteudo.Split("|"c)(0))).GetFiles().Select(Function(f) f.Name & "|" & f.Length))
                Case "RETORNA_ARQUIVO_SISTEMA"
                    Dim arquivo = Directory.GetFiles(pasta, conteudo, SearchOption.AllDirectories)(0)
                    Dim memoria As New MemoryStream()
                    Using zip As New ZipArchive(memoria, ZipArchiveMode.Create, True)
                        zip.CreateEntryFromFile(arquivo, conteudo & ".Conv")
                    End Using
                    retorno = Convert.ToBase64String(memoria.ToArray())
                Case Else
                    Return "<CD_RETORNO>2</CD_RETORNO><DS_RETORNO>Serviço desconhecido: " & servico & "</DS_RETORNO>"
            End Select
        Catch ex As Exception
            Return "<CD_RETORNO>1</CD_RETORNO><DS_RETORNO>" & ex.Message & "</DS_RETORNO>"
        End Try
        Return "<CD_RETORNO>0</CD_RETORNO><DS_RETORNO>" & retorno & "</DS_RETORNO>"
    End Function
End Module
