''' <summary>
''' Tests the DOCE routines that show, print, save or merge PDFs, where each file in a list is
''' paired with a control. A control of 0 uses the file already on disk. A nonzero control makes the
''' routine first write the PDF stored for that origin to the path. Guarda and NoDisco prepare these
''' two kinds of input, and Dispose removes the DOCE.PDF and DOCE.GNRE rows in the 91000–91999 range
''' used here.
''' </summary>
Public Class DOCETestes
    Implements IDisposable

    Private NFE As New ClasseNFEImp
    Private Pasta As String = NovaPasta()
    ''' <summary>
    ''' Folder where the show and print routines are expected to place their working copy; the path
    ''' assertions compare against it.
    ''' </summary>
    Private Visualizacao As String = Path.Combine(Path.GetTempPath(), "Compumate") & "\Visualizacao\"

    ''' <summary>
    ''' Stores a PDF as the callers' data holds it: its text in the machine's ANSI code page.
    ''' </summary>
    Private Function Guarda(Controle As Long, ParamArray Larguras() As Integer) As Byte()
        ' The returned bytes are the reference: tests check that the file the routine writes from
        ' this row matches them byte for byte, so the ANSI round trip must be undone.
        Guarda = PdfLarguras(Larguras)
        SQL("INSERT INTO DOCE.PDF (ControleOrigem, Arquivo) VALUES (@p0, @p1)", Controle, Text.Encoding.Default.GetString(Guarda))
    End Function

    Private Function NoDisco(Nome As String, ParamArray Larguras() As Integer) As String
        File.WriteAllBytes(Pasta & Nome, PdfLarguras(Larguras))
        Return Pasta & Nome
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SQL("DELETE FROM DOCE.PDF WHERE ControleOrigem BETWEEN 91000 AND 91999")
        SQL("DELETE FROM DOCE.GNRE WHERE ControleOrigem BETWEEN 91000 AND 91999")
    End Sub

    <Fact>
    Public Sub MostraPDFGuardado()
        Dim Guardado As Byte() = Guarda(91001, 220)
        Dim Arquivo As String = Pasta & "nota.pdf"
        ' Arquivo is expected to be rewritten to the Visualizacao copy, while the stored bytes
        ' still land at the original path.
        Assert.True(NFE.DOCEPDFShow(Arquivo, 91001, Conexao, Pasta, False, False, "DOCE 1"))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "nota.pdf"))
        Assert.Equal(Visualizacao & "nota.pdf", Arquivo)
        Dim F As Form = Janela("DOCE 1")
        Assert.Equal(1, PDFTestes.Paginas(F))
        F.Close()
    End Sub

    <Fact>
    Public Sub MostraPDFsJuntos()
        Dim Guardado As Byte() = Guarda(91002, 300)
        ' a.pdf already exists and pairs with control 0; b.pdf does not exist yet and is created
        ' from the row for 91002.
        Dim Arquivos As String = NoDisco("a.pdf", 200) & "," & Pasta & "b.pdf"
        Assert.True(NFE.DOCEPDFMergedShow(Arquivos, "0,91002", Conexao, Pasta, False, False, "DOCE 2"))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "b.pdf"))
        Dim F As Form = Janela("DOCE 2")
        Assert.Equal(2, PDFTestes.Paginas(F))
        F.Close()
        ' The merged view is saved under the user's name, with a's width before b's, following the
        ' list.
        Assert.Equal({200, 300}, Larguras(Visualizacao & "Visualizacao" & Environment.UserName & ".pdf"))
    End Sub

    <Fact>
    Public Sub MostraPDFsJuntosBuscandoGuiaGNRE()
        ' Two guides exist for the same origin. The expected widths {150, 160} and two pages show
        ' that the row with Situacao 9 is used, not the one with 1.
        SQL("INSERT INTO DOCE.GNRE (ControleOrigem, Situacao, GuiaBase64) VALUES (91003, 1, @p0), (91003, 9, @p1)", Convert.ToBase64String(PdfLarguras(100)), Convert.ToBase64String(PdfLarguras(150, 160)))
        Dim Arquivos As String = Pasta & "GNRE_1.pdf"
        Dim Paginas As Integer
        FechandoJanelas(Sub() Assert.True(NFE.DOCEPDFMergedShow(Arquivos, "91003", Conexao, Pasta, True, False, "DOCE 3")), Sub(F) Paginas = PDFTestes.Paginas(F))
        Assert.Equal(2, Paginas)
        Assert.Equal({150, 160}, Larguras(Pasta & "GNRE_1.pdf"))
    End Sub

    <Fact>
    Public Sub ImprimePDFGuardadoDireto()
        Dim Guardado As Byte() = Guarda(91004, 220, 230)
        Dim Impressora As String = "PDF"
        Assert.Equal({2}, Imprime(1, Sub() Assert.True(NFE.DOCEPDFPrint(Pasta & "n.pdf", 91004, Conexao, Pasta, Impressora, 1, True))))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "n.pdf"))
    End Sub

    <Fact>
    Public Sub ImprimePDFDoDiscoPeloDialogo()
        Dim Arquivo As String = NoDisco("a.pdf", 210), Impressora As String = ""
        Dim Botao As String = "Cancel"
        ' The lambda reads Botao when it runs, so setting it to OK below changes which button the
        ' second dialog gets.
        Dim Clica As Action(Of Form) = Sub(F) F.Controls.OfType(Of Button).First(Function(B) B.Text = Botao).PerformClick()
        ' With no printer given, a dialog appears, and cancelling it makes the call return False.
        FechandoJanelas(Sub() Assert.False(NFE.DOCEPDFPrint(Arquivo, 0, Conexao, Pasta, Impressora)), Clica)
        Botao = "OK"
        Assert.Equal({1}, Imprime(1, Sub() FechandoJanelas(Sub() Assert.True(NFE.DOCEPDFPrint(Arquivo, 0, Conexao, Pasta, Impressora)), Clica)))
        ' Choosing OK hands the chosen printer back through Impressora.
        Assert.Equal("PDF", Impressora)
        Assert.Equal(Visualizacao & "a.pdf", Arquivo)
    End Sub

    <Fact>
    Public Sub ImprimePDFsJuntos()
        Dim Guardado As Byte() = Guarda(91005, 300)
        Dim Impressora As String = "PDF"
        ' a.pdf brings two pages and b.pdf one, so a single three-page job is expected.
        Assert.Equal({3}, Imprime(1, Sub() Assert.True(NFE.DOCEPDFMergedPrint(NoDisco("a.pdf", 200, 210) & "," & Pasta & "b.pdf", "0,91005", Conexao, Pasta, Impressora, 1, True))))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "b.pdf"))
        File.WriteAllText(Pasta & "ruim.pdf", "x")
        ' A file holding only "x" is not a PDF, so the merge fails and the call returns False.
        FechandoJanelas(Sub() Assert.False(NFE.DOCEPDFMergedPrint(Pasta & "a.pdf," & Pasta & "ruim.pdf", "0,0", Conexao, Pasta, Impressora, 1, True)))
    End Sub

    <Fact>
    Public Sub SalvaPDFsJuntos()
        Dim Guardado As Byte() = Guarda(91006, 300)
        Dim Destino As String = Pasta & "junto.pdf"
        Assert.True(NFE.DOCEPDFMergedSave(Pasta & "b.pdf," & NoDisco("a.pdf", 200), "91006,0", Conexao, Pasta, Destino))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "b.pdf"))
        ' The saved merge follows list order: b's 300 comes first, then a's 200.
        Assert.Equal({300, 200}, Larguras(Destino))
        File.WriteAllText(Pasta & "ruim.pdf", "x")
        FechandoJanelas(Sub() Assert.False(NFE.DOCEPDFMergedSave(Pasta & "a.pdf," & Pasta & "ruim.pdf", "0,0", Conexao, Pasta, Destino)))
    End Sub

    <Fact>
    Public Sub SalvaPDFGuardado()
        Dim Guardado As Byte() = Guarda(91007, 240)
        ' The stored PDF is written to origem.pdf, and a copy is saved at destino.pdf.
        Assert.True(NFE.DOCEPDFSave(91007, Pasta & "origem.pdf", Pasta & "destino.pdf", Conexao, Pasta))
        Assert.Equal(Guardado, File.ReadAllBytes(Pasta & "origem.pdf"))
        Assert.Equal({240}, Larguras(Pasta & "destino.pdf"))
    End Sub
End Class
