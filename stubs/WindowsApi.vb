' Stand-in for the maker's Prinovan.WindowsApi library, which is not here: only the members that
' the library and the program call, doing the work through the .NET Framework and shell32.
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Namespace Prinovan.WindowsApi

    Public Class NativeSecurity

        Public Class SecurityPrincipalInfo
            Public Property Domain As String
            Public Property Name As String
        End Class

        ''' <summary>
        ''' Looks the account up and splits DOMAIN\Name; a name without a domain leaves Domain empty.
        ''' Throws when the SID can't be looked up.
        ''' </summary>
        Public Shared Function TranslateSidToPrincipal(Sid As SecurityIdentifier) As SecurityPrincipalInfo
            Dim Account As String = Sid.Translate(GetType(NTAccount)).Value
            Dim Slash As Integer = Account.IndexOf("\"c)
            If Slash < 0 Then
                Return New SecurityPrincipalInfo With {.Domain = String.Empty, .Name = Account}
            End If
            Return New SecurityPrincipalInfo With {.Domain = Account.Substring(0, Slash), .Name = Account.Substring(Slash + 1)}
        End Function

    End Class

    Public Class NativeFileSystem

        Private Const SHOP_FILEPATH As Integer = 2

        <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function SHObjectProperties(hwnd As IntPtr, shopObjectType As Integer, pszObjectName As String, pszPropertyPage As String) As Boolean
        End Function

        ''' <summary>
        ''' Opens the Windows shell's properties sheet for the file; throws when that fails.
        ''' </summary>
        Public Shared Sub ShowExplorerProperties(FilePath As String)
            If Not SHObjectProperties(IntPtr.Zero, SHOP_FILEPATH, FilePath, Nothing) Then
                Throw New ApplicationException("The shell could not open the properties window for " & FilePath)
            End If
        End Sub

    End Class

End Namespace
