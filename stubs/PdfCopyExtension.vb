' Stand-in for PdfCopy.AddDocument(PdfReader), which iTextSharp.LGPLv2.Core's PdfCopy lacks.
Imports System.Runtime.CompilerServices
Imports iTextSharp.text.pdf

Public Module PdfCopyExtension
    ''' <summary>
    ''' Adds every page of the reader, in order.
    ''' </summary>
    <Extension()>
    Public Sub AddDocument(Copia As PdfCopy, Leitor As PdfReader)
        For I As Integer = 1 To Leitor.NumberOfPages
            Copia.AddPage(Copia.GetImportedPage(Leitor, I))
        Next
    End Sub
End Module
