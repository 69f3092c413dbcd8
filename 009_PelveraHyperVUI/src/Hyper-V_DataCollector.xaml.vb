' Declares the DataCollector window along with managed mirrors of the Windows Credential Manager
' persistence values, credential types and credential record. The record can then be passed to and
' from native credential calls.
Imports System.Security
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports Pelvera.Windows.Application.UI
Imports System.Runtime.InteropServices.ComTypes
Imports Pelvera.UI.Controls
Imports Pelvera.Hyper_V.Management

Partial Public Class DataCollector
    Inherits System.Windows.Window

#Region "Declarations"
    Private NameHyperVHost As String
#End Region

#Region "Inner Classes"
    Private Enum CredentialPersist As UInteger
        Session = 1UI
        LocalMachine = 2UI
        Enterprise = 3UI
    End Enum

    Public Enum CredentialType As Integer
        Generic = 1
        DomainPassword = 2
        DomainCertificate = 3
        DomainVisiblePassword = 4
        GenericCertificate = 5
        DomainExtended = 6
        Maximum = 7
        ''' <summary>
        ''' Derived from Maximum, so it equals 7 + 1000 = 1007.
        ''' </summary>
        MaximumEx = Maximum + 1000
    End Enum

    ''' <summary>
    ''' Sequential layout makes the field order here the native field order, so fields must not be
    ''' reordered, added or retyped. The string fields are raw IntPtr pointers that need separate
    ''' marshaling.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure CREDENTIALS
        Public Flags As UInt32
        Public Type As CredentialType
        Public TargetName As IntPtr
        Public Comment As IntPtr
        Public LastWritten As System.Runtime.InteropServices.ComTypes.FILETIME
        Public CredentialBlobSize As UInt32
        Public CredentialBlob As IntPtr
        ''' <summary>
        ''' This is a raw UInt32 rather than CredentialPersist, so callers must cast the persistence
        ''' value when filling it in.
        ''' </summary>
        Public Persist As UInt32
        Public AttributeCount As UInt32
        Public Attributes As IntPtr
        Public TargetAlias As IntPtr
        Public UserName As IntPtr
    End Structure
#End Region

End Class
