' Local COM interface definitions for ADO field collections and the Active Directory large-integer
' type. Because each one carries the library's GUID and TypeIdentifier, .NET treats it as the same
' type as the library interface, so no interop assembly is needed. Fields20 inherits Fields15,
' which inherits _Collection, so one reference gives both Count and the indexed Item that returns
' a Field.
Imports ARKWECommon
Namespace Global.ADOR
''' <summary>
''' The inheritance order and GUIDs must match the type library, or type equivalence and the call
''' slots will not line up.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("00000506-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Fields15
    Inherits _Collection

    ''' <summary>
    ''' Dispatch id 0 makes this the default member, so fields(x) calls it. The index travels as a
    ''' VARIANT, so either a position or a field name can be passed.
    ''' </summary>
    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Default ReadOnly Property Item(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Field
End Interface

<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("0000054D-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute()> _
Public Interface Fields20
    Inherits Fields15

    ''' <summary>
    ''' Shadows redeclares the inherited Item, so a default-property call on a Fields20 reference
    ''' resolves to one member rather than two.
    ''' </summary>
    <System.Runtime.InteropServices.DispIdAttribute(0)> _
    Shadows Default ReadOnly Property Item(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> ByVal Index As Object) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)> Field
End Interface

<System.Runtime.InteropServices.ComImportAttribute(), _
 System.Runtime.InteropServices.GuidAttribute("0000054C-0000-0010-8000-00AA006D2EA4"), _
 System.Runtime.InteropServices.TypeIdentifierAttribute(), _
 System.Reflection.DefaultMemberAttribute("Value")> _
Public Interface Field20
    Inherits _ADO

    ''' <summary>
    ''' As dispatch id 0 and the DefaultMember, Value is what a bare field reference reads. A
    ''' database NULL comes back through the VARIANT as DBNull.
    ''' </summary>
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
    ''' <summary>
    ''' Count is the number of items the collection holds.
    ''' </summary>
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
        ''' <summary>
        ''' HighPart is the upper 32 bits, read through dispatch id 2.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(2)> _
        Property HighPart() As Int32
        ''' <summary>
        ''' For example, HighPart 0 and LowPart -2 give 4294967294.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(3)> _
        Property LowPart() As Int32
    End Interface
#End Region


End Namespace
