Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Inventor

    ''' <summary>
    ''' Late-bound COM view of the Inventor Application exposing only three members; each call
    ''' dispatches through IDispatch by the DispId shown, so those numbers must match the running
    ''' object.
    ''' </summary>
    <ComImport, DefaultMember("Type"), Guid("70109AA0-63C1-11D2-B78B-0060B0EC020B"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeIdentifier>
    Public Interface Application

        <DispId(0)>
        ReadOnly Property [Type] As ObjectTypeEnum

        <DispId(50331956)>
        ReadOnly Property SoftwareVersion As <MarshalAs(UnmanagedType.Interface)> SoftwareVersion

        <DispId(50332189)>
        ReadOnly Property LoginUserName As <MarshalAs(UnmanagedType.BStr)> String

    End Interface


End Namespace
