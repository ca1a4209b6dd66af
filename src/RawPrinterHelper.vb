Imports System.Runtime.InteropServices

''' <summary>
''' Sends a file's bytes unchanged to a printer through the Windows spooler (winspool.drv). Only
''' the branch of DOCEPDFMergedPrint for the setting AbrirComAplicativoPDFPadrao = 1 calls it.
''' </summary>
Public Class RawPrinterHelper
    ''' <summary>
    ''' The sequential Unicode layout matches the level-1 document info that StartDocPrinterW reads.
    ''' As a class it is marshalled as a pointer to that structure, which is what the API takes.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
    Private Class DOCINFOW
        Public pDocName As String
        ''' <summary>
        ''' Left Nothing, so the spooler sends the job to the printer's port rather than to a file.
        ''' </summary>
        Public pOutputFile As String
        Public pDataType As String
    End Class

    <DllImport("winspool.drv", EntryPoint:="OpenPrinterW", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function OpenPrinter(szPrinter As String, ByRef hPrinter As IntPtr, pd As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function ClosePrinter(hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterW", SetLastError:=True, CharSet:=CharSet.Unicode)> _
    Private Shared Function StartDocPrinter(hPrinter As IntPtr, level As Integer, <[In]()> di As DOCINFOW) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function EndDocPrinter(hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function StartPagePrinter(hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function EndPagePrinter(hPrinter As IntPtr) As Boolean
    End Function
    <DllImport("winspool.drv", SetLastError:=True)> _
    Private Shared Function WritePrinter(hPrinter As IntPtr, pBytes As Byte(), dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns True only when the printer opened, the document and page started, and the write
    ''' reported every byte. A missing or unreadable file throws from ReadAllBytes before the
    ''' printer is touched.
    ''' </summary>
    Public Shared Function SendFileToPrinter(szPrinterName As String, szFileName As String) As Boolean
        Dim Bytes As Byte() = IO.File.ReadAllBytes(szFileName)
        Dim hPrinter As IntPtr, Escritos As Integer, Ok As Boolean = False
        Dim di As New DOCINFOW
        di.pDocName = IO.Path.GetFileName(szFileName)
        ' RAW makes the spooler pass the bytes through untranslated, so the file must already be
        ' in a language the printer understands.
        di.pDataType = "RAW"
        If OpenPrinter(szPrinterName, hPrinter, IntPtr.Zero) Then
            If StartDocPrinter(hPrinter, 1, di) Then
                If StartPagePrinter(hPrinter) Then
                    ' A short write gives False even when WritePrinter itself succeeds; for
                    ' example, 900 of 1000 bytes written fails.
                    Ok = WritePrinter(hPrinter, Bytes, Bytes.Length, Escritos) And Escritos = Bytes.Length
                    ' The nesting pairs each End or Close call with a Start or Open call that
                    ' succeeded, so the handle is released whenever OpenPrinter succeeded.
                    EndPagePrinter(hPrinter)
                End If
                EndDocPrinter(hPrinter)
            End If
            ClosePrinter(hPrinter)
        End If
        Return Ok
    End Function
End Class
