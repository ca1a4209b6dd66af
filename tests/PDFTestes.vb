''' <summary>
''' Tests the general PDF helpers (showing, printing, saving from Base64 and merging) on files that
''' Arquivo writes into a fresh folder.
''' </summary>
Public Class PDFTestes
    Private NFE As New ClasseNFEImp
    Private Pasta As String = NovaPasta()

    Private Function Arquivo(Nome As String, ParamArray Larguras() As Integer) As String
        File.WriteAllBytes(Pasta & Nome, PdfLarguras(Larguras))
        Return Pasta & Nome
    End Function

    Friend Shared Function Paginas(F As Form) As Integer
        ' Searches the form's whole control tree for PdfViewer1 and reads its page count; other
        ' test classes reuse it.
        Return CType(F.Controls.Find("PdfViewer1", True)(0), PdfiumViewer.PdfViewer).Document.PageCount
    End Function

    <Fact>
    Public Sub MostraPDF()
        NFE.ShowPDF("Nota PDF", Arquivo("a.pdf", 200, 300), False, True)
        Dim F As Form = Janela("Nota PDF")
        Assert.Equal(2, Paginas(F))
        F.Close()
    End Sub

    <Fact>
    Public Sub ImprimePDFNaImpressora()
        Dim PDF As String = Arquivo("a.pdf", 200, 300)
        Assert.Equal({2}, Imprime(1, Sub() NFE.PrintPDF(PDF, "PDF")))
    End Sub

    <Fact>
    Public Sub SalvaPDFBase64()
        Dim Bytes As Byte() = PdfLarguras(250)
        NFE.SalvarPDFBase64String(Pasta & "b.pdf", Convert.ToBase64String(Bytes))
        Assert.Equal(Bytes, File.ReadAllBytes(Pasta & "b.pdf"))
    End Sub

    <Fact>
    Public Sub JuntaPDFsNaOrdemDaLista()
        ' Unlike the DOCE lists, this one is split by line breaks. The merge keeps list order: a's
        ' two pages, then b, then c.
        Dim Lista As String = Arquivo("a.pdf", 300, 310) & vbNewLine & Arquivo("b.pdf", 200) & vbNewLine & Arquivo("c.pdf", 250)
        Assert.True(NFE.CreateMergedPDF(Pasta & "junto.pdf", Lista))
        Assert.Equal({300, 310, 200, 250}, Larguras(Pasta & "junto.pdf"))
    End Sub
End Class
