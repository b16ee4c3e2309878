' A stand-in for SQL Server for this project's own code: the Windows (SSPI) login. The client's
' LOGIN7 carries a Kerberos/SPNEGO token for MSSQLSvc/<host>; MIT GSSAPI checks it against the
' service keytab the realm script made (KRB5_KTNAME) and names the user, whose PostgreSQL role
' (the part before "@") the session then works as.
Imports System.Runtime.InteropServices

Module Sspi
    <StructLayout(LayoutKind.Sequential)>
    Structure GssBuffer
        Public Length As UIntPtr
        Public Value As IntPtr
    End Structure

    Const Lib_ As String = "libgssapi_krb5.so.2"
    <DllImport(Lib_)> Private Function gss_accept_sec_context(ByRef Minor As UInteger, ByRef Context As IntPtr, ByVal Cred As IntPtr,
            ByRef Input As GssBuffer, ByVal Bindings As IntPtr, ByRef Source As IntPtr, ByVal Mech As IntPtr, ByRef Output As GssBuffer,
            ByVal Flags As IntPtr, ByVal Time As IntPtr, ByVal Delegated As IntPtr) As UInteger
    End Function
    <DllImport(Lib_)> Private Function gss_display_name(ByRef Minor As UInteger, ByVal Name As IntPtr, ByRef Output As GssBuffer, ByVal Type As IntPtr) As UInteger
    End Function
    <DllImport(Lib_)> Private Function gss_release_buffer(ByRef Minor As UInteger, ByRef Buffer As GssBuffer) As UInteger
    End Function
    <DllImport(Lib_)> Private Function gss_release_name(ByRef Minor As UInteger, ByRef Name As IntPtr) As UInteger
    End Function
    <DllImport(Lib_)> Private Function gss_delete_sec_context(ByRef Minor As UInteger, ByRef Context As IntPtr, ByVal Output As IntPtr) As UInteger
    End Function

    ''' <summary>The role of the user the token names, or Nothing when GSSAPI does not accept it.</summary>
    Public Function Accept(ByVal Token As Byte()) As String
        Dim minor As UInteger
        Dim ctx As IntPtr = IntPtr.Zero
        Dim source As IntPtr = IntPtr.Zero
        Dim output As New GssBuffer
        Dim input As New GssBuffer With {.Length = CType(Token.Length, UIntPtr), .Value = Marshal.AllocHGlobal(Token.Length)}
        Try
            Marshal.Copy(Token, 0, input.Value, Token.Length)
            If gss_accept_sec_context(minor, ctx, IntPtr.Zero, input, IntPtr.Zero, source, IntPtr.Zero, output, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) <> 0 Then Return Nothing
            Dim name As New GssBuffer
            If gss_display_name(minor, source, name, IntPtr.Zero) <> 0 Then Return Nothing
            Dim user As String = Marshal.PtrToStringAnsi(name.Value, CInt(name.Length.ToUInt32()))
            gss_release_buffer(minor, name)
            Return user.Split("@"c)(0)
        Finally
            Marshal.FreeHGlobal(input.Value)
            If output.Value <> IntPtr.Zero Then gss_release_buffer(minor, output)
            If source <> IntPtr.Zero Then gss_release_name(minor, source)
            If ctx <> IntPtr.Zero Then gss_delete_sec_context(minor, ctx, IntPtr.Zero)
        End Try
    End Function
End Module
