' Stand-in for the lab system's COM server (smart.ucom_invoke_function / smart11.ucom_invoke_function):
' the laboratory system itself can't be had here. It keeps the arguments, does what "acao" asks with them
' and writes its answers under \smart\temp\ as the lab system does.
Namespace smart
    Public Class ucom_invoke_function
        Private Const Pasta As String = "\smart\temp\"
        Private ReadOnly valores As New Dictionary(Of String, String)

        Public Sub Add(ByVal nome As String, ByVal valor As String)
            valores(nome) = valor
        End Sub

        Public Function [Get](ByVal nome As String) As String
            If valores.ContainsKey(nome) Then Return valores(nome)
            Return ""
        End Function

        Public Sub invoke(ByVal funcao As String, ByVal biblioteca As String)
            If [Get]("login") = "" Or [Get]("senha") = "" Then
                valores("erro") = "Login ou senha não informados"
                Return
            End If
            IO.Directory.CreateDirectory(Pasta)
            Dim arquivo As String = Guid.NewGuid().ToString("N")
            Select Case [Get]("acao")
                Case "laudo_pdf"
                    IO.File.WriteAllBytes(Pasta & arquivo & ".pdf", Pdf("Laudo OS " & [Get]("osm_serie") & "/" & [Get]("osm_num")))
                    valores("xml") = Resposta("pdf", arquivo & ".pdf")
                Case "b2b_xml_out"
                    Dim exportacao = <exportacao>
                                         <osm_serie><%= [Get]("osm_serie") %></osm_serie>
                                         <osm_num><%= [Get]("osm_num") %></osm_num>
                                         <dthr_ini><%= [Get]("dthr_ini") %></dthr_ini>
                                         <dthr_fim><%= [Get]("dthr_fim") %></dthr_fim>
                                         <exp_rtf><%= [Get]("exp_rtf") %></exp_rtf>
                                     </exportacao>
                    exportacao.Save(Pasta & arquivo & ".xml")
                    valores("xml") = Resposta("arquivo", arquivo & ".xml")
                Case "b2b_xml_in"
                    Try
                        Dim raiz = XDocument.Parse([Get]("xml")).Root
                        valores("msg") = "XML importado: " & raiz.Name.LocalName & " com " & raiz.Elements().Count() & " elementos"
                    Catch ex As Xml.XmlException
                        valores("erro") = ex.Message
                    End Try
                Case "autorizacao_pac", "desautorizacao_pac"
                    If [Get]("cpf") = "" Then valores("erro") = "CPF não informado"
                Case Else
                    valores("erro") = "Ação desconhecida: " & [Get]("acao")
            End Select
        End Sub

        ' Writes the answer XML that Laudo.callBack reads and returns its name.
        Private Function Resposta(ByVal item As String, ByVal arquivo As String) As String
            Dim nome As String = "ret_" & IO.Path.ChangeExtension(arquivo, ".xml")
            Dim msg = <msg><it><id>status</id><tx>0</tx></it><it><id><%= item %></id><tx><%= arquivo %></tx></it></msg>
            msg.Save(Pasta & nome)
            Return nome
        End Function

        ' A one-page PDF showing texto.
        Private Shared Function Pdf(ByVal texto As String) As Byte()
            Dim conteudo As String = "BT /F1 14 Tf 72 720 Td (" & texto & ") Tj ET"
            Dim objetos() As String = {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                "<< /Length " & conteudo.Length & " >>" & vbLf & "stream" & vbLf & conteudo & vbLf & "endstream",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
            Dim saida As New Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim posicoes As New List(Of Integer)
            For i As Integer = 0 To objetos.Length - 1
                posicoes.Add(saida.Length)
                saida.Append(i + 1 & " 0 obj" & vbLf & objetos(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = saida.Length
            saida.Append("xref" & vbLf & "0 " & objetos.Length + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each posicao As Integer In posicoes
                saida.Append(posicao.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            saida.Append("trailer" & vbLf & "<< /Size " & objetos.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return Text.Encoding.ASCII.GetBytes(saida.ToString())
        End Function
    End Class
End Namespace

Namespace smart11
    Public Class ucom_invoke_function
        Inherits smart.ucom_invoke_function
    End Class
End Namespace
