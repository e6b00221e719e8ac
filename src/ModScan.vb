''' <summary>
''' Wraps EZTW32.DLL TWAIN calls. IsScannerAvailable treats any nonzero result as true,
''' SelectScanner treats only zero as success, and ScanToFile returns the raw acquisition code for
''' the given window handle and file path.
''' </summary>
Module ModScan

    ' ===== TWAIN APIs =====
    Public Declare Function TWAIN_AcquireToFilename Lib "EZTW32.DLL" (ByVal hwndApp As IntPtr, ByVal bmpFileName As String) As Integer

    Public Declare Function TWAIN_SelectImageSource Lib "EZTW32.DLL" (ByVal hwndApp As IntPtr) As Integer

    Public Declare Function TWAIN_IsAvailable Lib "EZTW32.DLL" () As Integer

    Public Function IsScannerAvailable() As Boolean
        Return TWAIN_IsAvailable() <> 0
    End Function

    Public Function SelectScanner(ByVal hwnd As IntPtr) As Boolean
        Return TWAIN_SelectImageSource(hwnd) = 0
    End Function

    Public Function ScanToFile(ByVal hwnd As IntPtr, ByVal tempFile As String) As Integer
        Return TWAIN_AcquireToFilename(hwnd, tempFile)
    End Function

End Module
