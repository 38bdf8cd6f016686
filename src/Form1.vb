Imports System.IO
Imports System.ServiceModel
Imports System.Text
Imports System.IO.Compression

Public Class Form1
    Public Caminho_Arquivo_Ini As String
    Public Caminho_Cadastros As String
    Public numeroEmpresa As String
    Public numeroLicenca As String
    Public caminhoConfigLocal As String = "C:\SPW\Arquivos\ConfigLocal.ini"
    Public caminhoArquivo As String = "C:\SPW\Executaveis\"
    Public CaminhoImagens As String = "C:\SPW\Arquivos\Imagens\"
    ''' <summary>
    ''' Runs before the timer tick, so every path and the license number the update check needs are
    ''' set here; numeroEmpresa starts empty and is filled only if Empresa.xml exists.
    ''' Usar_Servico=Sim is written to ConfigLocal.ini on every start.
    ''' </summary>
    Private Sub InicioSistema_Load(sender As Object, e As EventArgs) Handles Me.Load
        Caminho_Arquivo_Ini = "C:\SPW\Arquivos\SPW.INI"
        Caminho_Cadastros = "C:\SPW\Arquivos\Cadastros\"
        numeroLicenca = ReadINI(Caminho_Arquivo_Ini, "003", "4", "")
        numeroEmpresa = ""
        WriteINI("Splash_SPW", "Usar_Servico", "Sim", caminhoConfigLocal)
    End Sub

    ''' <summary>
    ''' Streams the GZip content of ArquivoOrigem into ArquivoDestino in chunks, creating or
    ''' overwriting the destination; it returns True only when the loop finishes, and any failure is
    ''' rethrown to the caller.
    ''' </summary>
    Public Shared Function DescompactarArqGZip(ByVal ArquivoOrigem As String, ByVal ArquivoDestino As String) As Boolean
        Try

            Using Arquivo As New System.IO.FileStream(ArquivoOrigem, IO.FileMode.Open, IO.FileAccess.Read),
                    SaidaDescompactada As New System.IO.FileStream(ArquivoDestino, IO.FileMode.Create, IO.FileAccess.Write),
                    ClasseCompressao As New System.IO.Compression.GZipStream(Arquivo,
                                                System.IO.Compression.CompressionMode.Decompress, True)
                Dim buffer As Byte() = New Byte(4096) {}
                Dim leitura As Integer

                Do
                    leitura = ClasseCompressao.Read(buffer, 0, 4096)
                    ' Read returns 0 only at the end of the compressed stream, which ends the
                    ' copy.
                    If leitura = 0 Then Exit Do
                    SaidaDescompactada.Write(buffer, 0, leitura)
                Loop
            End Using
            Return True
        Catch ex As Exception
            Throw ex

        End Try

    End Function

    ''' <summary>
    ''' Path.Combine returns novoNome unchanged when it is already a rooted path, so callers may
    ''' pass either a bare name or a full path. A failed move shows a message box instead of
    ''' throwing.
    ''' </summary>
    Public Sub RenomearArquivo(ByVal caminhoAntigo As String, ByVal novoNome As String)
        Try

            ' Obtém o diretório do arquivo original
            Dim diretorio As String = Path.GetDirectoryName(caminhoAntigo)

            ' Combina o diretório com o novo nome
            Dim novoCaminho As String = Path.Combine(diretorio, novoNome)

            ' Renomeia o arquivo
            File.Move(caminhoAntigo, novoCaminho)
        Catch ex As Exception
            MessageBox.Show("Erro ao renomear o arquivo: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the whole file and turns XML entities back into characters, so GetTagXml can find
    ''' literal tags in it.
    ''' </summary>
    Public Function Ler_Texto(caminho As String) As String
        Try

            Return ParseStringXml(File.ReadAllText(caminho))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' When the text is not valid Base64, a message box is shown and the variable is returned
    ''' unassigned, which is Nothing.
    ''' </summary>
    Public Function Decodificar_Texto(Texto As String) As String
        Dim strDecodificado As String
        Try
            strDecodificado = Encoding.UTF8.GetString(Convert.FromBase64String(Texto))
        Catch ex As Exception
            MessageBox.Show("Erro ao decodificar a licença do sistema", "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return strDecodificado
    End Function

    ''' <summary>
    ''' Convert.FromBase64String throws FormatException on bad input; that and any write error
    ''' propagate, so True means the file was written.
    ''' </summary>
    Public Shared Function StringBase64ToFile(minhastring As String, filename As String) As Boolean
        Try
            IO.File.WriteAllBytes(filename, Convert.FromBase64String(minhastring))
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (
        ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpDefault As String,
        ByVal lpReturnedString As System.Text.StringBuilder,
        ByVal nSize As Integer,
        ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (
        ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpString As String,
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' WritePrivateProfileString creates the file and section when missing. Its integer result is
    ''' not checked, so only exceptions raised by the call itself reach the Catch.
    ''' </summary>
    Public Sub WriteINI(ByVal Secao As String, ByVal Entrada As String, ByVal Texto As String, arquivo As String)
        'Cria arquivo se não existir
        Try
            WritePrivateProfileString(Secao, Entrada, Texto, arquivo)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The API copies at most Capacity characters into the builder and returns default_value when
    ''' the section or key is absent, so missing keys come back as "" in every call here.
    ''' </summary>
    Public Function ReadINI(ByVal file_name As String, ByVal section_name As String, ByVal key_name As String, ByVal default_value As String) As String
        Dim key_value As New System.Text.StringBuilder(1000000)

        Try
            GetPrivateProfileString(section_name,
                key_name, default_value, key_value,
                key_value.Capacity, file_name)
            Return key_value.ToString

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' &amp;amp; is replaced last so doubly escaped text decodes only one level: "&amp;amp;lt;"
    ''' becomes "&amp;lt;", not "&lt;".
    ''' </summary>
    Public Function ParseStringXml(Xml As String) As String
        Try

            Dim tmp As String = Xml
            tmp = Replace(tmp, "&lt;", "<")
            tmp = Replace(tmp, "&gt;", ">")
            tmp = Replace(tmp, "&quot;", """")
            tmp = Replace(tmp, "&#39;", "'")
            tmp = Replace(tmp, "&amp;", "&")
            Return tmp
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text between the first &lt;tag&gt; and the first &lt;/tag&gt;, or an empty
    ''' string when either is missing or the end comes first.
    ''' </summary>
    Public Function GetTagXml(tag As String, Texto As String) As String
        Try

            ' Recupera o valor da tag desejada
            Dim PosicaoIniTag As Long = InStr(Texto, "<" & tag & ">")
            Dim PosicaoFimTag As Long = InStr(Texto, "</" & tag & ">")
            If PosicaoIniTag > 0 And PosicaoFimTag > 0 Then
                ' InStr is 1-based. For tag "ab" in "<ab>xy</ab>", the start tag is at 1, so the
                ' value starts at 1+2+2=5. The end tag is at 7, so the length is 7-5=2 and Mid
                ' gives "xy".
                Dim InicioValor As Long = PosicaoIniTag + Len(tag) + 2
                Dim TamanhoValor As Long = PosicaoFimTag - InicioValor
                If InicioValor >= 0 And TamanhoValor >= 0 Then
                    Return Mid(Texto, InicioValor, TamanhoValor)
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only the first '#'-separated entry is used, and only its first '|' field. For "123|x#456|y"
    ''' that is "123", which is sent as the file id and is also expected as the name of the
    ''' extracted "123.Conv".
    ''' </summary>
    Public Async Function BaixaArquivoPortal(ByVal IdVersaoNomeArq As String, numeroVersaoWeb As String) As Task
        Dim listaArquivos As String()
        listaArquivos = IdVersaoNomeArq.Split("#")
        Dim camposArquivo As String()
        camposArquivo = listaArquivos(0).Split("|")
        Dim respostaBuscaArq As String = Await EnviaWsAsync(numeroLicenca, numeroEmpresa, "RETORNA_ARQUIVO_SISTEMA", camposArquivo(0))
        If Not Directory.Exists(caminhoArquivo) Then
            Directory.CreateDirectory(caminhoArquivo)
        End If
        Dim statusArq As Boolean
        ' statusArq stays False unless the service returns CD_RETORNO 0. The Base64 file in
        ' DS_RETORNO is saved as SPW.zip.
        If GetTagXml("CD_RETORNO", respostaBuscaArq) = "0" Then
            statusArq = StringBase64ToFile(GetTagXml("DS_RETORNO", respostaBuscaArq), caminhoArquivo & "SPW.zip") ' Salva o arquivo na pasta

        End If
        ' ExtractToDirectory and File.Move both fail when the target already exists, so stale
        ' copies of SPW.exe and the .Conv file are removed first.
        If File.Exists(caminhoArquivo & "SPW.exe") Then
            File.Delete(caminhoArquivo & "SPW.exe")
        End If
        If File.Exists(caminhoArquivo & camposArquivo(0) & ".Conv") Then
            File.Delete(caminhoArquivo & camposArquivo(0) & ".Conv")
        End If
        If statusArq Then
            ZipFile.ExtractToDirectory(caminhoArquivo & "SPW.zip", caminhoArquivo)
            If File.Exists(caminhoArquivo & "SPW.zip") Then
                File.Delete(caminhoArquivo & "SPW.zip")

            End If
            ' Turns the extracted .Conv file into the staged SPW.exe in Executaveis; the timer
            ' moves it into C:\SPW on the next start.
            RenomearArquivo(caminhoArquivo & camposArquivo(0) & ".Conv", caminhoArquivo & "SPW.exe")
            If File.Exists(caminhoArquivo & "SPW.exe") Then
                ' The new version number is stored only when the staged executable exists, because
                ' a failed rename shows a message instead of throwing.
                WriteINI("001", "6", numeroVersaoWeb, Caminho_Arquivo_Ini)
            End If
        Else
            Aviso.Items.Add("Erro ao atualizar sistema.")
        End If

    End Function

    ''' <summary>
    ''' On any exception the channel is aborted and the function returns Nothing. The callers then
    ''' get empty strings from GetTagXml and skip the update.
    ''' </summary>
    Public Async Function EnviaWsAsync(ByVal licenca As String, ByVal idEmpresa As String, ByVal nomeServico As String, ByVal conteudo As String) As Task(Of String)
        Dim retornoWS As String
        Dim myClient As ErpWsService.ErpWsClient = Nothing
        Try
            Dim endpoint As String

            Dim myBasicHttpBinding As New BasicHttpBinding()
            ' The file content comes back Base64-encoded inside the response body, so the default
            ' receive limit is raised to the maximum.
            myBasicHttpBinding.MaxReceivedMessageSize = Integer.MaxValue
            ' The endpoint in section 001, key 4 of SPW.INI overrides the built-in address when it
            ' is not empty.
            If ReadINI(Caminho_Arquivo_Ini, "001", "4", "") <> "" Then
                endpoint = ReadINI(Caminho_Arquivo_Ini, "001", "4", "")
            Else
                endpoint = "http://erpserver.example:8087/ERP_WEB/ErpWsService/ErpWs?wsdl"
            End If

            Dim myEndpointAddress As New EndpointAddress(endpoint)
            myClient = New ErpWsService.ErpWsClient(myBasicHttpBinding, myEndpointAddress)
            myClient.InnerChannel.OperationTimeout = New TimeSpan(0, 10, 0) '10 minutos
            ' ConfigureAwait(True) resumes on the UI thread, which lets callers update the Aviso
            ' list after awaiting.
            Dim enviarecebeDadosResponse As ErpWsService.EnviaRecebeDadosResponse = Await myClient.EnviaRecebeDadosAsync(licenca, idEmpresa, nomeServico, conteudo).ConfigureAwait(True)
            ' Entities are decoded here, so callers search plain tags such as <DS_RETORNO>.
            retornoWS = ParseStringXml(enviarecebeDadosResponse.Body.[return])
            myClient.Close()

        Catch ex As Exception
            If myClient IsNot Nothing Then myClient.Abort()
        End Try
        Return retornoWS
    End Function

    Private Async Sub TimerSplash_Tick(sender As Object, e As EventArgs) Handles TimerSplash.Tick
        ' Disabling the timer first makes the splash logic run once, even though awaits inside let
        ' the message loop keep running.
        TimerSplash.Enabled = False

        Dim processName As String = "SPW"

        Try
            ' Running SPW instances are killed and awaited so their executable files can be moved
            ' or replaced below.
            Dim processes As Process() = System.Diagnostics.Process.GetProcessesByName(processName)

            If processes.Length > 0 Then

                For Each p As Process In processes
                    p.Kill()
                    p.WaitForExit()
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
        ' An executable staged by an earlier download is applied now. The current one moves to
        ' Executaveis_Old, replacing any older backup, and the staged one takes its place. The new
        ' program is then launched and the version check is skipped.
        If File.Exists("C:\SPW\Executaveis\SPW.exe") Then
            If File.Exists("C:\SPW\Executaveis_Old\SPW.exe") Then
                File.Delete("C:\SPW\Executaveis_Old\SPW.exe")
            End If
            File.Move("C:\SPW\SPW.exe", "C:\SPW\Executaveis_Old\SPW.exe")
            File.Move("C:\SPW\Executaveis\SPW.exe", "C:\SPW\SPW.exe")

            Try

                Dim nomeApp As String = "C:\SPW\SPW.exe"
                Dim processo As New Process()
                processo.StartInfo.FileName = nomeApp
                processo.StartInfo.Arguments = "--meus-argumentos"
                processo.StartInfo.WindowStyle = ProcessWindowStyle.Normal
                Me.Hide()
                WriteINI("Splash_SPW", "Sistema_Autorizado", "1", caminhoConfigLocal)
                processo.Start()
                processo.WaitForExit()
            Catch ex As Exception
                Throw ex
            End Try
            Me.Dispose()
            Exit Sub
        End If
        Dim xmlEmpresa As String
        ' Without Empresa.xml, numeroEmpresa stays empty and the version check below is skipped.
        If File.Exists(Caminho_Cadastros & "Empresa.xml") Then
            xmlEmpresa = Ler_Texto(Caminho_Cadastros & "Empresa.xml")
            numeroEmpresa = GetTagXml("ID_EMPRESA", xmlEmpresa)
        End If

        Aviso.Items.Add("Verificando se há atualizações no sistema")
        Aviso.Items.Add("Aguarde...")

        If numeroEmpresa <> "" AndAlso numeroLicenca <> "" Then

            Dim respostaVerificaVersao As String = Await EnviaWsAsync(numeroLicenca, numeroEmpresa, "RETORNA_VERSAO_ATUAL_SISTEMA", "FENDETEC_SUPERMERCADO")

            If GetTagXml("DS_RETORNO", respostaVerificaVersao) <> "" Then
                Dim respostaListaArquivos As String
                Dim vetorVersao As String()
                ' DS_RETORNO is '|'-separated. Field 0 is sent back with the list request, and
                ' field 3 is the remote version number.
                vetorVersao = GetTagXml("DS_RETORNO", respostaVerificaVersao).Split("|")
                Dim versaoAtual As String
                versaoAtual = ReadINI(Caminho_Arquivo_Ini, "001", "6", "")
                ' A missing local version counts as 0, so any positive remote version starts a
                ' download.
                If versaoAtual = "" Then
                    versaoAtual = "0"
                End If
                If vetorVersao.Length > 3 Then
                    ' Compared as numbers with CDbl, which uses the current culture, so "12" is
                    ' greater than "11.5". Two strings would compare by text and give the opposite
                    ' result.
                    If CDbl(vetorVersao(3)) > CDbl(versaoAtual) Then
                        ' Records that a restart is needed. The downloaded executable is only
                        ' staged in Executaveis and is swapped in by the branch above on the next
                        ' run.
                        WriteINI("Splash_SPW", "Reinicializacao_Necessaria", "Sim", caminhoConfigLocal)
                        Aviso.Items.Add("Sistema iniciando a atualização.")
                        respostaListaArquivos = Await EnviaWsAsync(numeroLicenca, numeroEmpresa, "RETORNA_LISTA_ARQUIVOS_SISTEMA", vetorVersao(0) & "|" & vetorVersao(3))
                        Await BaixaArquivoPortal(GetTagXml("DS_RETORNO", respostaListaArquivos), vetorVersao(3))
                    End If
                End If
            End If
        End If
        ' Whether or not an update was staged, the installed C:\SPW\SPW.exe is launched. The
        ' splash hides, sets Sistema_Autorizado=1 before starting it, and disposes only after that
        ' process exits.
        Try

            Dim nomeApp As String = "C:\SPW\SPW.exe"
            Dim processo As New Process()
            processo.StartInfo.FileName = nomeApp
            processo.StartInfo.Arguments = "--meus-argumentos"
            processo.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            Me.Hide()
            WriteINI("Splash_SPW", "Sistema_Autorizado", "1", caminhoConfigLocal)
            processo.Start()
            processo.WaitForExit()
        Catch ex As Exception
            Throw ex
        End Try

        Me.Dispose()
    End Sub
End Class
