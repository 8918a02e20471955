Imports Xunit

Public Class LaudoTests
    ''' <summary>
    ''' This must be the same rooted folder the stub writes to, because the callback tests place
    ''' files here and expect exportarXmlB2bCallBack to find them by bare name.
    ''' </summary>
    Private Const Pasta As String = "\smart\temp\"

    Public Sub New()
        ' xUnit builds a new instance for every test, so the folder exists before Resposta saves
        ' into it, even in tests that never reach the stub.
        IO.Directory.CreateDirectory(Pasta)
    End Sub

    ' Writes an answer XML as the lab system does and returns its name.
    Private Shared Function Resposta(ByVal itens As XElement) As String
        ' The "N" format gives 32 hex digits with no hyphens, so answer files from different tests
        ' never share a name.
        Dim nome As String = Guid.NewGuid().ToString("N") & ".xml"
        itens.Save(Pasta & nome)
        Return nome
    End Function

    <Fact>
    Public Sub HelloWorld()
        Assert.Equal("Hello World", New Service1().HelloWorld())
    End Sub

    <Fact>
    Public Sub CallBackDevolveOArquivoNomeado()
        IO.File.WriteAllText(Pasta & "exportacao_teste.xml", "<exportacao/>")
        ' The answer names exportacao_teste.xml under "arquivo", so Xml should hold that file's
        ' bytes, and Msg and Status should come from the "msg" and "status" items.
        Dim ret = New Laudo().exportarXmlB2bCallBack(Resposta(<msg><it><id>status</id><tx>0</tx></it><it><id>msg</id><tx>ok</tx></it><it><id>arquivo</id><tx>exportacao_teste.xml</tx></it></msg>))
        Assert.Equal("0", ret.Status)
        Assert.Equal("ok", ret.Msg)
        Assert.Equal("<exportacao/>", Text.Encoding.UTF8.GetString(ret.Xml))
    End Sub

    <Fact>
    Public Sub CallBackDevolveLogErroOuArquivoNaoEncontrado()
        IO.File.WriteAllText(Pasta & "log_teste.txt", "falha no servidor")
        ' "LOG" and "arquivo" name the same file, yet Msg must be its text and Xml must stay
        ' Nothing, so a log entry wins over the file.
        Dim comLog = New Laudo().exportarXmlB2bCallBack(Resposta(<msg><it><id>status</id><tx>0</tx></it><it><id>LOG</id><tx>log_teste.txt</tx></it><it><id>arquivo</id><tx>log_teste.txt</tx></it></msg>))
        Assert.Equal("falha no servidor", comLog.Msg)
        Assert.Null(comLog.Xml)

        ' With status 1, the "erro" text is expected as Msg.
        Dim comErro = New Laudo().exportarXmlB2bCallBack(Resposta(<msg><it><id>status</id><tx>1</tx></it><it><id>erro</id><tx>OS inexistente</tx></it></msg>))
        Assert.Equal("1", comErro.Status)
        Assert.Equal("OS inexistente", comErro.Msg)

        Assert.Equal("Arquivo não encontrado", New Laudo().exportarXmlB2bCallBack("nao_existe.xml").Msg)
        IO.File.WriteAllText("\smart\fora_da_pasta.xml", "<msg><it><id>status</id><tx>1</tx></it></msg>")
        ' The file exists one level above the folder, but a name that climbs out with ..\ must
        ' still be reported as not found.
        Assert.Equal("Arquivo não encontrado", New Laudo().exportarXmlB2bCallBack("..\fora_da_pasta.xml").Msg)
    End Sub

    <Fact>
    Public Sub ExportarPdf()
        ' exportarPdf should return the name of the stub's ret_ answer, whose "pdf" item points at
        ' the generated PDF, so the callback returns the PDF bytes.
        Dim ret = New Laudo().exportarXmlB2bCallBack(New Laudo().exportarPdf("usuario", "senha", 3, 4521))
        Dim pdf As String = Text.Encoding.ASCII.GetString(ret.Xml)
        Assert.StartsWith("%PDF-", pdf)
        Assert.Contains("3/4521", pdf)
    End Sub

    <Fact>
    Public Sub ExportarXmlB2b()
        Dim nome As String = New Laudo().exportarXmlB2b("usuario", "senha", 3, 4521, #1/1/2026#, #1/31/2026#, "modelo1")
        Dim xml As String = Text.Encoding.UTF8.GetString(New Laudo().exportarXmlB2bCallBack(nome).Xml)
        Assert.Contains("<osm_num>4521</osm_num>", xml)
        Assert.Contains("<exp_rtf>modelo1</exp_rtf>", xml)
    End Sub

    <Fact>
    Public Sub ImportarXmlB2b()
        ' Two child elements under the root give "com 2 elementos".
        Assert.Equal("XML importado: exames com 2 elementos", New Laudo().importarXmlB2b("usuario", "senha", "<exames><exame/><exame/></exames>"))
        ' The unclosed exame makes XDocument.Parse throw, and the parser message names the tags
        ' involved, so it contains "exames".
        Dim erro As String = New Laudo().importarXmlB2b("usuario", "senha", "<exames><exame></exames>")
        Assert.Contains("exames", erro)
        Assert.DoesNotContain("XML importado", erro)
    End Sub

    <Fact>
    Public Sub AutorizarImportacaoExameB2b()
        Dim ret = New Laudo().autorizarImportacaoExameB2b("usuario", "senha", "12345678900", "Maria", #5/20/1980#)
        Assert.Equal("OK", ret.retorno)
        Assert.Equal("12345678900", ret.cpf)
        Assert.Equal("Maria", ret.nome)
        Assert.Equal(#5/20/1980#, ret.dtNascimento)
        ' An empty CPF makes the stub set "erro", which should come back as retorno.
        Assert.Equal("CPF não informado", New Laudo().autorizarImportacaoExameB2b("usuario", "senha", "", "Maria", #5/20/1980#).retorno)
    End Sub

    <Fact>
    Public Sub DesautorizarImportacaoExameB2b()
        Assert.Equal("OK", New Laudo().desautorizarImportacaoExameB2b("usuario", "senha", "12345678900", "Maria", #5/20/1980#).retorno)
    End Sub

    <Fact>
    Public Sub SenhaVaziaDevolveOErro()
        ' An empty password makes the stub stop before writing any file, so exportarPdf should
        ' return the error text and not a file name.
        Assert.Equal("Login ou senha não informados", New Laudo().exportarPdf("usuario", "", 3, 4521))
    End Sub
End Class
