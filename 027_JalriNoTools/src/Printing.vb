Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' Sends raw text to a Windows printer through the spooler functions in winspool.drv, and starts an
''' external reader process to print PDF files.
''' </summary>
Public Class Printing

    ''' <summary>
    ''' Matches the Win32 DOC_INFO_1 layout of three string pointers in order, marshalled as ANSI
    ''' strings because the ANSI entry points are used.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure DOC_INFO_1
        Public pDocName As String
        Public pOutputFile As String
        Public pDatatype As String
    End Structure

    <DllImport("winspool.drv", EntryPoint:="OpenPrinterA", SetLastError:=True, _
        CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function OpenPrinter(<MarshalAs(UnmanagedType.VBByRefStr)> _
      ByRef pPrinterName As String, ByRef phPrinter As IntPtr, _
      ByVal pDefault As Integer) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="StartDocPrinterA", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal Level As Integer, _
      ByRef pDocInfo As DOC_INFO_1) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="StartPagePrinter", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="WritePrinter", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function WritePrinter(ByVal hPrinter As IntPtr, <MarshalAs(UnmanagedType.VBByRefStr)> _
      ByRef pBuf As String, _
      ByVal cdBuf As Integer, ByRef pcWritten As Integer) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="EndDocPrinter", SetLastError:=True, _
       CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="EndPagePrinter", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Integer
    End Function

    <DllImport("winspool.drv", EntryPoint:="ClosePrinter", SetLastError:=True, _
      CharSet:=CharSet.Ansi, ExactSpelling:=True)> _
    Private Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Sends Text to the named printer as one raw document of one page, following the spooler
    ''' sequence: open printer, start document, start page, write, end page, end document, close.
    ''' Returns True only when start page, write and end document all succeed. A failed open or
    ''' start document returns False early, and any exception also gives False.
    ''' </summary>
    Public Function Print(ByVal PrinterName As String, ByVal Text As String) As Boolean
        Dim hPrinter As IntPtr
        Dim lRet As Integer
        Dim di As DOC_INFO_1 = Nothing
        Dim Written As Integer
        Try
            lRet = OpenPrinter(PrinterName, hPrinter, 0)
            If lRet = 0 Then Return False
            ' "MyDoc" is the job name in the print queue. A null output file sends the job to the
            ' printer itself, and a null datatype leaves the printer's default datatype.
            di.pDocName = "MyDoc"
            di.pOutputFile = Nothing
            di.pDatatype = Nothing
            lRet = StartDocPrinter(hPrinter, 1, di)
            If lRet = 0 Then
                ClosePrinter(hPrinter)
                Return False
            End If
            ' AndAlso skips WritePrinter when StartPagePrinter fails, while EndPagePrinter and
            ' EndDocPrinter still run so the job is closed either way.
            Dim ok As Boolean = StartPagePrinter(hPrinter) <> 0 AndAlso WritePrinter(hPrinter, Text, Len(Text), Written) <> 0
            EndPagePrinter(hPrinter)
            ok = EndDocPrinter(hPrinter) <> 0 AndAlso ok
            ClosePrinter(hPrinter)
            Return ok
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts the reader with /t followed by the quoted PDF path and the quoted printer name. It
    ''' then disposes the Process object without waiting, so printing continues in the external
    ''' process after this returns.
    ''' </summary>
    Public Shared Sub PrintPDFFile(ByVal AcrobatReaderApplicationPath As String, ByVal PDFToPrintPath As String, ByVal DefaultPrinterName As String)
        Dim ProcessObject = New Process()
        Dim ProcessStartInfo = New ProcessStartInfo(AcrobatReaderApplicationPath, "/t " & Chr(34) & PDFToPrintPath & Chr(34) & " " & Chr(34) & DefaultPrinterName & Chr(34))
        ProcessObject.StartInfo = ProcessStartInfo
        ProcessObject.Start()
        ProcessObject.Dispose()
    End Sub

End Class
