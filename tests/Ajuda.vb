Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the MariaDB of stubs/servers.sh, a temp folder, PDFs made here, forms
''' closed by a timer and pages read back from the cups-pdf printer.
''' </summary>
Module Ajuda
    Public Const Conexao As String = "Server=127.0.0.1;Database=crp0001;uid=root;pwd=nfeimp"

    ''' <summary>
    ''' A new folder, written with backslashes as callers write them.
    ''' </summary>
    Public Function NovaPasta() As String
        NovaPasta = Path.GetTempPath() & "nfeimp-testes\" & Guid.NewGuid().ToString("N") & "\"
        Directory.CreateDirectory(NovaPasta)
    End Function

    Public Sub SQL(Comando As String, ParamArray Valores() As Object)
        Using Conn As New MySqlConnection("Server=127.0.0.1;uid=root;pwd=nfeimp")
            Conn.Open()
            Dim Cmd As New MySqlCommand(Comando, Conn)
            For I As Integer = 0 To UBound(Valores)
                Cmd.Parameters.AddWithValue("@p" & I, Valores(I))
            Next
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Conta(Comando As String) As Long
        Using Conn As New MySqlConnection("Server=127.0.0.1;uid=root;pwd=nfeimp")
            Conn.Open()
            Return CLng(New MySqlCommand(Comando, Conn).ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' A PDF with one blank page of each width, its second line of bytes above 127 as PDF writers
    ''' put it, in the one byte a character of the callers' Windows-1252.
    ''' </summary>
    Public Function PdfLarguras(ParamArray Larguras() As Integer) As Byte()
        Dim Objetos As New List(Of String)
        Objetos.Add("<</Type/Catalog/Pages 2 0 R>>")
        Objetos.Add("<</Type/Pages/Count " & Larguras.Length & "/Kids[" & String.Join(" ", Larguras.Select(Function(L, I) (I + 3) & " 0 R")) & "]>>")
        For Each L As Integer In Larguras
            Objetos.Add("<</Type/Page/Parent 2 0 R/MediaBox[0 0 " & L & " 400]>>")
        Next
        Dim Texto As New Text.StringBuilder("%PDF-1.4" & vbLf & "%âãÏÓ" & vbLf), Posicoes As New List(Of Integer)
        For I As Integer = 0 To Objetos.Count - 1
            Posicoes.Add(Texto.Length)
            Texto.Append((I + 1) & " 0 obj" & Objetos(I) & "endobj" & vbLf)
        Next
        Dim Xref As Integer = Texto.Length
        Texto.Append("xref" & vbLf & "0 " & (Objetos.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each P As Integer In Posicoes
            Texto.Append(P.ToString("0000000000") & " 00000 n " & vbLf)
        Next
        Texto.Append("trailer<</Size " & (Objetos.Count + 1) & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & Xref & vbLf & "%%EOF" & vbLf)
        Return Text.Encoding.GetEncoding(1252).GetBytes(Texto.ToString())
    End Function

    Public Function Larguras(Arquivo As String) As Integer()
        Dim Leitor As New iTextSharp.text.pdf.PdfReader(Arquivo)
        Larguras = Enumerable.Range(1, Leitor.NumberOfPages).Select(Function(P) CInt(Leitor.GetPageSize(P).Width)).ToArray()
        Leitor.Close()
    End Function

    ''' <summary>
    ''' Runs Acao while a timer on this thread hands every form that opens to Ver and closes it,
    ''' so modal forms and message boxes return.
    ''' </summary>
    Public Sub FechandoJanelas(Acao As Action, Optional Ver As Action(Of Form) = Nothing)
        Dim Abertas As Form() = Application.OpenForms.Cast(Of Form)().ToArray()
        Dim Relogio As New Timer
        Relogio.Interval = 300
        AddHandler Relogio.Tick,
            Sub()
                Relogio.Stop()
                For Each F As Form In Application.OpenForms.Cast(Of Form)().Except(Abertas).ToArray()
                    If Not (Ver Is Nothing) Then Ver(F)
                    F.Close()
                Next
                Relogio.Start()
            End Sub
        Relogio.Start()
        Try
            Acao()
        Finally
            Relogio.Dispose()
        End Try
    End Sub

    Public Function Janela(Titulo As String) As Form
        Return Application.OpenForms.Cast(Of Form)().Last(Function(F) F.Text = Titulo)
    End Function

    Public ReadOnly Impressos As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")

    ''' <summary>
    ''' Page counts of the files the cups-pdf printer writes, after Acao, once they are complete.
    ''' </summary>
    Public Function Imprime(Esperados As Integer, Acao As Action) As List(Of Integer)
        Directory.CreateDirectory(Impressos)
        Dim Antes As String() = Directory.GetFiles(Impressos)
        Acao()
        Dim Paginas As New List(Of Integer), Limite As Date = Now.AddSeconds(60)
        Do While Paginas.Count < Esperados And Now < Limite
            Threading.Thread.Sleep(1000)
            Paginas.Clear()
            For Each Arquivo As String In Directory.GetFiles(Impressos).Except(Antes)
                Try
                    Paginas.Add(Larguras(Arquivo).Length)
                Catch ex As Exception
                End Try
            Next
        Loop
        Return Paginas
    End Function
End Module
