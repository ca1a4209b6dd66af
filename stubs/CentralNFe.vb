' Stand-in for CentralNFe.Net and CentralCTe.Net, the maker's NF-e generator and its DANFE, DACTE,
' NFS-e and NFC-e renderers (not rebuilt): plain PDFs and XML computed from their input.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports CentralCompumate.Net

Namespace CentralNFe.Net

    Friend Module Documento
        ''' <summary>
        ''' Writes a PDF titled Titulo that lists the XML's elements that hold text, with their
        ''' text. XML that doesn't parse throws.
        ''' </summary>
        Friend Sub GravarPDF(Arquivo As String, Titulo As String, XML As String)
            Dim Doc As XDocument = XDocument.Parse(XML)
            Dim Linhas As New List(Of String)
            For Each E As XElement In Doc.Descendants()
                If Not (E.HasElements) Then Linhas.Add(E.Name.LocalName & ": " & E.Value)
            Next
            GravarLinhas(Arquivo, Titulo, Linhas)
        End Sub

        Friend Sub GravarLinhas(Arquivo As String, Titulo As String, Linhas As IEnumerable(Of String))
            Using Saida As New IO.FileStream(Arquivo, IO.FileMode.Create)
                Dim Pdf As New Document()
                PdfWriter.GetInstance(Pdf, Saida)
                Pdf.Open()
                Pdf.Add(New Paragraph(Titulo, FontFactory.GetFont(FontFactory.HELVETICA_BOLD, 14)))
                For Each L As String In Linhas
                    Pdf.Add(New Paragraph(L, FontFactory.GetFont(FontFactory.COURIER, 9)))
                Next
                Pdf.Close()
            End Using
        End Sub
    End Module

    Public Class NFE
        Private Conn As Connection

        Public Sub New(Cmdr As Commander, Conn As Connection)
            Me.Conn = Conn
        End Sub

        ''' <summary>
        ''' The real one loads the NF-e schemas of Versao for validation; nothing is validated here.
        ''' </summary>
        Public Sub CarregaXSDeSchema(Versao As String, Caminho As String)
        End Sub

        ''' <summary>
        ''' Builds a plain NF-e XML from the Filial row and the movimentonfe row, and stores it in
        ''' nfe..nfe for the movement's controle.
        ''' </summary>
        Public Sub GerarNFE4(RcrdFilial As Recordset, RcrdMovimentoNFE As Recordset, Opcao As Integer, Espelho As Boolean)
            Dim XML As XElement =
                <NFe xmlns="http://www.portalfiscal.inf.br/nfe">
                    <infNFe versao=<%= RcrdFilial.Fields("VersaoNFe") %>>
                        <ide>
                            <cUF><%= RcrdFilial.Fields("cUF") %></cUF>
                            <mod><%= RcrdMovimentoNFE.Fields("ModeloNFE") %></mod>
                            <nNF><%= RcrdMovimentoNFE.Fields("Numero") %></nNF>
                            <dhEmi><%= RcrdMovimentoNFE.Fields("DataNfe") %></dhEmi>
                            <tpAmb><%= RcrdMovimentoNFE.Fields("Ambiente") %></tpAmb>
                        </ide>
                        <emit>
                            <CNPJ><%= RcrdFilial.Fields("documento") %></CNPJ>
                            <xNome><%= RcrdFilial.Fields("razaosocial") %></xNome>
                            <xFant><%= RcrdFilial.Fields("nome") %></xFant>
                            <xMun><%= RcrdFilial.Fields("nomecidade") %></xMun>
                            <UF><%= RcrdFilial.Fields("uf") %></UF>
                            <IE><%= RcrdFilial.Fields("ie") %></IE>
                        </emit>
                    </infNFe>
                </NFe>
            Conn.Comando("INSERT INTO nfe.nfe (controle, xml) VALUES (@p0, @p1)", RcrdMovimentoNFE.Fields("controle"), XML.ToString()).ExecuteNonQuery()
        End Sub
    End Class

    Public Class PDFNFe
        Public Sub New(Cmdr As Commander, Conn As Connection)
        End Sub

        Public Sub Processar(ArquivoPDF As String, CaminhoSchema As String, XML As String, XMLProtocolo As String, Logotipo As String, Filial As Object, StatusCancelar As Object, Terceiros As Boolean)
            GravarPDF(ArquivoPDF, "NF-e", XML)
        End Sub
    End Class

    Public Class PDFNFSeNacional
        Private XML As String, ArquivoPDF As String

        Public Sub New(Cmdr As Commander, Conn As Connection, XML As String, ArquivoPDF As String, Opcao As Integer)
            Me.XML = XML
            Me.ArquivoPDF = ArquivoPDF
        End Sub

        ''' <summary>
        ''' Returns "" on success, or a text with "Erro" and the reason.
        ''' </summary>
        Public Function Processar() As String
            Try
                GravarPDF(ArquivoPDF, "NFS-e", XML)
                Return ""
            Catch ex As Exception
                Return "Erro: " & ex.Message
            End Try
        End Function
    End Class

    Public Class NFCePDF
        Implements IDisposable

        ''' <summary>
        ''' Writes Conteudo's lines and the QR code link into a PDF at Arquivo, or at a new temp
        ''' file whose name is passed back when Arquivo is blank. When Visualizar is False the PDF
        ''' is printed to Impressora.
        ''' </summary>
        Public Sub MontarPDF(Conteudo As String, Visualizar As Boolean, ByRef Impressora As String, LogoBase64 As Object, QRCodeLink As String, ByRef Arquivo As String, Opcao1 As Boolean, Opcao2 As Boolean)
            If Arquivo = "" Then Arquivo = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".pdf")
            Dim Linhas As New List(Of String)(Split(Replace(Conteudo, vbCrLf, vbLf), vbLf))
            If QRCodeLink <> "" Then Linhas.Add(QRCodeLink)
            GravarLinhas(Arquivo, "NFC-e", Linhas)
            If Not (Visualizar) Then
                Using Pdf As PdfiumViewer.PdfDocument = PdfiumViewer.PdfDocument.Load(Arquivo)
                    Dim Impressao As Drawing.Printing.PrintDocument = Pdf.CreatePrintDocument(PdfiumViewer.PdfPrintMode.ShrinkToMargin)
                    If Impressora <> "" Then Impressao.PrinterSettings.PrinterName = Impressora
                    Impressao.Print()
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Shows the PDF in a form with a PdfViewer.
        ''' </summary>
        Public Sub VisualizarPDF(Arquivo As String, Modal As Boolean, Maximizado As Boolean, Titulo As String, ByRef Impressora As String)
            Dim Janela As New Form, Visualizador As New PdfiumViewer.PdfViewer
            Janela.Text = Titulo
            Visualizador.Dock = DockStyle.Fill
            Visualizador.Document = PdfiumViewer.PdfDocument.Load(Arquivo)
            Janela.Controls.Add(Visualizador)
            If Maximizado Then Janela.WindowState = FormWindowState.Maximized
            If Modal Then
                Janela.ShowDialog()
            Else
                Janela.Show()
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class NFSeNacional
        Public Sub New(Conn As Connection, Cmdr As Commander)
        End Sub

        ''' <summary>
        ''' Writes the XML field of the current row to Caminho &amp; Chave &amp; ".XML".
        ''' </summary>
        Public Sub SalvarXMLDistribuicao(Rcrd As Recordset, Caminho As String, SomentePDF As Boolean)
            IO.File.WriteAllText(Caminho & Rcrd.Fields("Chave") & ".XML", Rcrd.Fields("XML"), New System.Text.UTF8Encoding(False))
        End Sub

        ''' <summary>
        ''' Writes the returned cancellation XML to Arquivo when there is one.
        ''' </summary>
        Public Sub SalvarXMLDistribuicaoCancelamento(XMLCancelamento As String, XMLRetorno As Object, Chave As Object, Arquivo As String, Versao As Object)
            If IsDBNull(XMLRetorno) OrElse Trim(XMLRetorno) = "" Then Exit Sub
            IO.File.WriteAllText(Arquivo, XMLRetorno, New System.Text.UTF8Encoding(False))
        End Sub
    End Class

End Namespace

Namespace CentralCTe.Net

    Public Class PDFCTe
        Public Sub New(Cmdr As Commander, Conn As Connection)
        End Sub

        Public Sub Processar(ArquivoPDF As String, CaminhoSchema As String, XML As String, XMLProtocolo As String, Logotipo As String, Empresa As Object, Terceiros As Boolean, Opcao As Integer)
            CentralNFe.Net.GravarPDF(ArquivoPDF, "CT-e", XML)
        End Sub
    End Class

End Namespace
