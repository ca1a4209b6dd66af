''' <summary>
''' Drives the XML viewer form through three steps: listing the XML's tables, filling the grid, and
''' jumping from a validation message to the numbered source line.
''' </summary>
Public Class VisualizarTestes
    Private Const Nota As String = "<NFe><infNFe><ide><nNF>123</nNF></ide>" & vbCrLf & "<det><prod><cProd>A1</cProd></prod></det>" & vbCrLf & "<det><prod><cProd>B2</cProd></prod></det></infNFe></NFe>"

    <Fact>
    Public Sub MostraXMLTabelasEErros()
        Dim NFE As New ClasseNFEImp
        NFE.SetXMLText(Nota)
        NFE.Show(NFE.ZIPCompactaXMLRetornandoBase64(Nota), "", "K1", "999", "4.00", "Aviso" & vbNewLine & "Elemento cProd inválido na linha: 3 coluna: 20")
        Dim F As Form = Janela("NF-e: 123 - Visualização XML")
        Dim Tabelas As ListBox = F.Controls.Find("List1", True)(0)
        Assert.Contains("prod", Tabelas.Items.Cast(Of String))
        Tabelas.SelectedItem = "prod"
        Assert.Equal(2, CType(F.Controls.Find("DataGridView1", True)(0), DataGridView).Rows.Cast(Of DataGridViewRow).Count(Function(R) Not R.IsNewRow))
        Dim Abas As TabControl = F.Controls.Find("TabControl1", True)(0)
        Abas.SelectedIndex = 2
        Dim Erros As ListBox = F.Controls.Find("List2", True)(0)
        ' Index 1 selects that second message line. The button must then select item 2, which is
        ' the zero-based third line, and switch to tab 3.
        Erros.SelectedIndex = 1
        CType(F.Controls.Find("cmdVerErro", True)(0), Button).PerformClick()
        Dim Numerado As ListBox = F.Controls.Find("List", True)(0)
        Assert.Equal(2, Numerado.SelectedIndex)
        Assert.StartsWith("003", Numerado.SelectedItem.ToString())
        Assert.Equal(3, Abas.SelectedIndex)
        CType(F.Controls.Find("cmdFechar", True)(0), Button).PerformClick()
        Assert.DoesNotContain(F, Application.OpenForms.Cast(Of Form))
    End Sub
End Class
