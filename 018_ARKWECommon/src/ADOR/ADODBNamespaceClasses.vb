Imports ARKWECommon
Namespace Global.ADOR
''' <summary>
''' The GUID must match the COM Fields interface. TypeIdentifier lets this local declaration stand
''' in for the embedded interop type, with no reference to the interop assembly.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000564-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Fields
    Inherits Fields20

    <System.Runtime.InteropServices.DispIdAttribute(1)> _
    Shadows ReadOnly Property Count() As Integer

    ''' <summary>
    ''' DispId -4 is the COM new-enum member. The custom marshaler turns the COM enumerator into an
    ''' IEnumerator, so For Each works over the fields.
    ''' </summary>
    <System.Runtime.InteropServices.DispIdAttribute(-4)> _
    Shadows Function GetEnumerator() As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType:="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")> System.Collections.IEnumerator

    ''' <summary>
    ''' DispId 0 makes Item the default member. Index is a variant, so a field can be looked up by
    ''' name or ordinal.
    ''' </summary>
    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Shadows Default ReadOnly Property Item(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Field
End Interface

<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000506-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Fields15
    Inherits _Collection

    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Default ReadOnly Property Item(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Field
End Interface

<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("0000054D-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Fields20
    Inherits Fields15

    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Shadows Default ReadOnly Property Item(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Field
End Interface

''' <summary>
''' DefaultMember Value matches the COM default property, so a late-bound field reads as its value.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000569-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute(), _
 System.Reflection.DefaultMemberAttribute("Value")> _
Public Interface Field
    Inherits Field20

    ''' <summary>
    ''' COM calls this member by dispatch id 1100, so the id must not change.
    ''' </summary>
    <System.Runtime.InteropServices.DispIdAttribute(1100)> _
    ReadOnly Property Name() As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> String

    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Shadows Property Value() As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> Object

End Interface

<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("0000054C-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute(), _
 System.Reflection.DefaultMemberAttribute("Value")> _
Public Interface Field20
    Inherits _ADO

    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Property Value() As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> Object

End Interface

''' <summary>
''' Base of the ADO collections: the item count.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000512-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface _Collection
    <System.Runtime.InteropServices.DispIdAttribute(1)> _
    ReadOnly Property Count() As Integer
End Interface

''' <summary>
''' Base of the ADO objects; nothing of it is called here.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000534-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface _ADO
End Interface

''' <summary>
''' The recordset as the exports read it: its Fields, EOF and MoveNext.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000556-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Recordset
    Inherits _ADO

    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    ReadOnly Property Fields() As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Fields

    <System.Runtime.InteropServices.DispIdAttribute(1006)> _
    ReadOnly Property EOF() As Boolean

    <System.Runtime.InteropServices.DispIdAttribute(1018)> _
    Sub MoveNext()
End Interface

End Namespace
Namespace Global.ActiveDs

#Region "COM interop"
    ''' <summary>
    ''' The 64-bit value is HighPart * 2^32 plus LowPart read as unsigned. LowPart is signed here,
    ''' so add 2^32 when it is negative. For example, HighPart 1 and LowPart -1 give 4294967296 +
    ''' 4294967295 = 8589934591.
    ''' </summary>
    <System.Runtime.InteropServices.ComImportAttribute(), _
     System.Runtime.InteropServices.GuidAttribute("9068270B-0939-11D1-8BE1-00C04FD8D503"), _
     System.Runtime.InteropServices.TypeIdentifierAttribute()> _
    Public Interface IADsLargeInteger
        <System.Runtime.InteropServices.DispId(2)> _
        Property HighPart() As Int32
        <System.Runtime.InteropServices.DispId(3)> _
        Property LowPart() As Int32
    End Interface
#End Region


End Namespace
