Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Xml
Imports System.IO

''' <summary>
''' SOAP web service in which most operations hand the login, password and parameters to a COM
''' component created by ProgID, run "uof_ws_laudos" from "weblaudo.pbd" with an "acao" key naming
''' the action, and read named outputs back, while callBack reads a result XML file from the
''' \smart\temp folder.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class Laudo
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Not marked WebMethod, so it is not exposed as an operation; exportarXmlB2bCallBack calls it
    ''' and copies its fields. The file holds msg/it elements, each with an id child naming the item
    ''' and a tx child holding its value.
    ''' </summary>
    Public Function callBack(ByVal sXmlRet As String) As CallBackRetorno
        'Funcao genérica para o retorno de qualquer chamada
        Dim ret As New CallBackRetorno()
        ' GetFullPath resolves the root-relative path against the current drive and collapses ".."
        ' segments, so "abc.xml" becomes for example C:\smart\temp\abc.xml while "..\abc.xml"
        ' becomes C:\smart\abc.xml.
        Dim nomeArquivoXml As String = IO.Path.GetFullPath("\smart\temp\" + sXmlRet)
        ' The prefix check rejects names that resolve outside the temp folder, as in the ".."
        ' example; either failure returns with only Msg set and Status left Nothing.
        If IO.File.Exists(nomeArquivoXml) = False Or nomeArquivoXml.StartsWith(IO.Path.GetFullPath("\smart\temp\")) = False Then
            ret.Msg = "Arquivo não encontrado"
            Return ret
        End If
        Dim doc As New XmlDocument
        doc.Load(nomeArquivoXml)
        Dim status As String
        Dim msg, erroGenerico As XmlNode
        status = doc.SelectSingleNode("msg/it[id='status']/tx").InnerXml
        msg = doc.SelectSingleNode("msg/it[id='msg']/tx")
        erroGenerico = doc.SelectSingleNode("msg/it[id='erro']/tx")
        ret.Status = status
        ' The "msg" item takes precedence over the "erro" item; msg is read with InnerXml, so
        ' markup inside tx is kept, while erro uses InnerText. If neither exists, Msg stays
        ' Nothing.
        If IsNothing(msg) = False Then
            ret.Msg = msg.InnerXml
        Else
            If IsNothing(erroGenerico) = False Then
                ret.Msg = erroGenerico.InnerText
            End If
        End If

        ' Attached files are read only when status is "0"; any other status returns just Status
        ' and Msg.
        If status = "0" Then
            Dim nodoPdf, nodoArquivo As XmlNode
            Dim LOG = doc.SelectSingleNode("msg/it[id='LOG']/tx")
            nodoArquivo = doc.SelectSingleNode("msg/it[id='arquivo']/tx")
            nodoPdf = doc.SelectSingleNode("msg/it[id='pdf']/tx")
            ' A LOG item names a file in the temp folder whose whole text replaces Msg, and no
            ' file bytes are returned in that case.
            If IsNothing(LOG) = False Then
                'Se tiver log, é um erro não tratado
                Dim sr As System.IO.StreamReader
                sr = IO.File.OpenText("\smart\temp\" + LOG.InnerXml)
                ret.Msg = sr.ReadToEnd()
                'Retorna a mensagem de erro
                sr.Close()
            Else

                ' When both items exist, the "arquivo" file wins over the "pdf" file; the whole
                ' file is returned as raw bytes in File.
                If (IsNothing(nodoArquivo) = False) Or (IsNothing(nodoPdf) = False) Then
                    Dim bin() As Byte
                    If IsNothing(nodoArquivo) = False Then
                        bin = IO.File.ReadAllBytes("\smart\temp\" + nodoArquivo.InnerXml)
                    Else
                        bin = IO.File.ReadAllBytes("\smart\temp\" + nodoPdf.InnerXml)
                    End If
                    ret.File = bin
                    'Coloca o binário do PDF no item laudo
                End If
            End If


        End If
        Return ret
    End Function

    <WebMethod(Description:="Exportação do PDF")> _
    Public Function exportarPdf(ByVal sLogin As String, _
                               ByVal sSenha As String, _
                               ByVal nOsmSerie As Long, _
                               ByVal nOsmNum As Long) As String
        ' The variables are late-bound Objects, so Add, invoke and Get are resolved at run time
        ' against the COM object.
        Dim B2bExportacao, ret, retErro As Object
        B2bExportacao = CreateObject("smart.ucom_invoke_function")
        B2bExportacao.Add("login", sLogin)
        B2bExportacao.Add("senha", sSenha)
        B2bExportacao.Add("osm_serie", CStr(nOsmSerie))
        B2bExportacao.Add("osm_num", CStr(nOsmNum))
        B2bExportacao.Add("acao", "laudo_pdf")
        B2bExportacao.invoke("uof_ws_laudos", "weblaudo.pbd")

        ' Both outputs are read before choosing; Len on Nothing or on an empty value gives 0, so a
        ' missing "erro" returns the "xml" value.
        retErro = B2bExportacao.Get("erro")

        ret = B2bExportacao.Get("xml")
        If Len(retErro) > 0 Then 'Se deu erro, retora msg
            Return retErro
        Else
            Return ret
        End If
    End Function
    'Exportação de laudo

    'Exportação de XML
    <WebMethod(Description:="Exportação do XML")> _
    Public Function exportarXmlB2b(ByVal sLogin As String, _
                                   ByVal sSenha As String, _
                                   ByVal nOsmSerie As Long, _
                                   ByVal nOsmNum As Long, _
                                   ByVal dthrIni As DateTime, _
                                   ByVal dthrFim As DateTime, _
                                   ByVal layoutRtf As String) As String
        Dim B2bExportacao, ret, retErro As Object
        ' This and the later operations create the "smart11" ProgID, while exportarPdf creates
        ' "smart".
        B2bExportacao = CreateObject("smart11.ucom_invoke_function")
        B2bExportacao.Add("login", sLogin)
        B2bExportacao.Add("senha", sSenha)
        B2bExportacao.Add("osm_serie", CStr(nOsmSerie))
        B2bExportacao.Add("osm_num", CStr(nOsmNum))
        ' CStr formats each DateTime with the current culture's date and time pattern, so the text
        ' the component receives depends on the server's regional settings.
        B2bExportacao.Add("dthr_ini", CStr(dthrIni))
        B2bExportacao.Add("dthr_fim", CStr(dthrFim))
        B2bExportacao.Add("exp_rtf", layoutRtf)
        B2bExportacao.Add("acao", "b2b_xml_out")
        B2bExportacao.invoke("uof_ws_laudos", "weblaudo.pbd")

        retErro = B2bExportacao.Get("erro")

        ret = B2bExportacao.Get("xml")
        If Len(retErro) > 0 Then 'Se deu erro, retora msg
            Return retErro
        Else
            Return ret
        End If
    End Function

    <WebMethod(Description:="Callback da exportação do XML")> _
    Public Function exportarXmlB2bCallBack(ByVal sXmlRet As String) As B2bExportacaoRetorno
        Dim ret As New B2bExportacaoRetorno()
        Dim retorno As CallBackRetorno
        retorno = Me.callBack(sXmlRet)
        ret.Status = retorno.Status
        ret.Msg = retorno.Msg
        ret.Xml = retorno.File
        Return ret
    End Function


    'Importação de XML
    <WebMethod(Description:="Ixportação do XML")> _
    Public Function importarXmlB2b(ByVal sLogin As String, _
                                   ByVal sSenha As String, _
                                   ByVal sXml As String) As String
        Dim B2bInportacao, ret, retErro As Object
        B2bInportacao = CreateObject("smart11.ucom_invoke_function")
        B2bInportacao.Add("login", sLogin)
        B2bInportacao.Add("senha", sSenha)
        ' The whole XML document is passed as one string parameter, and the reply is read from
        ' "msg" rather than "xml".
        B2bInportacao.Add("xml", sXml)
        B2bInportacao.Add("acao", "b2b_xml_in")
        B2bInportacao.invoke("uof_ws_laudos", "weblaudo.pbd")

        retErro = B2bInportacao.Get("erro")

        ret = B2bInportacao.Get("msg")
        If Len(retErro) > 0 Then 'Se deu erro, retora msg
            Return retErro
        Else
            Return ret
        End If
    End Function


    <WebMethod(Description:="Autorização para importação de exames")> _
    Public Function autorizarImportacaoExameB2b(ByVal sLogin As String, _
                                  ByVal sSenha As String, _
                                  ByVal cpf As String, _
                                  ByVal nome As String, _
                                  ByVal dtNascimento As DateTime) As autorizarImportacaoExameB2bRetorno
        Dim ret As autorizarImportacaoExameB2bRetorno
        Dim retErro As String
        Dim B2bAutorizacao As Object
        B2bAutorizacao = CreateObject("smart11.ucom_invoke_function")
        B2bAutorizacao.Add("login", sLogin)
        B2bAutorizacao.Add("senha", sSenha)
        B2bAutorizacao.Add("cpf", cpf)
        B2bAutorizacao.Add("nome", nome)
        B2bAutorizacao.Add("dtNascimento", CStr(dtNascimento))
        B2bAutorizacao.Add("acao", "autorizacao_pac")
        B2bAutorizacao.invoke("uof_ws_laudos", "weblaudo.pbd")
        ' The error text doubles as the result: comparing with "" is also true for Nothing in
        ' Visual Basic, so no error becomes "OK", and otherwise the error text is returned. The
        ' cpf, nome and date inputs are echoed back unchanged.
        retErro = B2bAutorizacao.Get("erro")
        ret = New autorizarImportacaoExameB2bRetorno()
        ret.cpf = cpf
        ret.nome = nome
        ret.dtNascimento = dtNascimento
        ret.retorno = retErro
        If ret.retorno = "" Then
            ret.retorno = "OK"
        End If
        Return ret


    End Function

    <WebMethod(Description:="Desautorização para importação de exames")> _
    Public Function desautorizarImportacaoExameB2b(ByVal sLogin As String, _
                                  ByVal sSenha As String, _
                                  ByVal cpf As String, _
                                  ByVal nome As String, _
                                  ByVal dtNascimento As DateTime) As desautorizarImportacaoExameB2bRetorno
        Dim ret As desautorizarImportacaoExameB2bRetorno
        Dim retErro As String
        Dim B2bAutorizacao As Object
        B2bAutorizacao = CreateObject("smart11.ucom_invoke_function")
        B2bAutorizacao.Add("login", sLogin)
        B2bAutorizacao.Add("senha", sSenha)
        B2bAutorizacao.Add("cpf", cpf)
        B2bAutorizacao.Add("nome", nome)
        B2bAutorizacao.Add("dtNascimento", CStr(dtNascimento))
        ' Same steps as autorizarImportacaoExameB2b apart from the "desautorizacao_pac" action and
        ' the return type.
        B2bAutorizacao.Add("acao", "desautorizacao_pac")
        B2bAutorizacao.invoke("uof_ws_laudos", "weblaudo.pbd")
        retErro = B2bAutorizacao.Get("erro")
        ret = New desautorizarImportacaoExameB2bRetorno()
        ret.cpf = cpf
        ret.nome = nome
        ret.dtNascimento = dtNascimento
        ret.retorno = retErro
        If ret.retorno = "" Then
            ret.retorno = "OK"
        End If
        Return ret


    End Function

End Class
Public Class LaudoRetorno
    Public erro As String
    Public pdf As Byte()
End Class
''' <summary>
''' Result of callBack; File holds the raw bytes of the referenced file, or Nothing when no file was
''' read.
''' </summary>
Public Class CallBackRetorno
    Public Status As String
    Public Msg As String
    Public File As Byte()
End Class
Public Class B2bExportacaoRetorno
    Public Status As String
    Public Msg As String
    Public Xml As Byte()
End Class
Public Class autorizarImportacaoExameB2bRetorno
    Public cpf As String
    Public nome As String
    Public dtNascimento As DateTime
    Public retorno As String
End Class
Public Class desautorizarImportacaoExameB2bRetorno
    Public cpf As String
    Public nome As String
    Public dtNascimento As DateTime
    Public retorno As String
End Class
