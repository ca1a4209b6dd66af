' Stand-in for PdfiumViewer (not served): PdfDocument, PdfPrintMode and the PdfViewer control,
' rendering every page through the native PDFium of the bblanchon.PDFium packages.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Namespace PdfiumViewer

    Public Enum PdfPrintMode
        CutMargin
        ShrinkToMargin
    End Enum

    Friend Module Pdfium
        <DllImport("pdfium")> Public Sub FPDF_InitLibrary()
        End Sub
        <DllImport("pdfium")> Public Function FPDF_LoadDocument(<MarshalAs(UnmanagedType.LPStr)> Arquivo As String, Senha As String) As IntPtr
        End Function
        <DllImport("pdfium")> Public Sub FPDF_CloseDocument(Documento As IntPtr)
        End Sub
        <DllImport("pdfium")> Public Function FPDF_GetPageCount(Documento As IntPtr) As Integer
        End Function
        <DllImport("pdfium")> Public Function FPDF_LoadPage(Documento As IntPtr, Indice As Integer) As IntPtr
        End Function
        <DllImport("pdfium")> Public Sub FPDF_ClosePage(Pagina As IntPtr)
        End Sub
        <DllImport("pdfium")> Public Function FPDF_GetPageWidth(Pagina As IntPtr) As Double
        End Function
        <DllImport("pdfium")> Public Function FPDF_GetPageHeight(Pagina As IntPtr) As Double
        End Function
        <DllImport("pdfium")> Public Function FPDFBitmap_CreateEx(Largura As Integer, Altura As Integer, Formato As Integer, Dados As IntPtr, Passo As Integer) As IntPtr
        End Function
        ' The colour is an unsigned long: 64 bits on Linux, 32 on Windows, as UIntPtr on x64.
        <DllImport("pdfium")> Public Function FPDFBitmap_FillRect(Bitmap As IntPtr, X As Integer, Y As Integer, Largura As Integer, Altura As Integer, Cor As UIntPtr) As Integer
        End Function
        <DllImport("pdfium")> Public Sub FPDF_RenderPageBitmap(Bitmap As IntPtr, Pagina As IntPtr, X As Integer, Y As Integer, Largura As Integer, Altura As Integer, Rotacao As Integer, Opcoes As Integer)
        End Sub
        <DllImport("pdfium")> Public Sub FPDFBitmap_Destroy(Bitmap As IntPtr)
        End Sub
    End Module

    Public Class PdfDocument
        Implements IDisposable

        Private Shared Iniciado As Boolean
        Private Documento As IntPtr

        ''' <summary>
        ''' Opens the file with PDFium; backslashes become the system's separator, since PDFium
        ''' does not see Mono's path mapping. Throws when PDFium can't open it.
        ''' </summary>
        Public Shared Function Load(path As String) As PdfDocument
            If Not (Iniciado) Then
                FPDF_InitLibrary()
                Iniciado = True
            End If
            Dim D As New PdfDocument
            D.Documento = FPDF_LoadDocument(path.Replace("\"c, IO.Path.DirectorySeparatorChar), Nothing)
            ' Failure throws IOException here, whereas PdfiumViewer's Load throws its own
            ' PdfException.
            If D.Documento = IntPtr.Zero Then Throw New IO.IOException("Não foi possível abrir o PDF " & path)
            Return D
        End Function

        Public ReadOnly Property PageCount As Integer
            Get
                Return FPDF_GetPageCount(Documento)
            End Get
        End Property

        ''' <summary>
        ''' Page size in points (1/72 inch).
        ''' </summary>
        Friend Function Tamanho(Indice As Integer) As SizeF
            Dim Pagina As IntPtr = FPDF_LoadPage(Documento, Indice)
            Tamanho = New SizeF(FPDF_GetPageWidth(Pagina), FPDF_GetPageHeight(Pagina))
            FPDF_ClosePage(Pagina)
        End Function

        ''' <summary>
        ''' Renders one page at DPI dots per inch onto a white bitmap.
        ''' </summary>
        Friend Function Renderiza(Indice As Integer, DPI As Single) As Bitmap
            Dim Pagina As IntPtr = FPDF_LoadPage(Documento, Indice)
            Dim Imagem As New Bitmap(Math.Max(1, CInt(FPDF_GetPageWidth(Pagina) * DPI / 72)), Math.Max(1, CInt(FPDF_GetPageHeight(Pagina) * DPI / 72)), PixelFormat.Format32bppArgb)
            Dim Dados As BitmapData = Imagem.LockBits(New Rectangle(0, 0, Imagem.Width, Imagem.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            Dim Alvo As IntPtr = FPDFBitmap_CreateEx(Imagem.Width, Imagem.Height, 4, Dados.Scan0, Dados.Stride)
            FPDFBitmap_FillRect(Alvo, 0, 0, Imagem.Width, Imagem.Height, New UIntPtr(&HFFFFFFFFUI))
            ' 1 draws annotations and &H800 renders for printing.
            FPDF_RenderPageBitmap(Alvo, Pagina, 0, 0, Imagem.Width, Imagem.Height, 0, &H801)
            FPDF_ClosePage(Pagina)
            FPDFBitmap_Destroy(Alvo)
            Imagem.UnlockBits(Dados)
            Return Imagem
        End Function

        ''' <summary>
        ''' A PrintDocument printing every page: CutMargin at its real size from the sheet's
        ''' corner, ShrinkToMargin scaled down into the margins.
        ''' </summary>
        Public Function CreatePrintDocument(Modo As PdfPrintMode) As PrintDocument
            Dim Impressao As New PrintDocument, Atual As Integer
            AddHandler Impressao.BeginPrint, Sub(s, e) Atual = 0
            AddHandler Impressao.PrintPage,
                Sub(s, e)
                    Dim T As SizeF = Tamanho(Atual)
                    Dim Area As New RectangleF(-e.PageSettings.HardMarginX, -e.PageSettings.HardMarginY, T.Width * 100 / 72, T.Height * 100 / 72)
                    If Modo = PdfPrintMode.ShrinkToMargin Then
                        Dim Escala As Single = Math.Min(1, Math.Min(e.MarginBounds.Width / Area.Width, e.MarginBounds.Height / Area.Height))
                        Area = New RectangleF(e.MarginBounds.X - e.PageSettings.HardMarginX, e.MarginBounds.Y - e.PageSettings.HardMarginY, Area.Width * Escala, Area.Height * Escala)
                    End If
                    Using Imagem As Bitmap = Renderiza(Atual, 150)
                        e.Graphics.DrawImage(Imagem, Area)
                    End Using
                    Atual = Atual + 1
                    e.HasMorePages = Atual < PageCount
                End Sub
            Return Impressao
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Documento <> IntPtr.Zero Then FPDF_CloseDocument(Documento)
            Documento = IntPtr.Zero
        End Sub
    End Class

    ''' <summary>
    ''' Shows the pages of Document one under the other in a scrolling view, with a Print button
    ''' that prints in DefaultPrintMode after the print dialog.
    ''' </summary>
    Public Class PdfViewer
        Inherits UserControl

        ''' <summary>
        ''' Only a Print button is offered, whereas PdfiumViewer's PdfViewer toolbar also has save
        ''' and zoom buttons.
        ''' </summary>
        Private WithEvents Imprimir As New ToolStripButton("Imprimir")
        Private Paginas As New FlowLayoutPanel
        Private Documento As PdfDocument

        Public Property DefaultPrintMode As PdfPrintMode

        Public Sub New()
            Dim Barra As New ToolStrip
            Barra.Items.Add(Imprimir)
            Paginas.Dock = DockStyle.Fill
            Paginas.AutoScroll = True
            Paginas.FlowDirection = FlowDirection.TopDown
            Paginas.WrapContents = False
            Controls.Add(Paginas)
            Controls.Add(Barra)
        End Sub

        Public Property Document As PdfDocument
            Get
                Return Documento
            End Get
            Set(value As PdfDocument)
                Documento = value
                Paginas.Controls.Clear()
                If value Is Nothing Then Exit Property
                For I As Integer = 0 To value.PageCount - 1
                    Dim Pagina As New PictureBox
                    Pagina.Image = value.Renderiza(I, 96)
                    Pagina.SizeMode = PictureBoxSizeMode.AutoSize
                    Pagina.BorderStyle = BorderStyle.FixedSingle
                    Paginas.Controls.Add(Pagina)
                Next
            End Set
        End Property

        Private Sub Imprimir_Click(sender As Object, e As EventArgs) Handles Imprimir.Click
            If Documento Is Nothing Then Exit Sub
            Dim Dialogo As New PrintDialog
            Dialogo.Document = Documento.CreatePrintDocument(DefaultPrintMode)
            If Dialogo.ShowDialog() = DialogResult.OK Then Dialogo.Document.Print()
        End Sub
    End Class

End Namespace
