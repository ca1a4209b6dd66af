''' <summary>
''' Checks that the NFS-e distribution routine writes both stored XMLs for a control to the folder,
''' named after its key. The constructor inserts one MovimentoNFE row and one nfe.NFe row for 93101,
''' and Dispose deletes them.
''' </summary>
Public Class NFSeTestes
    Implements IDisposable

    Public Sub New()
        SQL("INSERT INTO crp0001.MovimentoNFE (Controle, Versao, Chave, DANFE, DataAlt) VALUES (93101, 1, 'CH93101', 1, NOW())")
        SQL("INSERT INTO nfe.NFe (Controle, XMLDistribuicao, retCancNFe) VALUES (93101, '<NFSe><nNFSe>4</nNFSe></NFSe>', '<retCanc><cStat>135</cStat></retCanc>')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SQL("DELETE FROM crp0001.MovimentoNFE WHERE Controle = 93101")
        SQL("DELETE FROM nfe.NFe WHERE Controle = 93101")
    End Sub

    <Fact>
    Public Sub SalvaDistribuicaoECancelamentoDaNFSe()
        Dim Pasta As String = NovaPasta()
        Call New ClasseNFEImp().SalvarXMLDistribuicaoNFSeNac(93101, "", Conexao, Pasta)
        Assert.Equal("<NFSe><nNFSe>4</nNFSe></NFSe>", File.ReadAllText(Pasta & "CH93101.XML"))
        ' The cancellation return goes to a second file named with the -Canc suffix.
        Assert.Equal("<retCanc><cStat>135</cStat></retCanc>", File.ReadAllText(Pasta & "CH93101-Canc.XML"))
    End Sub
End Class
