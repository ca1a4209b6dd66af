''' <summary>
''' Checks how stored coupon contents are saved to one PDF, printed and shown. The constructor
''' inserts two branches, four NFE movements and their Impressao rows. Dispose deletes them again by
''' the same codes and the '930%' prefix, so each test starts from the same data. Saved pages are
''' read back through EspelhoTestes.Conteudo and matched by their PDF string literals.
''' </summary>
Public Class CupomTestes
    Implements IDisposable

    Private NFE As New ClasseNFEImp
    Private Pasta As String = NovaPasta()

    Public Sub New()
        SQL("INSERT INTO crp0001.Filial (Codigo, LogoBase64) VALUES (93, NULL), (94, NULL)")
        SQL("INSERT INTO CUPOMSMART.MovimentoNFE (Controle, Versao, QRCodeLink, FilialNFe, SerieNFe, NotaNFe) VALUES " &
            "('93001', 4, 'http://qr/1', 94, 1, 1), ('93002', 4, NULL, 93, 2, 1), ('93003', 4, NULL, 93, 1, 5), ('93004', 4, NULL, 93, 1, 7)")
        SQL("INSERT INTO DOCESMART.Impressao (ControleNota, Conteudo, Sequencia, ConteudoTipo) VALUES " &
            "('93001', 'CUPOM 1', 1, 'NFCe'), ('93002', 'CUPOM 2', 1, 'NFCe'), ('93003', 'CUPOM 3', 1, 'NFCe'), ('93003', 'VIA 3', 2, 'TEF')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQL("DELETE FROM crp0001.Filial WHERE Codigo IN (93, 94)")
        SQL("DELETE FROM CUPOMSMART.MovimentoNFE WHERE Controle LIKE '930%'")
        SQL("DELETE FROM DOCESMART.Impressao WHERE ControleNota LIKE '930%'")
    End Sub

    <Fact>
    Public Sub SalvaCuponsEmOrdemDeFilialSerieENota()
        ' The control list mixes spaces and quotes. Pages are expected in order of branch, series
        ' and number, not in the order given: 93003 (93,1,5), then 93002 (93,2,1), then 93001
        ' (94,1,1).
        Assert.True(NFE.ImprimirVisualizarSalvarCupom("93001, '93002',93003", Conexao, Pasta, True, "", "NFCe", Pasta & "cupons.pdf"))
        Dim Paginas As String() = Split(EspelhoTestes.Conteudo(Pasta & "cupons.pdf"), "|")
        Assert.Equal(3, Paginas.Length)
        Assert.Contains("(CUPOM 3)", Paginas(0))
        Assert.Contains("(CUPOM 2)", Paginas(1))
        Assert.Contains("(CUPOM 1)", Paginas(2))
        ' 93001 is the only movement with a QR link, so the link is expected on its page alone.
        Assert.Contains("(http://qr/1)", Paginas(2))
    End Sub

    <Fact>
    Public Sub ImprimeCupons()
        Dim Impressora As String = "PDF"
        ' No content type is given, so 93003 contributes both of its rows, and three outputs are
        ' expected from two controls.
        Assert.Equal({1, 1, 1}, Imprime(3, Sub() Assert.True(NFE.ImprimirVisualizarSalvarCupom("93003,93001", Conexao, Pasta, False, Impressora))))
    End Sub

    <Fact>
    Public Sub MostraCupons()
        Dim Titulo As String = "", Paginas As Integer
        ' With type TEF, only the VIA 3 row of 93003 matches, so the viewer holds one page.
        FechandoJanelas(Sub() Assert.True(NFE.ImprimirVisualizarSalvarCupom("93002,93003", Conexao, Pasta, True, "", "TEF")),
                        Sub(F)
                            Titulo = F.Text
                            Paginas = CType(F.Controls(0), PdfiumViewer.PdfViewer).Document.PageCount
                        End Sub)
        Assert.Equal("Visualização", Titulo)
        Assert.Equal(1, Paginas)
    End Sub
End Class
