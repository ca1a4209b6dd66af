''' <summary>
''' Tests how ClasseNFEImp loads NF-e XML into tables and reads single values, compresses and
''' decompresses XML as Base64, and writes distribution files. Nota has two det items, and the
''' second has an imposto with its own cProd, which lets the path lookups tell items apart. Prot
''' builds one protocol element for a given key, status and number.
''' </summary>
Public Class XMLTestes
    Private Const Nota As String = "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe1""><ide><nNF>123</nNF></ide>" &
        "<det nItem=""1""><prod><cProd>A1</cProd></prod></det><det nItem=""2""><prod><cProd>B2</cProd></prod><imposto><cProd>X</cProd></imposto></det></infNFe></NFe>"
    Private NFE As New ClasseNFEImp
    Private Pasta As String = NovaPasta()

    Private Function Prot(cStat As String, Chave As String, nProt As String) As String
        Return "<protNFe versao=""4.00""><infProt><chNFe>" & Chave & "</chNFe><cStat>" & cStat & "</cStat><nProt>" & nProt & "</nProt></infProt></protNFe>"
    End Function

    <Fact>
    Public Sub LeXMLComoTabelasEPorTag()
        Dim Esquema As New DataSet
        Esquema.ReadXml(New StringReader(Nota))
        ' An empty obsCont table is added to the schema, so a table absent from the XML can still
        ' be loaded and gives zero records.
        Esquema.Tables.Add("obsCont")
        Esquema.WriteXmlSchema(Pasta & "nfe.xsd")
        File.WriteAllText(Pasta & "nfe.xml", Nota)
        NFE.CarregaXSD(Pasta & "nfe.xsd")
        NFE.SetXMLAquivo(Pasta & "nfe.xml")
        NFE.CarregaTabela("obsCont")
        Assert.Equal(0, NFE.Regs())
        NFE.CarregaTabela("prod")
        Assert.Equal(2, NFE.Regs())
        ' Row indexes are zero-based: index 1 of prod is the second item, B2.
        Assert.Equal("B2", NFE.BuscaDado("cProd", 1))
        ' Compressed Base64 is accepted in place of plain text.
        NFE.SetXMLText(NFE.ZIPCompactaXMLRetornandoBase64(Nota))
        ' The second argument filters the table's rows, and only one det has nItem 2.
        NFE.CarregaTabelaChave("det", "nItem = '2'")
        Assert.Equal(1, NFE.Regs())
        Assert.Equal("2", NFE.BuscaDado("nItem", 0))
        Assert.Equal("123", NFE.BuscaDadoByTag("ide", "nNF", 0))
        Assert.Contains("<cProd>A1</cProd>", NFE.GetXMLText())
    End Sub

    <Fact>
    Public Sub BuscaDadoByTagSegueOCaminhoEDaVazioSemPasso()
        NFE.SetXMLText(Nota)
        Assert.Equal("B2", NFE.BuscaDadoByTag("det/prod", "cProd", 1))
        Assert.Equal("X", NFE.BuscaDadoByTag("det/imposto", "cProd", 1))
        ' The index counts det elements, not matches. det 0 has no imposto, so the result is empty
        ' rather than falling through to X in det 1. Index 2 and a missing tag also give empty.
        Assert.Equal("", NFE.BuscaDadoByTag("det/imposto", "cProd", 0))
        Assert.Equal("", NFE.BuscaDadoByTag("det", "cProd", 2))
        Assert.Equal("", NFE.BuscaDadoByTag("det/prod", "xProd", 0))
    End Sub

    <Fact>
    Public Sub CarregaTabelaChaveSemLinhaDaZeroRegistros()
        NFE.SetXMLText(Nota)
        NFE.CarregaTabelaChave("det", "nItem = '9'")
        Assert.Equal(0, NFE.Regs())
    End Sub

    <Fact>
    Public Sub ZIPCompactaEDescompacta()
        Dim Zip As String = NFE.ZIPCompactaXMLRetornandoBase64("<a><b>ção</b></a>")
        ' The output contains no raw XML, and non-ASCII text survives the round trip.
        Assert.DoesNotContain("<", Zip)
        Assert.Equal("<a><b>ção</b></a>", NFE.ZIPDescompactaBase64RetornandoXML(Zip))
        ' Plain XML passed in comes back without its outer spaces and line break.
        Assert.Equal("<a><b>1</b></a>", NFE.ZIPDescompactaBase64RetornandoXML(" <a>" & vbCrLf & "<b>1</b></a> "))
    End Sub

    <Fact>
    Public Sub SalvaXMLCompactado()
        NFE.SalvarXML(NFE.ZIPCompactaXMLRetornandoBase64(Nota), Pasta & "s.xml")
        Assert.Equal(Nota, File.ReadAllText(Pasta & "s.xml"))
    End Sub

    <Fact>
    Public Sub SalvaDistribuicaoComOProtocoloAutorizadoDaChave()
        Dim Retorno As String = "<retConsReciNFe>" & Prot("204", "K1", "1") & Prot("100", "K2", "2") & Prot("100", "K1", "3") & Prot("100", "K1", "4") & "</retConsReciNFe>"
        ' K1's first protocol has status 204, and the second protocol belongs to K2. The third,
        ' the first K1 protocol with status 100, is kept alone with nProt 3, and the fourth is not
        ' added.
        NFE.SalvarXMLDistribuicao(Nota, NFE.ZIPCompactaXMLRetornandoBase64(Retorno), "K1", Pasta & "d.xml", "4.00")
        Dim Doc As New Xml.XmlDocument
        Doc.Load(Pasta & "d.xml")
        Assert.Equal("nfeProc", Doc.DocumentElement.Name)
        Assert.Equal("4.00", Doc.DocumentElement.GetAttribute("versao"))
        Assert.Equal("123", Doc.GetElementsByTagName("nNF")(0).InnerText)
        Assert.Equal(1, Doc.GetElementsByTagName("protNFe").Count)
        Assert.Equal("3", Doc.GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    <Fact>
    Public Sub SalvaDistribuicaoSemProtocoloSoComANota()
        ' With no return given, the nfeProc root holds only the NFe element.
        NFE.SalvarXMLDistribuicao(Nota, "", "K1", Pasta & "d.xml", "4.00")
        Dim Doc As New Xml.XmlDocument
        Doc.Load(Pasta & "d.xml")
        Assert.Equal("NFe", Doc.DocumentElement.FirstChild.Name)
        Assert.Equal(1, Doc.DocumentElement.ChildNodes.Count)
    End Sub

    <Fact>
    Public Sub SalvaDistribuicaoDoCancelamento()
        Dim Canc As String = "<cancNFe versao=""2.00""><infCanc><chNFe>K1</chNFe></infCanc></cancNFe>"
        Dim Ret As String = "<retCancNFe versao=""2.00""><infCanc><cStat>101</cStat><chNFe>K1</chNFe><nProt>9</nProt></infCanc></retCancNFe>"
        ' The cancellation request is taken from inside its wrapper and placed before the return.
        NFE.SalvarXMLDistribuicaoCancelamento("<envio>" & Canc & "</envio>", Ret, "K1", Pasta & "c.xml", "2.00")
        Dim Doc As New Xml.XmlDocument
        Doc.Load(Pasta & "c.xml")
        Assert.Equal("procCancNFe", Doc.DocumentElement.Name)
        Assert.Equal({"cancNFe", "retCancNFe"}, Doc.DocumentElement.ChildNodes.Cast(Of Xml.XmlNode).Select(Function(N) N.Name))
        Assert.Equal("9", Doc.GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    <Fact>
    Public Sub SalvaDistribuicaoDaCCe()
        Dim CCe As String = "<procEventoNFe><evento><infEvento><tpEvento>110110</tpEvento></infEvento></evento></procEventoNFe>"
        ' The CC-e is saved decompressed, exactly as given.
        NFE.SalvarXMLDistribuicaoCCE(NFE.ZIPCompactaXMLRetornandoBase64(CCe), Pasta & "cce.xml")
        Assert.Equal(CCe, File.ReadAllText(Pasta & "cce.xml"))
    End Sub
End Class
