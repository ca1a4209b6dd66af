Public Class XMLTestes
    <Fact>
    Public Sub ZIPCompactaEDescompacta()
        Dim NFE As New ClasseNFEImp
        Dim Zip As String = NFE.ZIPCompactaXMLRetornandoBase64("<a><b>ção</b></a>")
        Assert.DoesNotContain("<", Zip)
        Assert.Equal("<a><b>ção</b></a>", NFE.ZIPDescompactaBase64RetornandoXML(Zip))
        Assert.Equal("<a><b>1</b></a>", NFE.ZIPDescompactaBase64RetornandoXML(" <a>" & vbCrLf & "<b>1</b></a> "))
    End Sub
End Class
