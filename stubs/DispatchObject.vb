' Stand-in for the COM client's data object: the type information that the client's objects
' hand out through IDispatch, made here by reflection over the object's own public properties.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

''' <summary>
''' Base of the stand-in's instrument and fluid set: IDispatch with type information, which is how
''' FileManager.FillPublicProperties finds the properties to copy.
''' </summary>
Public MustInherit Class DispatchObject
    Implements FileManager.IDispatch

    Public Sub GetTypeInfoCount(ByRef pctinfo As UInteger) Implements FileManager.IDispatch.GetTypeInfoCount
        pctinfo = 1
    End Sub

    Public Sub GetTypeInfo(ByVal itinfo As UInteger, ByVal lcid As UInteger, ByRef pptinfo As IntPtr) Implements FileManager.IDispatch.GetTypeInfo
        pptinfo = Marshal.GetComInterfaceForObject(New PropertyTypeInfo(Me.GetType()), GetType(ITypeInfo))
    End Sub

    ''' <summary>
    ''' Describes the public properties of a type: a get function for each readable one, a put
    ''' function for each writable one, both with the property's index as memid.
    ''' </summary>
    Private NotInheritable Class PropertyTypeInfo
        Implements ITypeInfo

        Private Shared ReadOnly VarTypes As New Dictionary(Of Type, VarEnum) From {
            {GetType(Short), VarEnum.VT_I2}, {GetType(Integer), VarEnum.VT_I4}, {GetType(Long), VarEnum.VT_I8},
            {GetType(SByte), VarEnum.VT_I1}, {GetType(Single), VarEnum.VT_R4}, {GetType(Double), VarEnum.VT_R8},
            {GetType(String), VarEnum.VT_BSTR}, {GetType(Boolean), VarEnum.VT_BOOL}}

        Private ReadOnly _properties As Reflection.PropertyInfo()
        Private ReadOnly _functions As New List(Of FUNCDESC)

        Public Sub New(ByVal type As Type)
            _properties = type.GetProperties()
            For memid As Integer = 0 To _properties.Length - 1
                Dim vt As VarEnum = VarEnum.VT_VARIANT
                ' A property type missing from VarTypes, such as Byte or Date, is described as
                ' VT_VARIANT here; a type library gives its own VARTYPE, such as VT_UI1 or
                ' VT_DATE.
                VarTypes.TryGetValue(_properties(memid).PropertyType, vt)
                If _properties(memid).CanRead Then AddFunction(memid, INVOKEKIND.INVOKE_PROPERTYGET, vt)
                If _properties(memid).CanWrite Then AddFunction(memid, INVOKEKIND.INVOKE_PROPERTYPUT, VarEnum.VT_VOID)
            Next
        End Sub

        Private Sub AddFunction(ByVal memid As Integer, ByVal invkind As INVOKEKIND, ByVal vt As VarEnum)
            ' Every function gets cParams 0 and no parameter descriptions; a FUNCDESC from a type
            ' library lists the value parameter that a property put takes.
            Dim funcDesc As New FUNCDESC With {.memid = memid, .invkind = invkind, .funckind = FUNCKIND.FUNC_DISPATCH}
            funcDesc.elemdescFunc.tdesc.vt = CShort(vt)
            _functions.Add(funcDesc)
        End Sub

        Private Shared Function ToPointer(ByVal value As Object) As IntPtr
            Dim pointer As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(value))
            Marshal.StructureToPtr(value, pointer, False)
            Return pointer
        End Function

        Public Sub GetTypeAttr(ByRef ppTypeAttr As IntPtr) Implements ITypeInfo.GetTypeAttr
            ' Only typekind and cFuncs are set, so the guid and sizes stay zero, unlike a TYPEATTR
            ' from a type library, which carries the interface's guid.
            ppTypeAttr = ToPointer(New TYPEATTR With {.typekind = TYPEKIND.TKIND_DISPATCH, .cFuncs = CShort(_functions.Count), .cImplTypes = 0})
        End Sub

        Public Sub GetFuncDesc(ByVal index As Integer, ByRef ppFuncDesc As IntPtr) Implements ITypeInfo.GetFuncDesc
            ppFuncDesc = ToPointer(_functions(index))
        End Sub

        Public Sub GetNames(ByVal memid As Integer, ByVal rgBstrNames() As String, ByVal cMaxNames As Integer, ByRef pcNames As Integer) Implements ITypeInfo.GetNames
            ' This writes one name whatever cMaxNames is, while ITypeInfo.GetNames also returns a
            ' function's parameter names, up to cMaxNames.
            rgBstrNames(0) = _properties(memid).Name
            pcNames = 1
        End Sub

        Public Sub ReleaseTypeAttr(ByVal pTypeAttr As IntPtr) Implements ITypeInfo.ReleaseTypeAttr
            Marshal.FreeCoTaskMem(pTypeAttr)
        End Sub

        Public Sub ReleaseFuncDesc(ByVal pFuncDesc As IntPtr) Implements ITypeInfo.ReleaseFuncDesc
            Marshal.FreeCoTaskMem(pFuncDesc)
        End Sub

        ' FileManager calls none of the members below.
        Public Sub AddressOfMember(ByVal memid As Integer, ByVal invKind As INVOKEKIND, ByRef ppv As IntPtr) Implements ITypeInfo.AddressOfMember
            Throw New NotImplementedException()
        End Sub

        Public Sub CreateInstance(ByVal pUnkOuter As Object, ByRef riid As Guid, ByRef ppvObj As Object) Implements ITypeInfo.CreateInstance
            Throw New NotImplementedException()
        End Sub

        Public Sub GetContainingTypeLib(ByRef ppTLB As ITypeLib, ByRef pIndex As Integer) Implements ITypeInfo.GetContainingTypeLib
            Throw New NotImplementedException()
        End Sub

        Public Sub GetDllEntry(ByVal memid As Integer, ByVal invKind As INVOKEKIND, ByVal pBstrDllName As IntPtr, ByVal pBstrName As IntPtr, ByVal pwOrdinal As IntPtr) Implements ITypeInfo.GetDllEntry
            Throw New NotImplementedException()
        End Sub

        Public Sub GetDocumentation(ByVal index As Integer, ByRef strName As String, ByRef strDocString As String, ByRef dwHelpContext As Integer, ByRef strHelpFile As String) Implements ITypeInfo.GetDocumentation
            Throw New NotImplementedException()
        End Sub

        Public Sub GetIDsOfNames(ByVal rgszNames() As String, ByVal cNames As Integer, ByVal pMemId() As Integer) Implements ITypeInfo.GetIDsOfNames
            Throw New NotImplementedException()
        End Sub

        Public Sub GetImplTypeFlags(ByVal index As Integer, ByRef pImplTypeFlags As IMPLTYPEFLAGS) Implements ITypeInfo.GetImplTypeFlags
            Throw New NotImplementedException()
        End Sub

        Public Sub GetMops(ByVal memid As Integer, ByRef pBstrMops As String) Implements ITypeInfo.GetMops
            Throw New NotImplementedException()
        End Sub

        Public Sub GetRefTypeInfo(ByVal hRef As Integer, ByRef ppTI As ITypeInfo) Implements ITypeInfo.GetRefTypeInfo
            Throw New NotImplementedException()
        End Sub

        Public Sub GetRefTypeOfImplType(ByVal index As Integer, ByRef href As Integer) Implements ITypeInfo.GetRefTypeOfImplType
            Throw New NotImplementedException()
        End Sub

        Public Sub GetTypeComp(ByRef ppTComp As ITypeComp) Implements ITypeInfo.GetTypeComp
            Throw New NotImplementedException()
        End Sub

        Public Sub GetVarDesc(ByVal index As Integer, ByRef ppVarDesc As IntPtr) Implements ITypeInfo.GetVarDesc
            Throw New NotImplementedException()
        End Sub

        Public Sub Invoke(ByVal pvInstance As Object, ByVal memid As Integer, ByVal wFlags As Short, ByRef pDispParams As DISPPARAMS, ByVal pVarResult As IntPtr, ByVal pExcepInfo As IntPtr, ByRef puArgErr As Integer) Implements ITypeInfo.Invoke
            Throw New NotImplementedException()
        End Sub

        Public Sub ReleaseVarDesc(ByVal pVarDesc As IntPtr) Implements ITypeInfo.ReleaseVarDesc
            Throw New NotImplementedException()
        End Sub
    End Class
End Class
