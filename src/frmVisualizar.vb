Imports System.Xml
Imports System.IO

''' <summary>
''' Form that shows an XML document as a numbered line list, in an embedded browser and as DataSet
''' tables, next to a list of error messages. Carrega fills it and must run before the form loads.
''' </summary>
Public Class frmVisualizar
    ''' <summary>
    ''' Used only to parse byXML and write it back to disk, so the listing and the browser both show
    ''' the saved copy rather than the raw input string.
    ''' </summary>
    Private docXML As New XmlDocument
    Private DS As DataSet
    Private Versao As String
    Private XML As String
    Private XMLProt As String
    Private Chave As String
    Private Nota As String
    Private Protocolo As String

    Public Sub Carrega(ByVal byXML As String, ByVal byXMLProt As String, ByVal byChave As String, ByVal byProtocolo As String, ByVal byVersao As String, _
                       ByVal byErro As String, ByVal byDS As DataSet)
        Dim intContador As Integer
        Dim strLinha As String
        Dim strErro() As String

        ' The table names are listed before DS is cleared and reloaded, so later selections look
        ' tables up by these names in the reloaded DataSet.
        For intContador = 0 To byDS.Tables.Count - 1
            List1.Items.Add(byDS.Tables(intContador).TableName)
        Next
        docXML.LoadXml(byXML)
        ' The file beside the executable is overwritten on each call and then read back for both
        ' the numbered list and the browser.
        docXML.Save(My.Application.Info.DirectoryPath & "\nfe.xml")
        intContador = 0
        Using objArq As StreamReader = New StreamReader(My.Application.Info.DirectoryPath & "\nfe.xml")
            Do
                strLinha = objArq.ReadLine
                If strLinha Is Nothing Then Exit Do
                intContador = intContador + 1
                List.Items.Add(Format(intContador, "000") & "   " & strLinha)
            Loop
        End Using
        Web.Navigate(New Uri(My.Application.Info.DirectoryPath & "\nfe.xml"))
        DS = byDS
        ' DS is the caller's DataSet, so the caller's rows are emptied too; table names already
        ' listed stay valid.
        DS.Clear()
        DS.ReadXml(XmlReader.Create(New StringReader(byXML)))
        ' Without an IDE row, Nota stays Nothing and the title and file name get an empty part.
        Try
            Nota = DS.Tables("IDE").Rows(0).Item("nNF")
        Catch ex As Exception

        End Try
        ' Each line of byErro becomes one entry; an empty byErro still yields a single empty
        ' entry.
        strErro = Split(byErro, vbNewLine)
        For intContador = 0 To UBound(strErro)
            List2.Items.Add(strErro(intContador))
        Next

        ' These values are kept only for cmdSalvar_Click, which builds the file name and passes
        ' them to the save call.
        Versao = byVersao
        XML = byXML
        XMLProt = byXMLProt
        Chave = byChave
        Protocolo = byProtocolo

    End Sub


    Private Sub list1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles List1.SelectedIndexChanged
        ' SelectedItem is one of the table names added in Carrega, so the grid binds to that
        ' table's default view.
        DataGridView1.DataSource = DS.Tables(List1.SelectedItem).DefaultView
    End Sub

    Private Sub cmdSalvar_Click(sender As Object, e As EventArgs) Handles cmdSalvar.Click
        ' Nota 123, Protocolo 999, Versao 4.00 give "NFe_123_999_v4.00-procNFe.xml".
        ofdSalvarXML.FileName = "NFe_" & Nota & "_" & Protocolo & "_v" & Versao & "-procNFe.xml"
        ' Anything other than Cancel counts as confirmation, and the path the user chose is passed
        ' on as the target file.
        If ofdSalvarXML.ShowDialog <> Windows.Forms.DialogResult.Cancel Then

            Dim objLib As New ClasseNFEImp
            Call objLib.SalvarXMLDistribuicao(XML, XMLProt, Chave, ofdSalvarXML.FileName, Me.Versao)
        End If
    End Sub

    Private Sub frmVisualizar_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Carrega must run before the form loads for Nota to appear here.
        Me.Text = "NF-e: " & Nota & " - Visualização XML"
    End Sub

    Private Sub List2_DoubleClick(sender As Object, e As EventArgs) Handles List2.DoubleClick
        Dim intPos As Long
        Dim strLinha As String = ""

        ' The search ignores case and tries "linha:" before "line:", so a message with either
        ' label works.
        intPos = InStr(1, txtErro1.Text, "linha:", CompareMethod.Text)
        If intPos = 0 Then intPos = InStr(1, txtErro1.Text, "line:", CompareMethod.Text)

        If intPos > 0 Then
            ' Twelve characters from the label are taken, then only their digits are kept. For
            ' example, "linha: 15, col 3" gives "linha: 15, c", then "15", and 15 - 1 = 14 selects
            ' the row "015" before switching to the tab at index 3.
            strLinha = SoNumeros(Mid(txtErro1.Text, intPos, 12))
            If IsNumeric(strLinha) Then
                strLinha = CLng(strLinha) - 1
                List.SelectedIndex = strLinha
                TabControl1.SelectTab(3)
            End If
        End If
    End Sub

    Private Sub List2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles List2.SelectedIndexChanged
        ' Both boxes get the selected message, but only txtErro1 is read by the line lookups.
        txtErro1.Text = List2.Items(List2.SelectedIndex)
        txtErro2.Text = List2.Items(List2.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Same lookup as the double-click on List2, started from a button.
    ''' </summary>
    Private Sub cmdVerErro_Click(sender As Object, e As EventArgs) Handles cmdVerErro.Click
        Dim intPos As Long
        Dim strLinha As String = ""

        intPos = InStr(1, txtErro1.Text, "linha:", CompareMethod.Text)
        If intPos = 0 Then intPos = InStr(1, txtErro1.Text, "line:", CompareMethod.Text)

        If intPos > 0 Then
            strLinha = SoNumeros(Mid(txtErro1.Text, intPos, 12))
            If IsNumeric(strLinha) Then
                strLinha = CLng(strLinha) - 1
                List.SelectedIndex = strLinha
                TabControl1.SelectTab(3)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps each character that IsNumeric accepts on its own, in order. If none are found, the
    ''' result is byValorDefault, which is empty unless one is given.
    ''' </summary>
    Public Function SoNumeros(ByVal byValor As String, Optional ByVal byValorDefault As String = "") As String
        'Retorna apenas números
        Dim intCont As Int16
        Dim strCarac As String = ""
        Dim strValor As String = ""

        For intCont = 1 To Len(byValor)
            strCarac = Mid(byValor, intCont, 1)
            If IsNumeric(strCarac) Then
                strValor = strValor & strCarac
            End If
        Next
        If strValor = "" Then strValor = byValorDefault
        SoNumeros = strValor
    End Function

    Private Sub cmdFechar_Click(sender As Object, e As EventArgs) Handles cmdFechar.Click
        Me.Close()
    End Sub
End Class
