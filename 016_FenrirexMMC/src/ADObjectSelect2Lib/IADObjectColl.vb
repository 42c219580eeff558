' Declares a COM-imported collection of ADObjectInfo entries, read by integer index or walked with
' For Each.
Imports Fenrirex.MMC
Imports System.Collections
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Global.ADObjectSelect2Lib
<ComImport>
<Guid("EEC4A2EE-A1EC-4A45-AAFC-218051CFC297")>
<DefaultMember("Item")>
Public interface IADObjectColl
	Inherits IEnumerable

	''' <summary>
	''' Dispatch ID 0 is the COM default member, matching DefaultMember, so coll(i) calls Item.
	''' </summary>
	<DispId(0)>
	Function Item(<[In]> byval index As Integer) As <MarshalAs(UnmanagedType.Interface)> ADObjectInfo

	''' <summary>
	''' Dispatch ID -4 is COM's enumerator ID; the marshaler wraps the returned IEnumVARIANT as an
	''' IEnumerator, shadowing IEnumerable's method.
	''' </summary>
	<DispId(-4)>
	Shadows Function GetEnumerator() As <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> IEnumerator

End Interface

End Namespace
