' Declares a COM-imported interface holding one directory object's four string properties, each
' marshalled as a BSTR under dispatch IDs 1 to 4.
Imports Fenrirex.MMC
Imports System.Runtime.InteropServices

Namespace Global.ADObjectSelect2Lib

<ComImport>
<Guid("71D11196-76ED-49B7-BA10-112FE758B784")>
Public interface IADObjectInfo

	<DispId(1)>
	Property Name As <MarshalAs(UnmanagedType.BStr)> String

	''' <summary>
	''' Class is bracketed because it is a Visual Basic keyword.
	''' </summary>
	<DispId(2)>
	Property [Class] As <MarshalAs(UnmanagedType.BStr)> String

	<DispId(3)>
	Property ADPath As <MarshalAs(UnmanagedType.BStr)> String

	<DispId(4)>
	Property UPN As <MarshalAs(UnmanagedType.BStr)> String

End Interface

End Namespace
