' Declares a COM interface for a shell link object that exposes its path, description, working
' directory and arguments as properties, plus a Save call, each bound to a fixed dispatch id.
Option Strict On
Option Explicit On
Imports Common
Imports System.Runtime.InteropServices

Namespace Global.Shell32
<ComImport, Guid("317EE249-F12E-11D2-B1E4-00C04F8EEB3E")> _
Public Interface IShellLinkDual2
    Inherits IShellLinkDual
    <DispId(&H60020000)> Property Path As String
    <DispId(&H60020002)> Property Description As String
    <DispId(&H60020004)> Property WorkingDirectory As String
    <DispId(&H60020006)> Property Arguments As String
    ''' <summary>
    ''' vWhere is marshalled as a VARIANT and marked optional, so a caller may leave it out.
    ''' </summary>
    <DispId(&H6002000F)> Sub Save(<[In](), [Optional], MarshalAs(UnmanagedType.Struct)> vWhere As Object)

End Interface
End Namespace
