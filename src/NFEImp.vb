''' <summary>
''' The COM interface of ClasseNFEImp: the members that ERP programs call late-bound.
''' </summary>
Public Interface NFEImp
    ''' <summary>
    ''' Takes the controle as a String, while the DOCEPDF members take it as a Double; a late-bound
    ''' caller that passes text for a Double has it converted by VB, and text that is not a number
    ''' throws.
    ''' </summary>
    Function Espelho(byControle As String, byConexao As String, byCaminho As String) As Boolean
    ''' <summary>
    ''' byFilial defaults to 1 and bySalvarCaminhoCompleto to an empty string, so a late-bound
    ''' caller may stop after the first three arguments.
    ''' </summary>
    Function EspelhoNFeXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal byFilial As Integer = 1, Optional bySalvarCaminhoCompleto As String = "") As Boolean
    ''' <summary>
    ''' Unlike the NF-e and CT-e variants, this one takes no filial.
    ''' </summary>
    Function EspelhoNFSeNacXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal bySalvarCaminhoCompleto As String = "") As Boolean
    Sub SetXMLAquivo(byArquivo As String)
    Sub SalvarXML(byXML As String, byArquivo As String)
    Sub SalvarXMLDistribuicao(byXML As String, byXMLProt As String, byChave As String, byArquivo As String, byVersao As String)
    Sub SalvarXMLDistribuicaoCancelamento(byXMLcancNFe As String, byXMLretCancNFe As String, byChave As String, byArquivo As String, byVersao As String)
    Function GetXMLText() As String
    Sub SetXMLText(byXML As String)
    Function Regs() As Integer
    Sub CarregaTabela(byTabela As String)
    Function BuscaDado(byColuna As String, byLinha As Integer) As String
    Function BuscaDadoByTag(byTagName As String, byColuna As String, byLinha As Integer) As String
    Sub CarregaXSD(byArquivo As String)
    Sub CarregaTabelaChave(byTabela As String, byChave As String)
    Sub Show(byXML As String, byXMLProt As String, byChave As String, byProtocolo As String, byVersao As String, byErro As String)
    Sub SalvarPDFBase64String(byCaminhoNomeArquivo As String, byBase64String As String)
    ''' <summary>
    ''' byCaminhoNomeArquivo is ByRef, so the implementation may pass a path back through it.
    ''' byModal and byMaximizado are Booleans, which late binding fills from text such as True or
    ''' False.
    ''' </summary>
    Function DOCEPDFShow(ByRef byCaminhoNomeArquivo As String, byControle As Double, byConexao As String, byCaminho As String, byModal As Boolean, byMaximizado As Boolean, byTitulo As String) As Boolean
    ''' <summary>
    ''' Takes the controles as one String where the single-document form takes a Double, and takes
    ''' the paths ByRef.
    ''' </summary>
    Function DOCEPDFMergedShow(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, byModal As Boolean, byMaximizado As Boolean, byTitulo As String) As Boolean
    ''' <summary>
    ''' byImpressora is ByRef even though it is optional, so a printer name can come back. byCopies
    ''' defaults to 1 and byImprimirDireto to False.
    ''' </summary>
    Function DOCEPDFPrint(ByRef byCaminhoNomeArquivo As String, byControle As Double, byConexao As String, byCaminho As String, Optional ByRef byImpressora As String = "", Optional byCopies As Integer = 1, Optional byImprimirDireto As Boolean = False) As Boolean
    Function DOCEPDFMergedPrint(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, Optional ByRef byImpressora As String = "", Optional byCopies As Integer = 1, Optional byImprimirDireto As Boolean = False) As Boolean
    ''' <summary>
    ''' Both the source and the destination paths are ByRef, so either may be changed for the
    ''' caller.
    ''' </summary>
    Function DOCEPDFMergedSave(ByRef byCaminhoNomeArquivos As String, byControles As String, byConexao As String, byCaminho As String, ByRef byDestinoCaminhoNomeArquivo As String) As Boolean
    ''' <summary>
    ''' Takes no ByRef argument, so nothing but the Boolean reaches the caller.
    ''' </summary>
    Function DOCEPDFSave(byControle As Double, byOrigemCaminhoNomeArquivo As String, byDestinoCaminhoNomeArquivo As String, byConexao As String, byCaminho As String) As Boolean
    Function CreateMergedPDF(byArquivoDestino As String, byArquivosJuntarSeparadosVBCRLF As String) As Boolean
    ''' <summary>
    ''' byVisualizar defaults to False, and byImpressora is again ByRef.
    ''' </summary>
    Function ImprimirVisualizarSalvarCupom(byControles As String, byConexao As String, byCaminho As String, Optional byVisualizar As Boolean = False, Optional ByRef byImpressora As String = "", Optional byConteudoTipo As String = "", Optional byCaminhoNomeArquivo As String = "") As Boolean
    Function EspelhoCTeXMLTerceiros(byXML As String, byConexao As String, byCaminho As String, Optional ByVal byFilial As Integer = 1) As Boolean
    Function ZIPDescompactaBase64RetornandoXML(byZipBase64 As String) As String
End Interface
