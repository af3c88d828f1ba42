Imports System.Runtime.InteropServices

Module Module1
    ''' <summary>
    ''' The terminal's local heap (coredll's LocalAlloc and LocalFree). Its pointers fit in 32 bits.
    ''' </summary>
    Public Class Memory
        ''' <summary>
        ''' LPTR asks LocalAlloc for fixed, zero-filled memory, so the returned handle can be used
        ''' directly as a pointer.
        ''' </summary>
        Private Const LPTR As Integer = &H40

        Private Declare Function LocalAlloc Lib "coredll" (ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
        Private Declare Function LocalFree Lib "coredll" (ByVal hMem As IntPtr) As IntPtr

        ''' <summary>
        ''' Returns IntPtr.Zero when the heap cannot supply size bytes, so callers must check the
        ''' result.
        ''' </summary>
        Public Shared Function AllocHLocal(ByVal size As Integer) As IntPtr
            Return LocalAlloc(LPTR, size)
        End Function

        ''' <summary>
        ''' Each pointer from AllocHLocal or StringToHLocalUni must be freed here exactly once;
        ''' LocalFree's return value is ignored.
        ''' </summary>
        Public Shared Sub FreeHLocal(ByVal hLocal As IntPtr)
            LocalFree(hLocal)
        End Sub

        'NUL終端のUTF-16文字列をコピーする
        Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
            Dim chars() As Char = (s & vbNullChar).ToCharArray()
            ' For "ab" the array holds three chars, including the NUL, so 6 bytes are allocated.
            Dim ptr As IntPtr = AllocHLocal(chars.Length * 2)
            If ptr <> IntPtr.Zero Then
                ' Marshal.Copy counts in chars, not bytes.
                Marshal.Copy(chars, 0, ptr, chars.Length)
            End If
            Return ptr
        End Function
    End Class
End Module
