''' <summary>
''' Tests the preview routine for movements and the previews of third-party NF-e, NFS-e and CT-e
''' XML. The constructor inserts branch 91 with its city, plus two movements: 92001 without a number
''' and 92002 with number 5. Dispose deletes these rows along with any MovimentoNFE or nfe.NFe rows
''' left for those controls. Conteudo is shared with CupomTestes to read PDF text back.
''' </summary>
Public Class EspelhoTestes
    Implements IDisposable

    Private Const NotaXML As String = "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe versao=""4.00""><ide><nNF>77</nNF></ide></infNFe></NFe>"
    Private NFE As New ClasseNFEImp
    Private Pasta As String = NovaPasta()

    Public Sub New()
        SQL("INSERT INTO crp0001.Filial (Codigo, VersaoNFe, RazaoSocial, Documento, UF, CodigoCidade) VALUES (91, '4.00', 'Loja Teste', '12345678000199', 'SP', 91)")
        SQL("INSERT INTO crp0001.Cidade (Codigo, CodigoMunicipioFol, Nome) VALUES (91, 3550308, 'São Paulo')")
        SQL("INSERT INTO crp0001.Movimento (Controle, Nota, Filial, Data, Serie) VALUES (92001, 0, 91, NOW(), '1'), (92002, 5, 91, NOW(), '1')")
        SQL("INSERT INTO crp0001.MovimentoAux (Controle) VALUES (92001)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQL("DELETE FROM crp0001.Filial WHERE Codigo = 91")
        SQL("DELETE FROM crp0001.Cidade WHERE Codigo = 91")
        SQL("DELETE FROM crp0001.Movimento WHERE Controle IN (92001, 92002)")
        SQL("DELETE FROM crp0001.MovimentoAux WHERE Controle = 92001")
        SQL("DELETE FROM crp0001.MovimentoNFE WHERE Controle IN (92001, 92002)")
        SQL("DELETE FROM nfe.NFe WHERE Controle IN (92001, 92002)")
    End Sub

    Friend Shared Function Conteudo(Arquivo As String) As String
        Dim Leitor As New iTextSharp.text.pdf.PdfReader(Arquivo)
        ' Each page's raw content bytes are decoded as ASCII, and the pages are joined with "|".
        ' Callers split on that character and search for text as PDF string literals such as
        ' "(nNF: 77)".
        Conteudo = String.Join("|", Enumerable.Range(1, Leitor.NumberOfPages).Select(Function(P) Text.Encoding.ASCII.GetString(Leitor.GetPageContent(P))))
        Leitor.Close()
    End Function

    <Fact>
    Public Sub EspelhoDoMovimentoSemNota()
        Assert.True(NFE.Espelho("92001", Conexao, Pasta))
        Dim F As Form = Janela("ESPELHO")
        Assert.Equal(1, PDFTestes.Paginas(F))
        F.Close()
        ' The preview must not leave an NFE record or an nfe.NFe row behind for the movement.
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM crp0001.MovimentoNFE WHERE Controle = 92001"))
        Assert.Equal(0, Conta("SELECT COUNT(*) FROM nfe.NFe WHERE Controle = 92001"))
        Assert.Equal(0, Conta("SELECT Serie FROM crp0001.Movimento WHERE Controle = 92001"))
    End Sub

    <Fact>
    Public Sub EspelhoRecusaMovimentoComNota()
        SQL("INSERT INTO crp0001.MovimentoNFE (Controle, Status) VALUES (92001, 1)")
        Dim Mensagens As Integer
        FechandoJanelas(Sub()
                            ' 92002 already has a number and 92001 now has an NFE record, so both
                            ' are refused, each with one message window.
                            Assert.False(NFE.Espelho("92002", Conexao, Pasta))
                            Assert.False(NFE.Espelho("92001", Conexao, Pasta))
                        End Sub, Sub(F) Mensagens = Mensagens + 1)
        Assert.Equal(2, Mensagens)
        ' A control value with extra SQL text is refused, and the single MovimentoNFE row is left
        ' as it was.
        Assert.False(NFE.Espelho("92001 OR 1=1", Conexao, Pasta))
        Assert.Equal(1, Conta("SELECT COUNT(*) FROM crp0001.MovimentoNFE WHERE Controle = 92001"))
    End Sub

    <Fact>
    Public Sub EspelhoNFeDeTerceirosSalvoEMostrado()
        ' The XML may be passed compressed as Base64 or, as below, in plain text; when a file path
        ' is given, the PDF is saved there.
        Assert.True(NFE.EspelhoNFeXMLTerceiros(NFE.ZIPCompactaXMLRetornandoBase64(NotaXML), Conexao, Pasta, 1, Pasta & "nfe.pdf"))
        Assert.Contains("(nNF: 77)", Conteudo(Pasta & "nfe.pdf"))
        Dim Titulo As String = ""
        FechandoJanelas(Sub() Assert.True(NFE.EspelhoNFeXMLTerceiros(NotaXML, Conexao, Pasta)), Sub(F) Titulo = F.Text)
        Assert.Equal("Visualização NF-e", Titulo)
    End Sub

    <Fact>
    Public Sub EspelhoNFSeNacionalDeTerceirosSalvo()
        Assert.True(NFE.EspelhoNFSeNacXMLTerceiros("<NFSe><infNFSe><nNFSe>55</nNFSe></infNFSe></NFSe>", Conexao, Pasta, Pasta & "nfse.pdf"))
        Assert.Contains("(nNFSe: 55)", Conteudo(Pasta & "nfse.pdf"))
        Dim Mensagens As Integer
        ' Broken XML gives one message and writes no file at the target path.
        FechandoJanelas(Sub() Assert.False(NFE.EspelhoNFSeNacXMLTerceiros("<NFSe><infNFSe>", Conexao, Pasta, Pasta & "erro.pdf")), Sub(F) Mensagens = Mensagens + 1)
        Assert.Equal(1, Mensagens)
        Assert.False(File.Exists(Pasta & "erro.pdf"))
    End Sub

    <Fact>
    Public Sub EspelhoCTeDeTerceirosMostrado()
        Dim Titulo As String = "", Paginas As Integer
        FechandoJanelas(Sub() Assert.True(NFE.EspelhoCTeXMLTerceiros("<CTe><infCte><ide><nCT>8</nCT></ide></infCte></CTe>", Conexao, Pasta)),
                        Sub(F)
                            Titulo = F.Text
                            Paginas = PDFTestes.Paginas(F)
                        End Sub)
        Assert.Equal("Visualização CT-e", Titulo)
        Assert.Equal(1, Paginas)
        ' Besides showing it, the CT-e preview leaves its PDF in the Compumate temp folder under a
        ' fixed name.
        Assert.Contains("(nCT: 8)", Conteudo(Path.Combine(Path.GetTempPath(), "Compumate") & "\EspelhoCTeTerceiros.pdf"))
    End Sub
End Class
