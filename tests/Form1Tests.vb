Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Runs Form1 as the program does, on C:\SPW, which the preloaded libKernel32.so makes /SPW.
Public Class Form1Tests
    ''' <summary>
    ''' Preparar deletes and rebuilds this folder for each test, so every test in the class shares
    ''' it. That works only because xUnit runs the tests of one class one at a time.
    ''' </summary>
    Const Raiz As String = "/SPW/"
    Shared ReadOnly Lancamentos As String = Path.Combine(Path.GetTempPath(), "lancamentos-spw")
    ''' <summary>
    ''' Shared field initializers run in declaration order. Lancamentos must therefore stay above
    ''' this line, because IniciarPortal reads it, and Path.Combine would throw on Nothing.
    ''' </summary>
    Shared ReadOnly Portal As Thread = IniciarPortal()
    Shared ReadOnly Janela As Control = IniciarJanela()

    Private Shared Function IniciarPortal() As Thread
        ' Release folder 5 is the only release, so the portal's RETORNA_VERSAO_ATUAL_SISTEMA
        ' answers with version 5. Its one file, id 77, is a copy of SPW.exe, which lets
        ' Tick_DownloadsNewerVersion compare the download byte for byte.
        Directory.CreateDirectory(Path.Combine(Lancamentos, "5"))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "SPW.exe"), Path.Combine(Lancamentos, "5", "77"), True)
        ' Global is needed because the field named Portal hides the module. Main never returns, so
        ' the thread is a background thread and cannot keep the test process alive. Port 18087
        ' must match key 4 of section 001 in Preparar.
        Dim t As New Thread(Sub() Global.Portal.Main({"18087", Lancamentos})) With {.IsBackground = True}
        t.Start()
        Return t
    End Function

    Private Shared Sub Preparar(Optional licenca As String = "12345", Optional empresa As Boolean = True)
        ' A log or Executaveis folder left by an earlier test would break Iniciado and the update
        ' checks, so the folder is removed first.
        If Directory.Exists(Raiz) Then Directory.Delete(Raiz, True)
        Directory.CreateDirectory(Raiz & "Arquivos/Cadastros")
        Directory.CreateDirectory(Raiz & "Executaveis_Old")
        ' In section 001, key 4 is the portal URL and key 6 starts at 1. The download test expects
        ' key 6 to become 5, and the refused-file test expects it to stay 1. Key 4 of section 003
        ' carries the licence, and an empty value means no licence.
        File.WriteAllText(Raiz & "Arquivos/SPW.INI", "[001]" & vbLf & "4=http://127.0.0.1:18087/" & vbLf & "6=1" & vbLf & "[003]" & vbLf & "4=" & licenca & vbLf)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "SPW.exe"), Raiz & "SPW.exe")
        ' Company id 7 is what Tick_NoLicence_CallsNoPortal expects Form1 to read.
        If empresa Then File.WriteAllText(Raiz & "Arquivos/Cadastros/Empresa.xml", "<EMPRESA><ID_EMPRESA>7</ID_EMPRESA></EMPRESA>")
    End Sub

    ' One UI thread for every form, as in the program: Mono marshals awaits to the first one.
    Private Shared Function IniciarJanela() As Control
        Dim c As Control = Nothing
        Dim pronta As New ManualResetEventSlim()
        Dim t As New Thread(Sub()
                                c = New Control()
                                ' CreateControl gives the control a handle on this thread. Invoke
                                ' on it then always runs work on this thread, which
                                ' Application.Run keeps pumping.
                                c.CreateControl()
                                pronta.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        t.Start()
        ' The wait ensures that Janela exists and has a handle before the first Invoke is made.
        pronta.Wait()
        Return c
    End Function

    Private Shared Function NaJanela(Of T)(acao As Func(Of T)) As T
        ' Invoke blocks until acao has returned on the UI thread and hands back its result as
        ' Object, so CType restores the type.
        Return CType(Janela.Invoke(acao), T)
    End Function

    ' Shows the form with its timer stopped: only its load runs.
    Private Shared Function Abrir() As Form1
        Return NaJanela(Function()
                            Dim f As New Form1()
                            f.TimerSplash.Stop()
                            f.Show()
                            Return f
                        End Function)
    End Function

    Private Shared Sub Fechar(f As Form1)
        ' Dispose runs on the UI thread, where the form was created.
        Janela.Invoke(New MethodInvoker(AddressOf f.Dispose))
    End Sub

    ' Shows the form and lets its timer run, until the form closes itself.
    Private Shared Function Executar() As Form1
        Dim fechou As New ManualResetEventSlim()
        Dim f = NaJanela(Function()
                             Dim nova As New Form1()
                             ' Disposed is the only signal that the form has closed itself. The
                             ' 60-second wait turns a hang into a failed assert, and the disposed
                             ' form is still returned so the test can read its fields and INI
                             ' values.
                             AddHandler nova.Disposed, Sub() fechou.Set()
                             nova.Show()
                             Return nova
                         End Function)
        Assert.True(fechou.Wait(60000), "the splash did not close")
        Return f
    End Function

    Private Shared Function Config(f As Form1, chave As String) As String
        Return f.ReadINI("C:\SPW\Arquivos\ConfigLocal.ini", "Splash_SPW", chave, "")
    End Function

    Private Shared Function Iniciado() As Boolean
        ' The check is true only when the log holds exactly one line, so SPW must have started
        ' exactly once and with exactly these arguments.
        Return File.Exists(Raiz & "SPW.log") AndAlso File.ReadAllText(Raiz & "SPW.log") = "--meus-argumentos" & vbLf
    End Function

    <Fact>
    Public Sub Load_ReadsLicenceAndSetsUsarServico()
        Preparar()
        Dim f = Abrir()
        Assert.Equal("12345", f.numeroLicenca)
        Assert.Equal("Sim", Config(f, "Usar_Servico"))
        Fechar(f)
    End Sub

    <Fact>
    Public Sub Tick_EndsRunningSPW()
        Preparar(empresa:=False)
        Dim pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "spw-processo")).FullName
        ' Copying sleep under the name SPW gives a process named SPW that lives for 60 seconds.
        ' The test expects Form1 to end it before the splash closes.
        File.Copy("/bin/sleep", Path.Combine(pasta, "SPW"), True)
        Dim spw = Process.Start(Path.Combine(pasta, "SPW"), "60")
        Executar()
        Assert.True(spw.HasExited)
    End Sub

    <Fact>
    Public Sub Tick_InstallsWaitingUpdate()
        Preparar()
        Directory.CreateDirectory(Raiz & "Executaveis")
        File.Move(Raiz & "SPW.exe", Raiz & "Executaveis/SPW.exe")
        ' The text "antigo" marks the old executable, so the test can show that it was moved to
        ' Executaveis_Old and the waiting update was put in its place.
        File.WriteAllText(Raiz & "SPW.exe", "antigo")
        Dim f = Executar()
        Assert.Equal("antigo", File.ReadAllText(Raiz & "Executaveis_Old/SPW.exe"))
        Assert.False(File.Exists(Raiz & "Executaveis/SPW.exe"))
        Assert.True(Iniciado())
        Assert.Equal("1", Config(f, "Sistema_Autorizado"))
    End Sub

    <Fact>
    Public Sub Tick_NoLicence_CallsNoPortal()
        Preparar(licenca:="")
        Dim f = Executar()
        Assert.Equal("7", f.numeroEmpresa)
        ' With an empty licence, the test expects no update check, so Reinicializacao_Necessaria
        ' is never written.
        Assert.Equal("", Config(f, "Reinicializacao_Necessaria"))
        Assert.True(Iniciado())
    End Sub

    <Fact>
    Public Sub EnviaWs_ReturnsNewestVersion()
        Preparar()
        Dim f = Abrir()
        ' Only the call runs on the UI thread, and Result blocks the test thread, so awaits that
        ' resume on the UI thread can still finish. The portal answers
        ' "5|FENDETEC_SUPERMERCADO|date|5", so field 3 is 5.
        Dim resposta = NaJanela(Function() f.EnviaWsAsync("12345", "7", "RETORNA_VERSAO_ATUAL_SISTEMA", "FENDETEC_SUPERMERCADO")).Result
        Assert.Equal("0", f.GetTagXml("CD_RETORNO", resposta))
        Assert.Equal("5", f.GetTagXml("DS_RETORNO", resposta).Split("|"c)(3))
        Fechar(f)
    End Sub

    <Fact>
    Public Sub Tick_DownloadsNewerVersion()
        Preparar()
        Dim f = Executar()
        Assert.Contains("Verificando se há atualizações no sistema", f.Aviso.Items.Cast(Of String)())
        Assert.Contains("Sistema iniciando a atualização.", f.Aviso.Items.Cast(Of String)())
        Assert.Equal("Sim", Config(f, "Reinicializacao_Necessaria"))
        Assert.Equal(File.ReadAllBytes(Raiz & "SPW.exe"), File.ReadAllBytes(Raiz & "Executaveis/SPW.exe"))
        Assert.Equal("5", f.ReadINI("C:\SPW\Arquivos\SPW.INI", "001", "6", ""))
        Assert.True(Iniciado())
    End Sub

    <Fact>
    Public Sub BaixaArquivo_RefusedFile_ShowsError()
        Preparar()
        Dim f = Abrir()
        ' The portal finds no file with the requested id and answers CD_RETORNO 1. The test
        ' expects the error line, with key 6 left at 1.
        NaJanela(Function() f.BaixaArquivoPortal("999|1", "9")).Wait()
        Assert.Contains("Erro ao atualizar sistema.", f.Aviso.Items.Cast(Of String)())
        Assert.Equal("1", f.ReadINI("C:\SPW\Arquivos\SPW.INI", "001", "6", ""))
        Fechar(f)
    End Sub

    <Fact>
    Public Sub Tick_NoCompany_StartsSPW()
        Preparar(empresa:=False)
        Dim f = Executar()
        Assert.True(Iniciado())
        Assert.Equal("1", Config(f, "Sistema_Autorizado"))
        Assert.Equal("", Config(f, "Reinicializacao_Necessaria"))
    End Sub

    <Fact>
    Public Sub Arquivos_Base64GZipAndText()
        Dim pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "spw-arquivos")).FullName
        Dim memoria As New MemoryStream()
        Using gz As New Compression.GZipStream(memoria, Compression.CompressionMode.Compress)
            gz.Write(Text.Encoding.UTF8.GetBytes("conteúdo"), 0, Text.Encoding.UTF8.GetByteCount("conteúdo"))
        End Using
        ' The data is gzipped, then Base64-encoded, written to a file and decompressed, so the
        ' round trip must give back the UTF-8 text unchanged.
        Assert.True(Form1.StringBase64ToFile(Convert.ToBase64String(memoria.ToArray()), Path.Combine(pasta, "a.gz")))
        Assert.True(Form1.DescompactarArqGZip(Path.Combine(pasta, "a.gz"), Path.Combine(pasta, "a.txt")))
        Assert.Equal("conteúdo", File.ReadAllText(Path.Combine(pasta, "a.txt")))
        Using f As New Form1()
            Assert.Equal("licença", f.Decodificar_Texto(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("licença"))))
        End Using
    End Sub

    <Fact>
    Public Sub Xml_DecodesEntitiesAndFindsTags()
        Dim arquivo = Path.GetTempFileName()
        ' The file holds only escaped markup. Ler_Texto must decode the four entities before
        ' GetTagXml can find the tag, and a tag that is absent gives an empty string.
        File.WriteAllText(arquivo, "&lt;ID_EMPRESA&gt;7 &amp; &quot;8&quot;&lt;/ID_EMPRESA&gt;")
        Using f As New Form1()
            Dim xml = f.Ler_Texto(arquivo)
            Assert.Equal("7 & ""8""", f.GetTagXml("ID_EMPRESA", xml))
            Assert.Equal("", f.GetTagXml("CD_RETORNO", xml))
        End Using
    End Sub

    <Fact>
    Public Sub Ini_DefaultsAndReplacesInPlace()
        Dim arquivo = Path.GetTempFileName()
        ' The spaces in "4 = a" must be trimmed on read. A missing key and a missing file both
        ' give the default. WriteINI is expected to replace key 6 where it stands and to add key 7
        ' at the end of section 003, here the end of the file.
        File.WriteAllText(arquivo, "[001]" & vbLf & "4 = a" & vbLf & "6=1" & vbLf & "[003]" & vbLf & "6=x" & vbLf)
        Using f As New Form1()
            Assert.Equal("a", f.ReadINI(arquivo, "001", "4", "padrão"))
            Assert.Equal("padrão", f.ReadINI(arquivo, "001", "9", "padrão"))
            Assert.Equal("padrão", f.ReadINI(arquivo & ".falta", "001", "4", "padrão"))
            f.WriteINI("001", "6", "2", arquivo)
            f.WriteINI("003", "7", "y", arquivo)
        End Using
        Assert.Equal("[001]" & vbLf & "4 = a" & vbLf & "6=2" & vbLf & "[003]" & vbLf & "6=x" & vbLf & "7=y" & vbLf, File.ReadAllText(arquivo))
    End Sub
End Class
