Imports System.Runtime.InteropServices

Namespace Global.Shell32
''' <summary>
''' Plain stand-in for the Windows shell's IShellLinkDual interface, the base of IShellLinkDual2.
''' There is no Windows shell here and no job calls its members, so it declares none.
''' </summary>
<ComImport, Guid("88A05C00-F000-11CE-8350-444553540000")>
Public Interface IShellLinkDual
End Interface
End Namespace
