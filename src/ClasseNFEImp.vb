' Provides electronic fiscal document helpers through the NFEImp interface. It builds a preview
' PDF for a movement by inserting a temporary note record, generating its XML and deleting the
' record afterwards. It renders PDFs from third-party NF-e, NFS-e and CT-e XML, and it fetches,
' merges, shows, prints and saves stored PDFs by control number. XML arguments may be plain text
' or gzip-compressed base64; ZIPDescompactaBase64RetornandoXML turns them into text first. A
' stateful group shares the DataSet and XmlDocument fields and must be called in order:
' CarregaXSD, then SetXMLAquivo or SetXMLText, then CarregaTabela or CarregaTabelaChave, and only
' then Regs and BuscaDado.
Imports System.Runtime.InteropServices
Imports CentralCompumate.Net

''' <summary>
''' With ClassInterfaceType.None, no class interface is generated for COM. COM callers reach these
''' members only through the implemented NFEImp interface, so ShowPDF, PrintPDF and the other public
''' members without an Implements clause are not visible to them that way.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
Public Class ClasseNFEImp
    Implements NFEImp

    ''' <summary>
    ''' Namespace URI given to the root elements that SalvarXMLDistribuicao and
    ''' SalvarXMLDistribuicaoCancelamento create.
    ''' </summary>
    Private xmlNameSpace As String = "http://www.portalfiscal.inf.br/nfe"
    ''' <summary>
    ''' Shared between CarregaXSD (which replaces it with a schema-only DataSet), SetXMLAquivo and
    ''' SetXMLText (which fill it), CarregaTabela and CarregaTabelaChave (which pick rows),
    ''' GetXMLText, and Show (which passes it to the form).
    ''' </summary>
    Private DS As New DataSet
    ''' <summary>
    ''' Holds the last XML loaded by SetXMLAquivo or SetXMLText; only BuscaDadoByTag reads it, and
    ''' it works on a reparsed copy.
    ''' </summary>
    Private xmlDoc As New Xml.XmlDocument
    ''' <summary>
    ''' Table picked by CarregaTabela; BuscaDado reads from it while Tipo is 0.
    ''' </summary>
    Private TB As DataTable
    ''' <summary>
    ''' Rows matched by CarregaTabelaChave; BuscaDado reads from them while Tipo is 1.
    ''' </summary>
    Private DR As DataRow()
    ''' <summary>
    ''' Row count of the current selection, set by CarregaTabela or CarregaTabelaChave and returned
    ''' by Regs.
    ''' </summary>
    Private RegCount As Integer
    ''' <summary>
    ''' Selects the row source for BuscaDado: 0 means the whole table TB, 1 means the filtered array
    ''' DR.
    ''' </summary>
    Private Tipo As Long

    ''' <summary>
    ''' ANSI entry point of the Windows shell API. DOCEPDFPrint uses it with the Print and PrintTo
    ''' verbs to hand a PDF to its registered application.
    ''' </summary>
    Private Declare Function ShellExecute _
    Lib "shell32.dll" Alias "ShellExecuteA" ( _
    ByVal hwnd As IntPtr, _
    ByVal lpOperation As String, _
    ByVal lpFile As String, _
    ByVal lpParameters As String, _
    ByVal lpDirectory As String, _
    ByVal nShowCmd As Integer) As IntPtr

    ''' <summary>
    ''' Returns True only after the preview PDF has been built and opened. Every early exit leaves
    ''' the result False, and any exit after the connection opens closes it first. The temporary
    ''' movimentonfe row (status -2) and its nfe.dbo.nfe XML are deleted before insertion and again
    ''' after display, so repeated previews don't pile up.
    ''' </summary>
    Public Function Espelho(byControle As String, byConexao As String, byCaminho As String) As Boolean Implements NFEImp.Espelho
        Dim Conn As New CentralCompumate.Net.Connection
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim RcrdPesquisa As New CentralCompumate.Net.Recordset
        Dim NFEMovimento As CentralCompumate.Net.Recordset, Arquivo As String, Pdf As CentralNFe.Net.PDFNFe
        Espelho = False
        ' Rejects non-numeric controls before any SQL is built, because byControle is concatenated
        ' into every query below.
        If Not IsNumeric(byControle) Then Exit Function
        Conn.ConnectionString = byConexao
        ' Copies server and credentials from the parsed connection string into the Commander so
        ' ConectarBase can open Conn; this setup block is repeated in the other database methods.
        Cmdr.Caminho = byCaminho
        Cmdr.Servidor = Conn.Server
        Cmdr.Usuario = Conn.uid
        Cmdr.Senha = Conn.pwd
        Dim CE As String = ""
        If Not (Cmdr.ConectarBase(Conn, Conn.Database, CE)) Then
            MsgBox(CE)
            Exit Function
        End If

        Dim myNFE As New CentralNFe.Net.NFE(Cmdr, Conn)
        Dim RcrdNota As New CentralCompumate.Net.Recordset
        ' The movement must exist and carry no note number; an already-issued note is shown from
        ' its own document instead of a preview.
        RcrdNota.Open("select * from Movimento where Controle = " & byControle, Conn, )
        If Not (RcrdNota.EOF) Then
            If RcrdNota("nota") > 0 Then
                MsgBox("Movimento já possui nota. Visualize a nota original.")
                Conn.Close()
                Exit Function
            End If
        Else
            Conn.Close()
            Exit Function
        End If

        ' Any movimentonfe row whose status is not -2 counts as a real note; status -2 rows are
        ' leftovers from earlier previews and are purged just below.
        RcrdPesquisa.Open("select * from movimentonfe where status <> -2 and controle = " & byControle, Conn, )
        If Not (RcrdPesquisa.EOF) Then
            MsgBox("Movimento já possui nota. Visualize a nota original.")
            Conn.Close()
            Exit Function
        End If
        ' Deletes the generated XML before its movimentonfe row, because the join on
        ' movimentonfe.status = -2 is what finds it.
        Conn.Execute("delete nfe from nfe.dbo.nfe as nfe inner join movimentonfe on nfe.controle = movimentonfe.controle where movimentonfe.status = -2 and movimentonfe.controle = " & byControle)
        Conn.Execute("delete from movimentonfe where status = -2 and controle = " & byControle)
        ' Resets the movement's series to '0' before generation.
        Conn.Execute("update movimento set serie = '0' where controle = " & byControle)
        Dim RcrdFilial As New CentralCompumate.Net.Recordset
        Dim SQLFilial As String
        SQLFilial = "select filial.VersaoNFe, Filial.TipoDocumento, Filial.TagIPINFe, Filial.NFCeTokenID, Filial.NFCeToken, Filial.Certificado,Filial.CertificadoSenha,"
        SQLFilial = SQLFilial & " filial.CertificadoA3,Filial.CertificadoA3Senha, ufregiao.codigoibge as cUF, filial.codigo,filial.usarnfe, filial.Enquadramento, filial.horarioverao, Filial.Pis,"
        SQLFilial = SQLFilial & " Filial.cofins,  Filial.CNAE,Filial.IM,Filial.CodigoServico, Filial.nome,Filial.razaosocial, filial.endereco,NUMEROENDERECO,filial.bairro,filial.cep, documento,filial.uf,"
        SQLFilial = SQLFilial & " cidade.codigomunicipiofol as CidadeIBGE, cidade.nome as nomecidade, filial.uf, codpais,fone,filial.ie,filial.CodigoRegimeTributario, Filial.NaoCalculaIPI, Filial.fusohorario,"
        SQLFilial = SQLFilial & " Filial.TipoEmpresa, EnderecoComplemento, Filial.CBS"
        SQLFilial = SQLFilial & " from crp0001.dbo.Filial as Filial"
        SQLFilial = SQLFilial & "  left join cidade on filial.codigocidade = cidade.codigo"
        SQLFilial = SQLFilial & " left join ufregiao on filial.uf = ufregiao.estado "
        ' The branch is taken from the movement's Filial column; its ufregiao and cidade joins
        ' supply the state and city IBGE codes the generator reads from RcrdFilial.
        SQLFilial = SQLFilial & " where filial.codigo = " & RcrdNota("Filial")
        RcrdFilial.Open(SQLFilial, Conn, )
        If RcrdFilial.EOF() Then
            Conn.Close()
            Exit Function
        End If
        ' Copies the NotaSaidaIgnorarComplItemNaNota default entry into MovimentoAux for this
        ' control, using 0 when the entry is null.
        Conn.Execute("UPDATE MovimentoAux SET IgnorarComplItemNaNota = " & Cmdr.ValNull(Cmdr.BuscaEntradaPadrao("NotaSaidaIgnorarComplItemNaNota", Conn), 0) & " WHERE Controle = " & byControle)

        ' Clear empties the recordset's field list so Add can build the column/value pairs that
        ' Insert() turns into the VALUES part of the insert below.
        RcrdPesquisa.Clear()
        RcrdPesquisa.Add("controle", byControle, CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("controleORIGINAL", byControle, CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("finNFE", 0, CentralCompumate.Net.Recordset.TP.fc_text)
        ' Status -2 marks the row as temporary; the cleanup statements before and after generation
        ' match on this value.
        RcrdPesquisa.Add("Status", -2, CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("Ambiente", 2, CentralCompumate.Net.Recordset.TP.fc_int)
        RcrdPesquisa.Add("ModeloNFE", 55, CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("FilialNfe", RcrdNota("Filial"), CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("DataNfe", CDate(RcrdNota("Data")), CentralCompumate.Net.Recordset.TP.fc_date)
        ' StrDup gives "99999999". The failure cleanup further down matches Numero = 99999999 to
        ' remove exactly this placeholder.
        RcrdPesquisa.Add("Numero", StrDup(8, "9"), CentralCompumate.Net.Recordset.TP.fc_text)
        RcrdPesquisa.Add("Versao", RcrdFilial.Fields("VersaoNFe"), CentralCompumate.Net.Recordset.TP.fc_float)
        Conn.Execute("insert into movimentonfe " & RcrdPesquisa.Insert())

        ' Reopens the inserted row so later fields such as notanfe, protocolo and StatusCancelar
        ' come from the database, not from the values just written.
        RcrdPesquisa.Open("select * from movimentonfe where controle = " & byControle, Conn, )
        If RcrdPesquisa.EOF() Then
            Conn.Close()
            Exit Function
        End If

        ' The schema set is picked by the branch's VersaoNFe, so it must be loaded before
        ' generation.
        myNFE.CarregaXSDeSchema(RcrdFilial.Fields("VersaoNFe"), byCaminho)

        ' Generation is skipped for version "3.10". The XML lookup below then finds a row only if
        ' one already exists for the control.
        If RcrdFilial.Fields("VersaoNFe") <> "3.10" Then
            myNFE.GerarNFE4(RcrdFilial, RcrdPesquisa, 0, True)
        End If


        NFEMovimento = New CentralCompumate.Net.Recordset
        ' GerarNFE4 is expected to store its XML in nfe.dbo.nfe under the same control; when
        ' nothing is found the placeholder rows are removed and False is returned.
        NFEMovimento.Open("select xml from nfe.dbo.nfe where controle = " & byControle, Conn, )
        If NFEMovimento.EOF() Then
            MsgBox("Xml não encontrado.")
            ' This cleanup also accepts status 2, but only for the placeholder number 99999999.
            Conn.Execute("delete nfe from nfe.dbo.nfe as nfe inner join movimentonfe on nfe.controle = movimentonfe.controle WHERE Numero = 99999999 AND (movimentonfe.status = -2 OR movimentonfe.status = 2) and movimentonfe.controle = " & byControle)
            Conn.Execute("delete from movimentonfe WHERE Numero = 99999999 AND (movimentonfe.status = -2 OR movimentonfe.status = 2) and movimentonfe.controle = " & byControle)
            Conn.Close()
            Exit Function
        End If

        Pdf = New CentralNFe.Net.PDFNFe(Cmdr, Conn)
        Try
            ' Folder creation errors are swallowed; a missing folder surfaces later as a failure
            ' from Processar, which is reported.
            If Not (IO.Directory.Exists(Cmdr.Path & "\")) Then
                IO.Directory.CreateDirectory(Cmdr.Path & "\")
            End If
        Catch ex As Exception

        End Try
        ' File base name built from the reopened row. For example, notanfe 123, protocolo P and
        ' Versao 4.00 give Path\NFe_123_P_v4.00-procNFe, with ".pdf" added at use.
        Arquivo = Cmdr.Path & "\NFe_" & RcrdPesquisa.Fields("notanfe") & "_" & RcrdPesquisa.Fields("protocolo") & "_v" & RcrdPesquisa.Fields("Versao") & "-procNFe"
        Try
            ' The logo path is built from the branch code, e.g. branch 3 gives
            ' Caminho\NFE\logotipo3.jpg.
            Pdf.Processar(Arquivo & ".pdf", Cmdr.Caminho & "\nfe", NFEMovimento("xml"), "", Cmdr.Caminho & "\NFE\logotipo" & RcrdPesquisa.Fields("FilialNFe") & ".jpg", RcrdPesquisa.Fields("FilialNFe"), RcrdPesquisa.Fields("StatusCancelar"), False)
        Catch ex As Exception
            MsgBox("Não foi possível gerar arquivo: " & Arquivo & ".pdf - erro: " & ex.Message)
            Conn.Close()
            Exit Function
        End Try

        Try
            ' A user setting of 1 hands the file to the system's default PDF application; any
            ' other value, or the default "0", opens the built-in viewer form.
            If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
                Process.Start(Arquivo & ".pdf")
            Else
                Dim frm As New frmPDF
                frm.Text = "ESPELHO"
                frm.PdfViewer1.Document = PdfiumViewer.PdfDocument.Load(Arquivo & ".pdf")
                frm.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.CutMargin
                ' A second setting switches printing from CutMargin to ShrinkToMargin so oversized
                ' pages fit the paper.
                If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "ReduzirPaginaMuitoGrande", "0"), "**") = 1 Then frm.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.ShrinkToMargin
                frm.WindowState = FormWindowState.Maximized
                ' Show is non-modal, so the temporary rows below are deleted while the form is
                ' still open. The PDF file stays on disk.
                frm.Show()
            End If
        Catch ex As Exception
            MsgBox("Não foi possível abrir arquivo: " & Arquivo & ".pdf - erro: " & ex.Message)
            Conn.Close()
            Exit Function
        End Try

        Conn.Execute("delete nfe from nfe.dbo.nfe as nfe inner join movimentonfe on nfe.controle = movimentonfe.controle where movimentonfe.status = -2 and movimentonfe.controle = " & byControle)
        Conn.Execute("delete from movimentonfe where status = -2 and controle = " & byControle)
        Espelho = True
        Conn.Close()


    End Function

    ''' <summary>
    ''' Renders a third-party NF-e XML to Path\EspelhoNFeTerceiros.pdf. It then copies the PDF to
    ''' bySalvarCaminhoCompleto when one is given; otherwise it opens the PDF in the default
    ''' application or the merged viewer. Returns False when connecting, rendering or opening with
    ''' the default application fails.
    ''' </summary>
    Public Function EspelhoNFeXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal byFilial As Integer = 1, Optional bySalvarCaminhoCompleto As String = "") As Boolean Implements NFEImp.EspelhoNFeXMLTerceiros
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        Dim Conn As New CentralCompumate.Net.Connection
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim C As String, Pdf As CentralNFe.Net.PDFNFe
        EspelhoNFeXMLTerceiros = False
        Conn.ConnectionString = byConexao
        Cmdr.Caminho = byCaminho
        Cmdr.Servidor = Conn.Server
        Cmdr.Usuario = Conn.uid
        Cmdr.Senha = Conn.pwd
        Dim CE As String = ""
        If Not (Cmdr.ConectarBase(Conn, Conn.Database, CE)) Then
            MsgBox(CE)
            Exit Function
        End If

        Dim CodigoEmpresa As Integer
        Pdf = New CentralNFe.Net.PDFNFe(Cmdr, Conn)
        Dim R As New CentralCompumate.Net.Recordset

        ' The Empresa code is read, but CodigoEmpresa then takes the byFilial value (default 1).
        ' That value is what Processar receives.
        R.Open("SELECT Codigo FROM Empresa", Conn, )
        If Not (R.EOF) Then
            CodigoEmpresa = R("Codigo")
        End If
        CodigoEmpresa = byFilial
        Try
            If Not (IO.Directory.Exists(Cmdr.Path & "\")) Then
                IO.Directory.CreateDirectory(Cmdr.Path & "\")
            End If
        Catch ex As Exception

        End Try
        ' A fixed file name means each call overwrites the previous third-party preview.
        C = Cmdr.Path & "\EspelhoNFeTerceiros.pdf"
        Try
            Pdf.Processar(C, Cmdr.Caminho & "\nfe", byXML, "", "", CodigoEmpresa, 0, True)
        Catch ex As Exception
            MsgBox("Não foi possível gerar arquivo: " & C & " - erro: " & ex.Message)
            Conn.Close()
            Exit Function
        End Try

        ' A target path takes priority over viewing. An existing file there is deleted first,
        ' because FileCopy won't overwrite it.
        If bySalvarCaminhoCompleto <> "" Then
            If IO.File.Exists(bySalvarCaminhoCompleto) Then
                IO.File.Delete(bySalvarCaminhoCompleto)
            End If
            FileCopy(C, bySalvarCaminhoCompleto)
        ElseIf Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
            Try
                Process.Start(C)
            Catch ex As Exception
                Exit Function
            End Try
        Else
            ' C already exists at this point, so DOCEPDFMergedShow takes its copy branch. It needs
            ' no control numbers and makes no database lookup.
            DOCEPDFMergedShow(C, "", byConexao, C, True, True, "Visualização NF-e")
        End If

        Conn.Close()
        EspelhoNFeXMLTerceiros = True
    End Function

    ''' <summary>
    ''' Same flow as EspelhoNFeXMLTerceiros for a national NFS-e XML. Success is judged from the
    ''' text Processar returns rather than from an exception: any return containing "Erro" is
    ''' reported and gives False.
    ''' </summary>
    Public Function EspelhoNFSeNacXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal bySalvarCaminhoCompleto As String = "") As Boolean Implements NFEImp.EspelhoNFSeNacXMLTerceiros
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        Dim Conn As New CentralCompumate.Net.Connection
        Dim Cmdr As New CentralCompumate.Net.Commander
        Conn.ConnectionString = byConexao
        Cmdr.Caminho = byCaminho
        Cmdr.Servidor = Conn.Server
        Cmdr.Usuario = Conn.uid
        Cmdr.Senha = Conn.pwd
        Dim CE As String = ""
        If Not (Cmdr.ConectarBase(Conn, Conn.Database, CE)) Then
            MsgBox(CE)
            Exit Function
        End If

        Try
            If Not IO.Directory.Exists(Cmdr.Path & "\") Then
                IO.Directory.CreateDirectory(Cmdr.Path & "\")
            End If
        Catch ex As Exception

        End Try

        Dim caminhoPDF As String = Cmdr.Path & "\EspelhoNFSeNacTerceiros.pdf"
        ' The constructor receives the XML, the output path and the value 99; Processar then
        ' writes the PDF to caminhoPDF.
        Dim myPDF As New CentralNFe.Net.PDFNFSeNacional(Cmdr, Conn, byXML, caminhoPDF, 99)
        Dim retorno As String = ""
        retorno = myPDF.Processar
        ' Contains is case-sensitive, so only the exact text "Erro" marks a failure.
        If retorno.Contains("Erro") Then
            MsgBox("Não foi possível gerar arquivo: " & caminhoPDF & " / " & retorno)
            Conn.Close()
            Exit Function
        Else
            If bySalvarCaminhoCompleto <> "" Then
                If IO.File.Exists(bySalvarCaminhoCompleto) Then
                    IO.File.Delete(bySalvarCaminhoCompleto)
                End If
                FileCopy(caminhoPDF, bySalvarCaminhoCompleto)
            ElseIf Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
                Try
                    Process.Start(caminhoPDF)
                Catch ex As Exception
                    Exit Function
                End Try
            Else
                DOCEPDFMergedShow(caminhoPDF, "", byConexao, caminhoPDF, True, True, "Visualização NSF-e")
            End If
            Conn.Close()
        End If

        EspelhoNFSeNacXMLTerceiros = True

    End Function

    ''' <summary>
    ''' Loads the same file twice: into xmlDoc for BuscaDadoByTag and into DS for the table readers.
    ''' DS.Clear drops rows but keeps tables, so a schema set by CarregaXSD still shapes the read.
    ''' </summary>
    Public Sub SetXMLAquivo(byArquivo As String) Implements NFEImp.SetXMLAquivo
        xmlDoc.Load(byArquivo)
        DS.Clear()
        DS.ReadXml(byArquivo)
    End Sub

    ''' <summary>
    ''' Writes the (decompressed if needed) XML text unchanged, as UTF-8 without a byte-order mark,
    ''' replacing any existing file.
    ''' </summary>
    Public Sub SalvarXML(byXML As String, byArquivo As String) Implements NFEImp.SalvarXML
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        Dim SW As New IO.StreamWriter(byArquivo, False, New System.Text.UTF8Encoding(False), 512)
        SW.Write(byXML)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Builds an nfeProc document: the note XML as the first child of the root, then the matching
    ''' protNFe from the protocol XML. An empty or blank protocol yields a root with only the note.
    ''' </summary>
    Public Sub SalvarXMLDistribuicao(byXML As String, byXMLProt As String, byChave As String, byArquivo As String, byVersao As String) Implements NFEImp.SalvarXMLDistribuicao
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)
        byXMLProt = ZIPDescompactaBase64RetornandoXML(byXMLProt)

        ' This local document shadows the xmlDoc field, so the shared state used by BuscaDadoByTag
        ' is not touched.
        Dim xmlDoc = New Xml.XmlDocument()
        Dim Nota As Xml.XmlElement = xmlDoc.CreateElement("nfeProc", xmlNameSpace)
        Dim Fragmento As Xml.XmlDocumentFragment, xmlDocProt As Xml.XmlDocument, Protocolo As Xml.XmlElement

        xmlDocProt = New Xml.XmlDocument
        Protocolo = Nothing
        ' The declaration is added as a processing instruction so OuterXml starts with the UTF-8
        ' XML declaration.
        xmlDoc.AppendChild(xmlDoc.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))

        Nota.SetAttribute("versao", byVersao)
        xmlDoc.AppendChild(Nota)

        Fragmento = xmlDoc.CreateDocumentFragment
        ' Setting InnerXml on a fragment parses byXML in the context of the new document, so the
        ' note's nodes can be appended without ImportNode.
        Fragmento.InnerXml = byXML
        Nota.AppendChild(Fragmento)

        If Trim(byXMLProt) <> "" Then
            xmlDocProt.LoadXml(byXMLProt)
            ' The loop stops at the first protNFe whose cStat is "100" and whose chNFe equals
            ' byChave.
            For i As Long = 0 To xmlDocProt.GetElementsByTagName("protNFe").Count - 1
                Protocolo = xmlDocProt.GetElementsByTagName("protNFe").Item(i)
                If Protocolo.GetElementsByTagName("cStat").Item(0).InnerText = "100" And _
                Protocolo.GetElementsByTagName("chNFe").Item(0).InnerText = byChave Then
                    Exit For
                End If
            Next

            Fragmento = xmlDoc.CreateDocumentFragment
            ' Protocolo is Nothing only when the protocol XML has no protNFe elements; then an
            ' empty fragment is appended.
            If Not (IsNothing(Protocolo)) Then Fragmento.InnerXml = Protocolo.OuterXml
            Nota.AppendChild(Fragmento)
        End If

        ' Same UTF-8 no-BOM writer as SalvarXML; OuterXml includes the declaration added above.
        Dim SW As New IO.StreamWriter(byArquivo, False, New System.Text.UTF8Encoding(False), 512)
        SW.Write(xmlDoc.OuterXml)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Writes an already assembled distribution XML (plain or gzip base64) as-is, like SalvarXML.
    ''' It is not part of the NFEImp interface.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoCCE(byXMLDistribuicao As String, byArquivo As String)
        byXMLDistribuicao = ZIPDescompactaBase64RetornandoXML(byXMLDistribuicao)
        Dim SW As New IO.StreamWriter(byArquivo, False, New System.Text.UTF8Encoding(False), 512)
        SW.Write(byXMLDistribuicao)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Builds a procCancNFe document: the cancNFe element taken from the request XML, followed by
    ''' the retCancNFe whose cStat is "101" and whose chNFe equals byChave.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoCancelamento(byXMLcancNFe As String, byXMLretCancNFe As String, byChave As String, byArquivo As String, byVersao As String) Implements NFEImp.SalvarXMLDistribuicaoCancelamento
        byXMLcancNFe = ZIPDescompactaBase64RetornandoXML(byXMLcancNFe)
        byXMLretCancNFe = ZIPDescompactaBase64RetornandoXML(byXMLretCancNFe)

        Dim xmlDoc = New Xml.XmlDocument()
        Dim Nota As Xml.XmlElement = xmlDoc.CreateElement("procCancNFe", xmlNameSpace)
        Dim Fragmento As Xml.XmlDocumentFragment, xmlDocAux As Xml.XmlDocument, ProtocoloCancel As Xml.XmlElement

        xmlDocAux = New Xml.XmlDocument
        ProtocoloCancel = Nothing
        xmlDoc.AppendChild(xmlDoc.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8"""))

        Nota.SetAttribute("versao", byVersao)
        xmlDoc.AppendChild(Nota)

        ' The same helper document is reused for the request and then the response; the cancNFe
        ' fragment is copied out before the second LoadXml replaces it.
        xmlDocAux.LoadXml(byXMLcancNFe)
        Fragmento = xmlDoc.CreateDocumentFragment
        Fragmento.InnerXml = xmlDocAux.GetElementsByTagName("cancNFe").Item(0).OuterXml
        Nota.AppendChild(Fragmento)

        If Trim(byXMLretCancNFe) <> "" Then
            xmlDocAux.LoadXml(byXMLretCancNFe)
            For i As Long = 0 To xmlDocAux.GetElementsByTagName("retCancNFe").Count - 1
                ProtocoloCancel = xmlDocAux.GetElementsByTagName("retCancNFe").Item(i)
                If ProtocoloCancel.GetElementsByTagName("cStat").Item(0).InnerText = "101" And _
                ProtocoloCancel.GetElementsByTagName("chNFe").Item(0).InnerText = byChave Then
                    Exit For
                End If
            Next
            Fragmento = xmlDoc.CreateDocumentFragment
            Fragmento.InnerXml = ProtocoloCancel.OuterXml
            Nota.AppendChild(Fragmento)
        End If

        Dim SW As New IO.StreamWriter(byArquivo, False, New System.Text.UTF8Encoding(False), 512)
        SW.Write(xmlDoc.OuterXml)
        SW.Close()
    End Sub

    ''' <summary>
    ''' Returns the DataSet's data as XML; any edits made to DS since loading are included.
    ''' </summary>
    Public Function GetXMLText() As String Implements NFEImp.GetXMLText
        Return DS.GetXml
    End Function

    ''' <summary>
    ''' Same as SetXMLAquivo but from text. DS reads through an XmlReader over a StringReader so
    ''' that the text is not taken as a file path.
    ''' </summary>
    Public Sub SetXMLText(byXML As String) Implements NFEImp.SetXMLText
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        xmlDoc.LoadXml(byXML)
        DS.Clear()
        DS.ReadXml(Xml.XmlReader.Create(New IO.StringReader(byXML)))
    End Sub

    Public Function Regs() As Integer Implements NFEImp.Regs
        Return RegCount
    End Function

    ''' <summary>
    ''' Chooses a whole table. DS.Tables returns Nothing for an unknown name, and the Rows access
    ''' then throws. Tipo 0 tells BuscaDado to index TB.Rows.
    ''' </summary>
    Public Sub CarregaTabela(byTabela As String) Implements NFEImp.CarregaTabela
        TB = DS.Tables(byTabela)
        RegCount = TB.Rows.Count
        Tipo = 0
    End Sub

    ''' <summary>
    ''' Reads a cell as text from whichever selection was loaded last. DBNull gives "", other values
    ''' are converted to String by VB's implicit conversion. byLinha is zero-based and is not
    ''' range-checked.
    ''' </summary>
    Public Function BuscaDado(byColuna As String, byLinha As Integer) As String Implements NFEImp.BuscaDado
        If Tipo = 1 Then
            If IsDBNull(DR(byLinha)(byColuna)) Then
                Return ""
            End If
            Return DR(byLinha)(byColuna)
        End If

        If IsDBNull(TB.Rows(byLinha)(byColuna)) Then
            Return ""
        End If
        Return TB.Rows(byLinha)(byColuna)
    End Function

    ''' <summary>
    ''' Walks the loaded XML by tag path. Example: byTagName "det/prod", byColuna "cProd", byLinha 1
    ''' takes the second det element anywhere in the document, then the first prod below it, then
    ''' the first cProd below that, and returns its InnerText. Any missing step returns "".
    ''' </summary>
    Public Function BuscaDadoByTag(byTagName As String, byColuna As String, byLinha As Integer) As String Implements NFEImp.BuscaDadoByTag
        Dim xmlDoc As Xml.XmlDocument
        Dim E As Xml.XmlElement, N As Xml.XmlNodeList, J As Long, Part As String()
        xmlDoc = New Xml.XmlDocument
        ' Parses a copy of the field document; lookups run on the copy, never on the shared
        ' xmlDoc.
        xmlDoc.LoadXml(Me.xmlDoc.InnerXml)
        Part = Split(byTagName, "/")
        If UBound(Part) = -1 Then
            Return ""
        End If

        N = xmlDoc.GetElementsByTagName(Part(0))
        ' byLinha counts only elements matching the first path segment, so it is independent of
        ' the DataSet rows used by BuscaDado.
        If byLinha > N.Count - 1 Then
            Return ""
        End If

        E = N(byLinha)
        ' GetElementsByTagName searches all descendants, so later segments may match at any depth,
        ' not only direct children.
        For J = 1 To UBound(Part)
            N = E.GetElementsByTagName(Part(J))
            If N.Count = 0 Then
                Return ""
            End If
            E = N(0)
        Next

        N = E.GetElementsByTagName(byColuna)
        If N.Count = 0 Then
            Return ""
        End If

        E = N(0)
        Return E.InnerText
    End Function

    ''' <summary>
    ''' Replaces DS with a new DataSet holding only the schema. Tables read afterwards by
    ''' SetXMLAquivo or SetXMLText then follow the XSD layout.
    ''' </summary>
    Public Sub CarregaXSD(byArquivo As String) Implements NFEImp.CarregaXSD
        DS = New DataSet
        DS.ReadXmlSchema(byArquivo)
    End Sub

    ''' <summary>
    ''' byChave is a DataTable.Select filter expression such as "id = 'x'". No match gives an empty
    ''' array, so UBound is -1 and RegCount is 0.
    ''' </summary>
    Public Sub CarregaTabelaChave(byTabela As String, byChave As String) Implements NFEImp.CarregaTabelaChave
        DR = DS.Tables(byTabela).Select(byChave)
        RegCount = UBound(DR) + 1
        Tipo = 1
    End Sub

    ''' <summary>
    ''' Opens the non-modal visualization form with the decompressed note and protocol XML plus the
    ''' current DS. An empty protocol skips decompression and is passed as "".
    ''' </summary>
    Public Sub Show(byXML As String, byXMLProt As String, byChave As String, byProtocolo As String, byVersao As String, byErro As String) Implements NFEImp.Show
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        Dim H As frmVisualizar

        If byXMLProt <> "" Then
            byXMLProt = ZIPDescompactaBase64RetornandoXML(byXMLProt)
        End If

        H = New frmVisualizar
        H.Carrega(byXML, byXMLProt, byChave, byProtocolo, byVersao, byErro, DS)
        H.Show()
    End Sub

    ''' <summary>
    ''' Opens a PDF file in the built-in viewer form, maximised on request, modal or not. It is not
    ''' part of the NFEImp interface.
    ''' </summary>
    Public Sub ShowPDF(byTitulo As String, byArquivo As String, byModal As Boolean, byMaximizado As Boolean)
        Dim H As frmPDF
        H = New frmPDF
        H.Text = byTitulo
        H.PdfViewer1.Document = PdfiumViewer.PdfDocument.Load(byArquivo)
        If byMaximizado Then
            H.WindowState = FormWindowState.Maximized
        End If
        If Not (byModal) Then
            H.Show()
        Else
            H.ShowDialog()
        End If
    End Sub

    Public Sub PrintPDF(byArquivo As String, byImpressora As String)
        Dim PDF As PdfiumViewer.PdfDocument
        PDF = PdfiumViewer.PdfDocument.Load(byArquivo)
        ' printdoc is typed as Object, so the PrinterSettings and Print calls below are
        ' late-bound.
        Dim printdoc As Object = PDF.CreatePrintDocument(PdfiumViewer.PdfPrintMode.ShrinkToMargin)
        printdoc.DocumentName = "CTe Orbisoft"
        ' No printer dialog is shown; the document goes straight to the named printer with
        ' ShrinkToMargin scaling.
        printdoc.PrinterSettings.PrinterName = byImpressora
        printdoc.Print()
        PDF.Dispose()
    End Sub

    ''' <summary>
    ''' Decodes the base64 text and writes the bytes to a new file. FileMode.CreateNew throws when
    ''' the file already exists, so callers must remove an old file first.
    ''' </summary>
    Public Sub SalvarPDFBase64String(byCaminhoNomeArquivo As String, byBase64String As String) Implements NFEImp.SalvarPDFBase64String
        Dim pdf() As Byte
        pdf = Convert.FromBase64String(byBase64String)
        Dim newFile As New IO.FileStream(byCaminhoNomeArquivo, IO.FileMode.CreateNew)
        Dim binWriter As New IO.BinaryWriter(newFile)
        binWriter.Write(pdf, 0, pdf.Length)
        binWriter.Close()
    End Sub

    ''' <summary>
    ''' Shows one stored PDF. The file is copied (or extracted from DOCE..PDF by byControle when
    ''' missing) into a Visualizacao subfolder of the Commander path under its own file name, and
    ''' that copy is opened. On success byCaminhoNomeArquivo is set to the copy's path.
    ''' </summary>
    Public Function DOCEPDFShow(ByRef byCaminhoNomeArquivo As String, byControle As Double, byConexao As String, byCaminho As String, byModal As Boolean, byMaximizado As Boolean, byTitulo As String) As Boolean Implements NFEImp.DOCEPDFShow
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        ' Pasta is read from a fresh Commander before Caminho or any other property is set on it.
        Dim E As String = "", Pasta As String = Cmdr.Path, NovoArquivo As String
        Dim Part As String() = Split(byCaminhoNomeArquivo, "\")
        DOCEPDFShow = False
        If Right(Pasta, 1) <> "\" Then Pasta = Pasta & "\"
        Pasta = Pasta & "Visualizacao\"
        If Not (IO.Directory.Exists(Pasta)) Then
            IO.Directory.CreateDirectory(Pasta)
        End If
        ' The copy keeps the source's file name. For example, D:\docs\NF1.pdf becomes
        ' Pasta\Visualizacao\NF1.pdf.
        NovoArquivo = Pasta & Part(UBound(Part))
        ' The old copy is deleted first so a file still locked by a viewer is reported as an error
        ' instead of being shown stale.
        If IO.File.Exists(NovoArquivo) Then
            Try
                IO.File.Delete(NovoArquivo)
            Catch ex As Exception
                MsgBox("Não foi possível apagar o arquivo [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        ' Only a missing source needs the database. The stored PDF is written both to the
        ' requested path, recreating it, and to the viewing copy.
        If Not (IO.File.Exists(byCaminhoNomeArquivo)) Then
            Conn.ConnectionString = byConexao
            Cmdr.Caminho = byCaminho
            Cmdr.Servidor = Conn.Server
            Cmdr.Usuario = Conn.uid
            Cmdr.Senha = Conn.pwd
            If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If

            R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & byControle, Conn, )
            If Not (R.EOF) Then
                Try
                    Dim ByteStream() As Byte
                    ' The Arquivo column comes back as a string and is turned into bytes with the
                    ' system's default ANSI code page.
                    ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                    IO.File.WriteAllBytes(byCaminhoNomeArquivo, ByteStream)
                    IO.File.WriteAllBytes(NovoArquivo, ByteStream)
                Catch ex As Exception
                    Conn.Close()
                    MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & byCaminhoNomeArquivo, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End Try
            Else
                Conn.Close()
                MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & byControle, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If
            Conn.Close()
        Else
            Try
                IO.File.Copy(byCaminhoNomeArquivo, NovoArquivo, True)
            Catch ex As Exception
                MsgBox("Não foi possível copiar o arquivo [" & byCaminhoNomeArquivo & "] para [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        Try
            If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
                ' Window style 3 opens the default application maximised; the file path is passed
                ' to rundll32 unquoted.
                Shell("rundll32.exe url.dll,FileProtocolHandler " & NovoArquivo, 3)
            Else
                Dim frmPDF As New frmPDF
                frmPDF.Text = byTitulo
                frmPDF.PdfViewer1.Document = PdfiumViewer.PdfDocument.Load(NovoArquivo)
                frmPDF.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.CutMargin
                If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "ReduzirPaginaMuitoGrande", "0"), "**") = 1 Then frmPDF.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.ShrinkToMargin
                If byMaximizado Then
                    frmPDF.WindowState = FormWindowState.Maximized
                End If
                If Not byModal Then
                    frmPDF.Show()
                Else
                    frmPDF.ShowDialog()
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
            Exit Function
        End Try

        byCaminhoNomeArquivo = NovoArquivo
        DOCEPDFShow = True
    End Function

    ''' <summary>
    ''' Shows several PDFs merged into one. byCaminhoNomeArquivos and byControles are parallel
    ''' comma-separated lists; the control at a given position is used only when the file at that
    ''' position is missing. The merged result is written to Visualizacao\Visualizacao&lt;user
    ''' name&gt;.pdf under the Commander path.
    ''' </summary>
    Public Function DOCEPDFMergedShow(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, byModal As Boolean, byMaximizado As Boolean, byTitulo As String) As Boolean Implements NFEImp.DOCEPDFMergedShow
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        Dim E As String = "", Pasta As String = Cmdr.Path, NovoArquivo As String
        Dim Part As String(), I As Long, A As String(), B As String(), P As Integer
        A = Split(byCaminhoNomeArquivos, ",")
        B = Split(byControles, ",")
        DOCEPDFMergedShow = False
        If Right(Pasta, 1) <> "\" Then Pasta = Pasta & "\"
        Pasta = Pasta & "Visualizacao\"
        If Not (IO.Directory.Exists(Pasta)) Then
            IO.Directory.CreateDirectory(Pasta)
        End If
        ' Naming the merged file after the Windows user keeps users who share the folder from
        ' overwriting each other's previews.
        NovoArquivo = Pasta & "Visualizacao" & Environment.UserName & ".pdf"
        If IO.File.Exists(NovoArquivo) Then
            Try
                IO.File.Delete(NovoArquivo)
            Catch ex As Exception
                MsgBox("Não foi possível apagar o arquivo [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        For I = 0 To UBound(A)
            Part = Split(A(I), "\")

            ' A missing file is recreated at its own path from the database. Paths containing
            ' "GNRE" read a base64 guide from DOCE..GNRE with Situacao 9; any other path reads
            ' DOCE..PDF.
            If Not (IO.File.Exists(A(I))) Then
                Conn.ConnectionString = byConexao
                Cmdr.Caminho = byCaminho
                Cmdr.Servidor = Conn.Server
                Cmdr.Usuario = Conn.uid
                Cmdr.Senha = Conn.pwd
                ' The connection is configured and opened again for each missing file.
                If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                    MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End If

                If InStr(1, A(I), "GNRE") = 0 Then
                    ' Val turns the control text into a number and yields 0 for non-numeric text.
                    ' B must have at least as many entries as A whenever a file is missing.
                    R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim ByteStream() As Byte, PastaArquivo As String = ""
                            P = 1
                            ' Finds the folder part of the path. For "C:\a\b.pdf", P goes 1, 4, 6
                            ' and stops, and Mid(..., 1, 5) gives "C:\a\".
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                Else
                    R.Open("SELECT GuiaBase64 FROM DOCE..GNRE WHERE Situacao = 9 And ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim PastaArquivo As String = ""
                            Dim ByteStream() As Byte
                            P = 1
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            ' GNRE guides are stored as base64 text, not as raw string bytes like
                            ' DOCE..PDF.
                            ByteStream = Convert.FromBase64String(R.Fields("GuiaBase64"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na tabela GNRE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                End If
            Else
                Try
                    ' Existing files get a copy in the viewing folder; files just recreated from
                    ' the database are not copied there.
                    IO.File.Copy(A(I), Pasta & Part(UBound(Part)), True)
                Catch ex As Exception
                    MsgBox("Não foi possível copiar o arquivo [" & A(I) & "] para [" & Pasta & Part(UBound(Part)) & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End Try
            End If

            A(I) = Pasta & Part(UBound(Part))
        Next

        ' The merge reads the paths exactly as passed in byCaminhoNomeArquivos, with commas turned
        ' into line breaks; the rewritten A entries are not used.
        If CreateMergedPDF(NovoArquivo, Replace(byCaminhoNomeArquivos, ",", vbNewLine)) Then
            Dim frmPDF As New frmPDF
            Try
                If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
                    Shell("rundll32.exe url.dll,FileProtocolHandler " & NovoArquivo, 3)
                Else
                    frmPDF.Text = byTitulo
                    frmPDF.PdfViewer1.Document = PdfiumViewer.PdfDocument.Load(NovoArquivo)
                    frmPDF.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.CutMargin
                    If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "ReduzirPaginaMuitoGrande", "0"), "**") = 1 Then frmPDF.PdfViewer1.DefaultPrintMode = PdfiumViewer.PdfPrintMode.ShrinkToMargin
                    If byMaximizado Then
                        frmPDF.WindowState = FormWindowState.Maximized
                    End If
                    If Not byModal Then
                        frmPDF.Show()
                    Else
                        ' Only the modal branch disposes the form here; a non-modal form stays
                        ' open after the function returns.
                        frmPDF.ShowDialog()
                        frmPDF.Dispose()
                    End If
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
                Try
                    frmPDF.Dispose()
                Catch ex2 As Exception

                End Try
                Exit Function
            End Try
            DOCEPDFMergedShow = True
        End If

    End Function

    ''' <summary>
    ''' Prints one stored PDF after the same copy-or-extract step as DOCEPDFShow. byCopies values of
    ''' 0 or below become 1. byImpressora is ByRef, so the printer the user picks in the dialog is
    ''' handed back to the caller.
    ''' </summary>
    Public Function DOCEPDFPrint(ByRef byCaminhoNomeArquivo As String, byControle As Double, byConexao As String, byCaminho As String, Optional ByRef byImpressora As String = "", Optional byCopies As Integer = 1, Optional byImprimirDireto As Boolean = False) As Boolean Implements NFEImp.DOCEPDFPrint
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        Dim E As String = "", Pasta As String = Cmdr.Path, NovoArquivo As String
        Dim Part As String() = Split(byCaminhoNomeArquivo, "\")
        DOCEPDFPrint = False

        If byCopies <= 0 Then byCopies = 1

        If Right(Pasta, 1) <> "\" Then Pasta = Pasta & "\"
        Pasta = Pasta & "Visualizacao\"
        If Not (IO.Directory.Exists(Pasta)) Then
            IO.Directory.CreateDirectory(Pasta)
        End If
        NovoArquivo = Pasta & Part(UBound(Part))
        If IO.File.Exists(NovoArquivo) Then
            Try
                IO.File.Delete(NovoArquivo)
            Catch ex As Exception
                MsgBox("Não foi possível apagar o arquivo [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        If Not (IO.File.Exists(byCaminhoNomeArquivo)) Then
            Conn.ConnectionString = byConexao
            Cmdr.Caminho = byCaminho
            Cmdr.Servidor = Conn.Server
            Cmdr.Usuario = Conn.uid
            Cmdr.Senha = Conn.pwd
            If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If

            R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & byControle, Conn, )
            If Not (R.EOF) Then
                Try
                    Dim ByteStream() As Byte
                    ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                    IO.File.WriteAllBytes(byCaminhoNomeArquivo, ByteStream)
                    IO.File.WriteAllBytes(NovoArquivo, ByteStream)
                Catch ex As Exception
                    MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & byCaminhoNomeArquivo, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End Try
            Else
                MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & byControle, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If
        Else
            Try
                IO.File.Copy(byCaminhoNomeArquivo, NovoArquivo, True)
            Catch ex As Exception
                MsgBox("Não foi possível copiar o arquivo [" & byCaminhoNomeArquivo & "] para [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        ' With the default-application setting, printing goes through the shell: PrintTo with the
        ' printer name as the argument and a hidden window, or Print to the default printer with a
        ' normal window. Copies and direct-print options are ignored on this path.
        If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
            Try
                If byImpressora <> "" Then
                    ShellExecute(0, "PrintTo", NovoArquivo, byImpressora, "", 0)
                Else
                    ShellExecute(0, "Print", NovoArquivo, "", "", 1)
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
                Exit Function
            End Try
        Else
            Dim PDF As PdfiumViewer.PdfDocument
            PDF = PdfiumViewer.PdfDocument.Load(NovoArquivo)
            Try

                ' Untyped declaration, so printdoc is an Object and its members are late-bound.
                Dim printdoc
                printdoc = PDF.CreatePrintDocument(PdfiumViewer.PdfPrintMode.CutMargin)
                If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "ReduzirPaginaMuitoGrande", "0"), "**") = 1 Then printdoc = PDF.CreatePrintDocument(PdfiumViewer.PdfPrintMode.ShrinkToMargin)
                printdoc.DocumentName = "Documento Eletrônico Orbisoft"
                ' Direct printing uses the given printer, or keeps the system default when none is
                ' given, and byCopies. Otherwise the dialog is pre-filled with them and the user's
                ' choice wins.
                If byImprimirDireto Then
                    If byImpressora <> "" Then
                        printdoc.PrinterSettings.PrinterName = byImpressora
                    End If
                    printdoc.PrinterSettings.Copies = byCopies
                Else
                    Dim printDialog As New System.Windows.Forms.PrintDialog
                    printDialog.PrinterSettings.PrinterName = byImpressora
                    printDialog.PrinterSettings.Copies = byCopies
                    printDialog.AllowSomePages = True
                    ' Cancelling the dialog disposes the document and returns False without
                    ' printing.
                    If printDialog.ShowDialog = DialogResult.OK Then
                        byImpressora = printDialog.PrinterSettings.PrinterName
                        printdoc.PrinterSettings.PrinterName = byImpressora
                        printdoc.PrinterSettings.Copies = printDialog.PrinterSettings.Copies
                    Else
                        PDF.Dispose()
                        Exit Function
                    End If
                End If

                printdoc.Print()

                PDF.Dispose()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
                PDF.Dispose()
                Exit Function
            End Try
        End If

        byCaminhoNomeArquivo = NovoArquivo
        DOCEPDFPrint = True
    End Function

    ''' <summary>
    ''' Merged counterpart of DOCEPDFPrint. It prepares and merges files like DOCEPDFMergedShow and
    ''' then prints the merged PDF. A failed merge returns False before any printing.
    ''' </summary>
    Public Function DOCEPDFMergedPrint(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, Optional ByRef byImpressora As String = "", Optional byCopies As Integer = 1, Optional byImprimirDireto As Boolean = False) As Boolean Implements NFEImp.DOCEPDFMergedPrint
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        Dim E As String = "", Pasta As String = Cmdr.Path, NovoArquivo As String
        Dim Part As String(), I As Long, P As Integer
        Dim A As String() = Split(byCaminhoNomeArquivos, ",")
        Dim B As String() = Split(byControles, ",")
        DOCEPDFMergedPrint = False

        If byCopies <= 0 Then byCopies = 1

        If Right(Pasta, 1) <> "\" Then Pasta = Pasta & "\"
        Pasta = Pasta & "Visualizacao\"
        If Not (IO.Directory.Exists(Pasta)) Then
            IO.Directory.CreateDirectory(Pasta)
        End If
        NovoArquivo = Pasta & "Visualizacao" & Environment.UserName & ".pdf"
        If IO.File.Exists(NovoArquivo) Then
            Try
                IO.File.Delete(NovoArquivo)
            Catch ex As Exception
                MsgBox("Não foi possível apagar o arquivo [" & NovoArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        For I = 0 To UBound(A)
            Part = Split(A(I), "\")

            If Not (IO.File.Exists(A(I))) Then
                Conn.ConnectionString = byConexao
                Cmdr.Caminho = byCaminho
                Cmdr.Servidor = Conn.Server
                Cmdr.Usuario = Conn.uid
                Cmdr.Senha = Conn.pwd
                If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                    MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End If

                If InStr(1, A(I), "GNRE") = 0 Then
                    R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim ByteStream() As Byte, PastaArquivo As String = ""
                            P = 1
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                Else
                    R.Open("SELECT GuiaBase64 FROM DOCE..GNRE WHERE Situacao = 9 And ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim PastaArquivo As String = ""
                            P = 1
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            Dim ByteStream() As Byte
                            ByteStream = Convert.FromBase64String(R.Fields("GuiaBase64"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na tabela GNRE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                End If
            Else
                Try
                    IO.File.Copy(A(I), Pasta & Part(UBound(Part)), True)
                Catch ex As Exception
                    MsgBox("Não foi possível copiar o arquivo [" & A(I) & "] para [" & Pasta & Part(UBound(Part)) & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End Try
            End If

            A(I) = Pasta & Part(UBound(Part))
        Next

        If Not (CreateMergedPDF(NovoArquivo, Replace(byCaminhoNomeArquivos, ",", vbNewLine))) Then Exit Function

        ' With the default-application setting, the merged file is sent to
        ' RawPrinterHelper.SendFileToPrinter. When no printer is given, the system default
        ' printer's name is looked up and also returned through byImpressora.
        If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
            Try
                If byImpressora = "" Then
                    Dim settings As System.Drawing.Printing.PrinterSettings
                    settings = New System.Drawing.Printing.PrinterSettings()
                    byImpressora = settings.PrinterName
                End If

                RawPrinterHelper.SendFileToPrinter(byImpressora, NovoArquivo)

            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
                Exit Function
            End Try
        Else
            Dim PDF As PdfiumViewer.PdfDocument
            PDF = PdfiumViewer.PdfDocument.Load(NovoArquivo)

            Try

                Dim printdoc
                printdoc = PDF.CreatePrintDocument(PdfiumViewer.PdfPrintMode.CutMargin)
                If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "ReduzirPaginaMuitoGrande", "0"), "**") = 1 Then printdoc = PDF.CreatePrintDocument(PdfiumViewer.PdfPrintMode.ShrinkToMargin)
                printdoc.DocumentName = "Documento Eletrônico Orbisoft"
                If byImprimirDireto Then
                    If byImpressora <> "" Then printdoc.PrinterSettings.PrinterName = byImpressora
                    printdoc.PrinterSettings.Copies = byCopies
                Else
                    Dim printDialog As New PrintDialog
                    printDialog.PrinterSettings.PrinterName = byImpressora
                    printDialog.PrinterSettings.Copies = byCopies
                    printDialog.AllowSomePages = True
                    If printDialog.ShowDialog = DialogResult.OK Then
                        byImpressora = printDialog.PrinterSettings.PrinterName
                        printdoc.PrinterSettings.PrinterName = byImpressora
                        printdoc.PrinterSettings.Copies = printDialog.PrinterSettings.Copies
                    Else
                        PDF.Dispose()
                        Exit Function
                    End If
                End If

                printdoc.Print()
                PDF.Dispose()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Erro")
                PDF.Dispose()
                Exit Function
            End Try
        End If

        DOCEPDFMergedPrint = True
    End Function

    ''' <summary>
    ''' Recreates any missing listed PDFs from the database as DOCEPDFMergedShow does, then merges
    ''' the list straight into byDestinoCaminhoNomeArquivo. No viewing-folder copy is made.
    ''' </summary>
    Public Function DOCEPDFMergedSave(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, ByRef byDestinoCaminhoNomeArquivo As String) As Boolean Implements NFEImp.DOCEPDFMergedSave
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        Dim E As String = "", Pasta As String = Cmdr.Path
        Dim Part As String(), I As Long, P As Integer
        Dim A As String() = Split(byCaminhoNomeArquivos, ",")
        Dim B As String() = Split(byControles, ",")
        DOCEPDFMergedSave = False

        ' The destination is removed first, so a file that cannot be deleted is reported before
        ' any work is done.
        If IO.File.Exists(byDestinoCaminhoNomeArquivo) Then
            Try

                IO.File.Delete(byDestinoCaminhoNomeArquivo)
            Catch ex As Exception
                MsgBox("Não foi possível apagar o arquivo [" & byDestinoCaminhoNomeArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        For I = 0 To UBound(A)
            Part = Split(A(I), "\")

            If Not (IO.File.Exists(A(I))) Then
                Conn.ConnectionString = byConexao
                Cmdr.Caminho = byCaminho
                Cmdr.Servidor = Conn.Server
                Cmdr.Usuario = Conn.uid
                Cmdr.Senha = Conn.pwd
                If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                    MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End If

                If InStr(1, A(I), "GNRE") = 0 Then
                    R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim ByteStream() As Byte, PastaArquivo As String = ""
                            P = 1
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                Else
                    R.Open("SELECT GuiaBase64 FROM DOCE..GNRE WHERE Situacao = 9 And ControleOrigem = " & Val(B(I)), Conn, )
                    If Not (R.EOF) Then
                        Try
                            Dim PastaArquivo As String = ""
                            P = 1
                            Do While InStr(P, A(I), "\") > 0
                                P = InStr(P, A(I), "\") + 1
                            Loop
                            PastaArquivo = Mid(A(I), 1, P - 1)
                            If Not (IO.Directory.Exists(PastaArquivo)) Then
                                IO.Directory.CreateDirectory(PastaArquivo)
                            End If
                            Dim ByteStream() As Byte
                            ByteStream = Convert.FromBase64String(R.Fields("GuiaBase64"))
                            IO.File.WriteAllBytes(A(I), ByteStream)
                        Catch ex As Exception
                            MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & A(I), MsgBoxStyle.Critical, "Mensagem")
                            Exit Function
                        End Try
                    Else
                        MsgBox("Arquivo não econtrado na tabela GNRE!" & vbNewLine & "ControleOrigem=" & B(I), MsgBoxStyle.Critical, "Mensagem")
                        Exit Function
                    End If
                End If
            End If
        Next

        ' Returns True only when the merge succeeds; CreateMergedPDF already shows its own message
        ' on failure.
        If Not (CreateMergedPDF(byDestinoCaminhoNomeArquivo, Replace(byCaminhoNomeArquivos, ",", vbNewLine))) Then Exit Function

        DOCEPDFMergedSave = True
    End Function

    ''' <summary>
    ''' Copies the PDF at byOrigemCaminhoNomeArquivo to the destination, replacing it. When the
    ''' source file is missing, the stored PDF for byControle is written to the source path and to
    ''' the destination.
    ''' </summary>
    Public Function DOCEPDFSave(byControle As Double, byOrigemCaminhoNomeArquivo As String, byDestinoCaminhoNomeArquivo As String, byConexao As String, byCaminho As String) As Boolean Implements NFEImp.DOCEPDFSave
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim Conn As New CentralCompumate.Net.Connection
        Dim R As New CentralCompumate.Net.Recordset
        Dim E As String = ""

        DOCEPDFSave = False

        ' Deleting the destination first makes a locked destination fail with a clear message
        ' before any database access.
        If IO.File.Exists(byDestinoCaminhoNomeArquivo) Then
            Try
                IO.File.Delete(byDestinoCaminhoNomeArquivo)
            Catch ex As Exception
                MsgBox("Não foi possivel apagar o arquivo [" & byDestinoCaminhoNomeArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        If Not (IO.File.Exists(byOrigemCaminhoNomeArquivo)) Then
            Conn.ConnectionString = byConexao
            Cmdr.Caminho = byCaminho
            Cmdr.Servidor = Conn.Server
            Cmdr.Usuario = Conn.uid
            Cmdr.Senha = Conn.pwd
            If Not (Cmdr.ConectarBase(Conn, Conn.Database, E)) Then
                MsgBox(E, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If

            R.Open("SELECT Arquivo FROM DOCE..PDF WHERE ControleOrigem = " & byControle, Conn, )
            If Not (R.EOF) Then
                Try
                    Dim ByteStream() As Byte
                    ByteStream = System.Text.Encoding.Default.GetBytes(R.Fields("Arquivo"))
                    IO.File.WriteAllBytes(byOrigemCaminhoNomeArquivo, ByteStream)
                    IO.File.WriteAllBytes(byDestinoCaminhoNomeArquivo, ByteStream)
                Catch ex As Exception
                    MsgBox("Não foi possível salvar o arquivo!" & vbNewLine & byOrigemCaminhoNomeArquivo & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                    Exit Function
                End Try
            Else
                MsgBox("Arquivo não econtrado na base DOCE!" & vbNewLine & "ControleOrigem=" & byControle, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End If
        Else
            Try
                IO.File.Copy(byOrigemCaminhoNomeArquivo, byDestinoCaminhoNomeArquivo, True)
            Catch ex As Exception
                MsgBox("Não foi possível copiar o arquivo [" & byOrigemCaminhoNomeArquivo & "] para [" & byDestinoCaminhoNomeArquivo & "]." & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Exit Function
            End Try
        End If

        DOCEPDFSave = True
    End Function

    ''' <summary>
    ''' Appends every page of each listed PDF, in list order, into byArquivoDestino. The destination
    ''' is created or truncated up front. Returns True on success; on any failure it shows which
    ''' source failed, releases the writer, reader and file, and returns False.
    ''' </summary>
    Public Function CreateMergedPDF(byArquivoDestino As String, byArquivosJuntarSeparadosVBCRLF As String) As Boolean Implements NFEImp.CreateMergedPDF
        Dim result As Boolean = False
        ' Paths are separated by vbNewLine (CR LF), which is why callers turn commas or join file
        ' names with vbNewLine.
        Dim Part As String() = Split(byArquivosJuntarSeparadosVBCRLF, vbNewLine)
        Dim newFile As New IO.FileStream(byArquivoDestino, IO.FileMode.Create)
        Dim mergedDocument As New iTextSharp.text.Document()
        Dim pdfCopyProvider As New iTextSharp.text.pdf.PdfCopy(mergedDocument, newFile)
        Dim PDFReader As iTextSharp.text.pdf.PdfReader
        Dim I As Long, ErroPDFReader As String = ""
        Try

            mergedDocument.Open()
            For I = 0 To UBound(Part)
                ' Holds the path being read so the error message names the file that failed.
                ErroPDFReader = Part(I)
                PDFReader = New iTextSharp.text.pdf.PdfReader(Part(I))
                pdfCopyProvider.AddDocument(PDFReader)
                PDFReader.Close()
            Next
            ErroPDFReader = ""
            ' The document must be closed before the file stream, so that the copy writer can
            ' finish writing the PDF.
            mergedDocument.Close()
            pdfCopyProvider.Close()
            newFile.Close()
            result = True
        Catch ex As Exception
            MsgBox("Erro ao abrir arquivo [" & ErroPDFReader & "]" & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
            Try
                mergedDocument.Close()
            Catch ex2 As Exception

            End Try
            Try
                pdfCopyProvider.Close()
            Catch ex2 As Exception

            End Try
            Try
                PDFReader.Close()
            Catch ex2 As Exception

            End Try
            ' The file stream is closed last, outside its own Try, so an error here propagates to
            ' the caller.
            newFile.Close()
            Exit Function
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds NFC-e coupon PDFs from the stored print contents of one or more notes. Each content
    ''' row goes to NFCePDF.MontarPDF with the branch logo and QR code link. Returns False when the
    ''' connection or the merge fails, otherwise True.
    ''' </summary>
    Public Function ImprimirVisualizarSalvarCupom(byControles As String, byConexao As String, byCaminho As String, Optional byVisualizar As Boolean = False, Optional ByRef byImpressora As String = "", Optional byConteudoTipo As String = "", Optional byCaminhoNomeArquivo As String = "") As Boolean Implements NFEImp.ImprimirVisualizarSalvarCupom
        Dim Rcrd As New CentralCompumate.Net.Recordset, RcrdCupom As New CentralCompumate.Net.Recordset, Conn As New CentralCompumate.Net.Connection
        Dim commander As New CentralCompumate.Net.Commander, SQL As String, Pasta As String = My.Application.Info.DirectoryPath, Arquivos As String, Arquivo As String, PDF As CentralNFe.Net.NFCePDF
        Arquivo = "" : Arquivos = "" : PDF = New CentralNFe.Net.NFCePDF()
        Conn.ConnectionString = byConexao
        commander.Caminho = byCaminho
        commander.Servidor = Conn.Server
        commander.Usuario = Conn.uid
        commander.Senha = Conn.pwd
        Dim CE As String = ""
        If Not (commander.ConectarBase(Conn, Conn.Database, CE)) Then
            MsgBox(CE)
            Return False
        End If

        ' The Visualizacao subfolder of the application folder is created only for viewing;
        ' otherwise per-coupon files go directly in the application folder.
        If byVisualizar Then
            If Right(Pasta, 1) <> "\" Then Pasta = Pasta & "\"
            Pasta = Pasta & "Visualizacao\"
            Try
                If Not (IO.Directory.Exists(Pasta)) Then
                    IO.Directory.CreateDirectory(Pasta)
                End If
            Catch ex As Exception
                MsgBox("Erro ao criar pasta " & Pasta & vbNewLine & ex.Message, MsgBoxStyle.Critical, "Mensagem")
                Conn.Close()
                Return False
            End Try

        End If

        ' Normalises the list into SQL literals. Example: "123, 456" first becomes "'123, 456'".
        ' It is split into "'123" and " 456'", trimmed and stripped of outer quotes, then each
        ' value has its quotes doubled and is re-wrapped, giving "'123','456'".
        If Left(Trim(byControles), 1) <> "'" Then byControles = "'" & byControles
        If Right(Trim(byControles), 1) <> "'" Then byControles = byControles & "'"
        Dim Controles As String() = Split(byControles, ",")
        For K As Integer = 0 To UBound(Controles)
            Controles(K) = Trim(Controles(K))
            If Left(Controles(K), 1) = "'" Then Controles(K) = Mid(Controles(K), 2)
            If Right(Controles(K), 1) = "'" Then Controles(K) = Left(Controles(K), Len(Controles(K)) - 1)
            Controles(K) = "'" & Replace(Controles(K), "'", "''") & "'"
        Next
        byControles = Join(Controles, ",")

        SQL = "SELECT MovimentoNFE.Controle, MovimentoNFE.Versao, MovimentoNFE.QRCodeLink, Filial.LogoBase64, MovimentoNFE.FilialNFE, MovimentoNFE.SerieNFE, MovimentoNFE.NotaNFE"
        SQL = SQL & " FROM CUPOMSMART..MovimentoNFE AS MovimentoNFE"
        SQL = SQL & " INNER JOIN CRP0001..FILIAL AS Filial ON MovimentoNFE.FilialNFE = Filial.Codigo"
        SQL = SQL & " WHERE MovimentoNFE.Controle IN (" & byControles & ")"
        ' Notes are processed in branch, series and number order, so merged pages follow that
        ' order.
        SQL = SQL & " ORDER BY MovimentoNFE.FilialNFE, MovimentoNFE.SerieNFE, MovimentoNFE.NotaNFE"
        Rcrd.Open(SQL, Conn, )

        Do While Not Rcrd.EOF

            SQL = "SELECT Conteudo, Sequencia"
            SQL = SQL & " FROM DOCESMART..Impressao"
            SQL = SQL & " WHERE ControleNota = '" & Replace(Rcrd.Fields("Controle").ToString, "'", "''") & "'"
            ' An empty byConteudoTipo includes every content type stored for the note.
            If byConteudoTipo <> "" Then SQL = SQL & " AND ConteudoTipo = '" & Replace(byConteudoTipo, "'", "''") & "'"
            SQL = SQL & " ORDER BY Sequencia"
            RcrdCupom.Open(SQL, Conn, )

            Do While Not RcrdCupom.EOF
                ' Without a target file name, MontarPDF gets "" and handles each coupon itself.
                ' Arquivos then stays empty, and the merge below is skipped.
                If byCaminhoNomeArquivo = "" Then
                    Arquivo = ""
                Else
                    ' Per-coupon file name. For example, user ana, branch 1, series 2, note 300,
                    ' sequence 1 gives Visualizacao<folder>Visualizacaoana_1_2_300_1.pdf.
                    Arquivo = Pasta & "Visualizacao" & Environment.UserName & "_" & Rcrd.Fields("FilialNFE") & "_" & Rcrd.Fields("SerieNFE") & "_" & Rcrd.Fields("NotaNFE") & "_" & RcrdCupom.Fields("Sequencia") & ".pdf"
                End If
                ' A new NFCePDF is created and disposed for each content row.
                PDF = New CentralNFe.Net.NFCePDF()
                PDF.MontarPDF(RcrdCupom.Fields("Conteudo"), byVisualizar, byImpressora, Rcrd.Fields("LogoBase64"), commander.ValNull(Rcrd.Fields("QRCodeLink"), ""), Arquivo, True, False)
                PDF.Dispose()
                If Arquivos <> "" Then Arquivos = Arquivos & vbNewLine
                Arquivos = Arquivos & Arquivo

                RcrdCupom.MoveNext()
            Loop

            Rcrd.MoveNext()
        Loop

        ' Merging happens only when viewing was requested and coupon files were written. When a
        ' target file name is given, byVisualizar is cleared, so the merged file is saved and not
        ' shown.
        If Arquivos <> "" And byVisualizar Then
            If byCaminhoNomeArquivo = "" Then
                byCaminhoNomeArquivo = Pasta & "Visualizacao" & Environment.UserName & ".pdf"
            Else
                byVisualizar = False
            End If
            If Not (CreateMergedPDF(byCaminhoNomeArquivo, Arquivos)) Then
                Conn.Close()
                Return False
            End If

            If byVisualizar Then
                PDF.VisualizarPDF(byCaminhoNomeArquivo, True, True, "Visualização", byImpressora)
            End If
        End If

        Conn.Close()
        Return True
    End Function

    ''' <summary>
    ''' CT-e counterpart of EspelhoNFeXMLTerceiros. It renders the third-party XML to
    ''' Path\EspelhoCTeTerceiros.pdf with the CT-e PDF class and then opens it with the default
    ''' application or the merged viewer. It offers no save-to-path option.
    ''' </summary>
    Public Function EspelhoCTeXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal byFilial As Integer = 1) As Boolean Implements NFEImp.EspelhoCTeXMLTerceiros
        byXML = ZIPDescompactaBase64RetornandoXML(byXML)

        Dim Conn As New CentralCompumate.Net.Connection
        Dim Cmdr As New CentralCompumate.Net.Commander
        Dim C As String, Pdf As CentralCTe.Net.PDFCTe
        EspelhoCTeXMLTerceiros = False
        Conn.ConnectionString = byConexao
        Cmdr.Caminho = byCaminho
        Cmdr.Servidor = Conn.Server
        Cmdr.Usuario = Conn.uid
        Cmdr.Senha = Conn.pwd
        Dim CE As String = ""
        If Not (Cmdr.ConectarBase(Conn, Conn.Database, CE)) Then
            MsgBox(CE)
            Exit Function
        End If

        Dim CodigoEmpresa As Integer
        Pdf = New CentralCTe.Net.PDFCTe(Cmdr, Conn)
        Dim R As New CentralCompumate.Net.Recordset
        R.Open("SELECT Codigo FROM Empresa", Conn, )
        If Not (R.EOF) Then
            CodigoEmpresa = R("Codigo")
        End If
        ' As in the NF-e version, the Empresa lookup is replaced by byFilial, whose default is 1.
        CodigoEmpresa = byFilial
        Try
            If Not (IO.Directory.Exists(Cmdr.Path & "\")) Then
                IO.Directory.CreateDirectory(Cmdr.Path & "\")
            End If
        Catch ex As Exception

        End Try
        C = Cmdr.Path & "\EspelhoCTeTerceiros.pdf"

        Try
            Pdf.Processar(C, Cmdr.Caminho & "\cte", byXML, "", "", CodigoEmpresa, False, -1)
        Catch ex As Exception
            MsgBox("Não foi possível gerar arquivo: " & C & " - erro: " & ex.Message)
            Conn.Close()
            Exit Function
        End Try

        If Cmdr.ValNull(GetSetting("Compumate", "DOCE", "AbrirComAplicativoPDFPadrao", "0"), "**") = 1 Then
            Try
                Process.Start(C)
            Catch ex As Exception
                Exit Function
            End Try
        Else
            ' C exists here, so DOCEPDFMergedShow copies it into the viewing folder without
            ' touching the database.
            DOCEPDFMergedShow(C, "", byConexao, C, True, True, "Visualização CT-e")
        End If

        Conn.Close()
        EspelhoCTeXMLTerceiros = True
    End Function

    ''' <summary>
    ''' Returns XML text from either plain XML or base64-encoded gzip data. Input that is neither
    ''' makes Convert.FromBase64String or the GZip read throw to the caller.
    ''' </summary>
    Public Function ZIPDescompactaBase64RetornandoXML(byZipBase64 As String) As String Implements NFEImp.ZIPDescompactaBase64RetornandoXML
        ' Line breaks are removed so base64 split across lines still decodes, and a trimmed XML
        ' string can be recognised by its first and last characters.
        byZipBase64 = Trim(byZipBase64)
        byZipBase64 = Replace(byZipBase64, vbNewLine, "")
        byZipBase64 = Replace(byZipBase64, vbCr, "")
        byZipBase64 = Replace(byZipBase64, vbLf, "")
        ' Replace gives Nothing for blank text, which is returned as "" (a blank protocol).
        If byZipBase64 = "" Then Return ""

        ' Text starting with "<" and ending with ">" is taken as XML as it stands, so callers may
        ' pass uncompressed documents.
        If Left(byZipBase64, 1) = "<" And Right(byZipBase64, 1) = ">" Then
            Return byZipBase64
        Else
            Using Memoria As New IO.MemoryStream(Convert.FromBase64String(byZipBase64))
                Using Descompactador As New IO.Compression.GZipStream(Memoria, IO.Compression.CompressionMode.Decompress)
                    ' The buffer has 5,120,001 bytes and the Read calls fill at most 5,120,000;
                    ' each call may return fewer bytes than asked, so reading goes on until the
                    ' stream ends. The unused zero bytes left at the end are cut by
                    ' TrimEnd(vbNullChar).
                    Dim Dados(5120000) As Byte, Lidos As Integer = 0, N As Integer
                    Do
                        N = Descompactador.Read(Dados, Lidos, 5120000 - Lidos)
                        Lidos = Lidos + N
                    Loop While N > 0 And Lidos < 5120000
                    Return System.Text.Encoding.UTF8.GetString(Dados).TrimEnd(vbNullChar)
                End Using
            End Using
        End If

    End Function

    ''' <summary>
    ''' Inverse of ZIPDescompactaBase64RetornandoXML: UTF-8 bytes, gzip, then base64. The inner
    ''' Using ends before ToArray so the gzip stream writes all its data and trailer first;
    ''' leaveOpen True keeps Memoria usable for that read.
    ''' </summary>
    Public Function ZIPCompactaXMLRetornandoBase64(ByVal byXml As String) As String
        Dim Dados As Byte()
        Dados = System.Text.Encoding.UTF8.GetBytes(byXml)


        Using Memoria As New IO.MemoryStream
            Using Compactador As New IO.Compression.GZipStream(Memoria, IO.Compression.CompressionMode.Compress, True)

                Compactador.Write(Dados, 0, Dados.Length)
            End Using
            ZIPCompactaXMLRetornandoBase64 = Convert.ToBase64String(Memoria.ToArray)
        End Using
    End Function

    ''' <summary>
    ''' Saves the national NFS-e distribution XML, and the cancellation XML named byCaminho &amp;
    ''' Chave &amp; "-Canc.XML", for one control through the NFSeNacional class. It returns silently
    ''' after a message when the connection fails.
    ''' </summary>
    Public Sub SalvarXMLDistribuicaoNFSeNac(byControle As Long, byArquivo As String, byConexao As String, byCaminho As String, Optional bySomentePDF As Boolean = False)
        Dim Conn As New CentralCompumate.Net.Connection, commander As New CentralCompumate.Net.Commander, Rcrd As New CentralCompumate.Net.Recordset, SQL As String, Erro As String
        Conn.ConnectionString = byConexao
        commander.Caminho = byCaminho
        commander.Servidor = Conn.Server
        commander.Usuario = Conn.uid
        commander.Senha = Conn.pwd
        Erro = ""
        If Not (commander.ConectarBase(Conn, Conn.Database, Erro)) Then
            MsgBox(Erro)
            Exit Sub
        End If

        Dim myNFeNacional As New CentralNFe.Net.NFSeNacional(Conn, commander)

        ' TOP 10 with ORDER BY DANFE, DataAlt; the recordset stays on its first row, so the fields
        ' read below come from the first row in that order.
        SQL = "SELECT TOP 10 MovimentoNFE.Controle, MovimentoNFE.DataNFE, MovimentoNFE.NotaNFe, MovimentoNFE.Versao, MovimentoNFE.Status, MovimentoNFE.StatusCancelar, MovimentoNFE.Ambiente,"
        SQL = SQL & " NFE.xmlDistribuicao As XML, NFE.retCancNFe, MovimentoNFE.NFSeCodigoVerificacao, MovimentoNFE.Protocolo, MovimentoNFE.Recibo, MovimentoNFE.Chave, MovimentoNFE.DANFE"
        SQL = SQL & " FROM MovimentoNFE"
        SQL = SQL & " LEFT JOIN NFE..NFE AS NFE ON MovimentoNFE.Controle = NFE.Controle"
        SQL = SQL & " WHERE MovimentoNFE.Controle = " & byControle
        SQL = SQL & " ORDER BY MovimentoNFE.DANFE, MovimentoNFE.DataAlt"
        Rcrd.Open(SQL, Conn, )
        ' The whole recordset is passed as well, so SalvarXMLDistribuicao decides itself which
        ' rows to use.
        myNFeNacional.SalvarXMLDistribuicao(Rcrd, byCaminho, False)
        ' The cancellation request is passed as "" and only the stored retCancNFe response is
        ' supplied.
        myNFeNacional.SalvarXMLDistribuicaoCancelamento("", Rcrd.Fields("retCancNFe"), Rcrd.Fields("Chave"), byCaminho & Rcrd.Fields("Chave") & "-Canc.XML", Rcrd.Fields("Versao"))
        Conn.Close()

    End Sub

End Class
