Imports System.Runtime.InteropServices

''' <summary>
''' The Windows calls the program makes. The message numbers are constants, so loading this class
''' calls nothing.
''' </summary>
Friend NotInheritable Class NativeMethods

    Friend Shared ReadOnly HWND_BROADCAST As New IntPtr(&HFFFF)
    Friend Const WM_APP As UInteger = &H8000UI
    Friend Const WM_SHOWME As UInteger = WM_APP + 1UI
    Friend Const WM_SHUTDOWN As UInteger = WM_APP + 2UI
    Friend Const BCM_SETSHIELD As UInteger = &H160CUI

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Friend Shared Function CreateMutex(ByVal lpMutexAttributes As IntPtr, ByVal bInitialOwner As Boolean, ByVal lpName As String) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="PostMessageW", SetLastError:=True)>
    Private Shared Function PostMessageW(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Posts a Windows message; False when it could not be posted, as where there is no user32
    ''' (Mono on Linux, which maps user32 to a library without PostMessageW).
    ''' </summary>
    Friend Shared Function PostMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
        Try
            Return PostMessageW(hWnd, msg, wParam, lParam)
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        End Try
    End Function

End Class
