''' <summary>
''' Unmanaged memory from the local heap of coredll, for the buffers that the driver and the shell
''' read through pointers.
''' </summary>
Public Class Memory

    Private Const LMEM_ZEROINIT As Integer = &H40

    <DllImport("coredll", SetLastError:=True)> _
    Private Shared Function LocalAlloc(ByVal uFlags As Integer, ByVal uBytes As Integer) As IntPtr
    End Function

    <DllImport("coredll", SetLastError:=True)> _
    Private Shared Function LocalFree(ByVal hMem As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Returns a zeroed block of size bytes, released with FreeHLocal.
    ''' </summary>
    Public Shared Function AllocHLocal(ByVal size As Integer) As IntPtr
        Return LocalAlloc(LMEM_ZEROINIT, size)
    End Function

    Public Shared Sub FreeHLocal(ByVal ptr As IntPtr)
        LocalFree(ptr)
    End Sub

    ''' <summary>
    ''' Copies s as NUL-terminated UTF-16 into a new block, released with FreeHLocal.
    ''' </summary>
    Public Shared Function StringToHLocalUni(ByVal s As String) As IntPtr
        Dim chars As Char() = (s & ChrW(0)).ToCharArray()
        Dim ptr As IntPtr = AllocHLocal(chars.Length * 2)
        Marshal.Copy(chars, 0, ptr, chars.Length)
        Return ptr
    End Function

End Class
