''' <summary>
''' Calls ClasseNFEImp as a late-bound COM caller would: each line of standard input is a method's
''' name and its arguments, separated by tabs; a line that begins with a tab continues the last
''' argument of the call above, after a vbNewLine. Prints what each call returns, and runs the
''' message loop while a form it opened is shown.
''' </summary>
Module Exemplo
    <STAThread()>
    Sub Main()
        Dim NFE As Object = New ClasseNFEImp
        Dim Linha As String = Console.ReadLine()
        Do While Not (Linha Is Nothing)
            If Trim(Linha) <> "" Then
                Dim Partes As String() = Split(Linha, vbTab)
                Do While Console.In.Peek() = AscW(vbTab)
                    Partes(UBound(Partes)) &= vbNewLine & Mid(Console.ReadLine(), 2)
                Loop
                Dim Argumentos(UBound(Partes) - 1) As Object
                Array.Copy(Partes, 1, Argumentos, 0, UBound(Partes))
                Try
                    Console.WriteLine(Partes(0) & ": " & CStr(CallByName(NFE, Partes(0), CallType.Method, Argumentos)))
                Catch ex As Exception
                    Console.WriteLine(Partes(0) & ": erro " & ex.GetBaseException().Message)
                End Try
                ' Mono's print status form stays hidden in OpenForms after printing, so only
                ' visible forms are waited for.
                Do While Application.OpenForms.Cast(Of Form)().Any(Function(F) F.Visible)
                    Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
            End If
            Linha = Console.ReadLine()
        Loop
    End Sub
End Module
