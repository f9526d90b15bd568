' Exposes the script control's COM interface to managed code, so a caller can pick a script
' language, hand objects to scripts, execute statements and call script procedures by name. Each
' gap method reserves the vtable slots of members that are not declared, so every declared member
' sits at its real slot; the member order must not change.
Imports IVMB_Replay
Namespace Global.MSScriptControl
    ''' <summary>
    ''' ComImport with TypeIdentifier matches this interface to the COM one by its GUID rather than
    ''' by assembly.
    ''' </summary>
    <System.Runtime.InteropServices.ComImport()>
    <System.Runtime.InteropServices.TypeIdentifier()>
    <System.Runtime.InteropServices.Guid("0E59F1D3-1FBE-11D0-8FF2-00A0D10038BC")>
    Public Interface IScriptControl
        <System.Runtime.InteropServices.DispId(1500)>
        Property Language As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> String
        ' State, SitehWnd, Timeout, AllowUI, UseSafeSubset (get and put), Modules, Error,
        ' CodeObject, Procedures and _AboutBox.
        Sub _VtblGap1_15()
        ''' <summary>
        ''' AddMembers defaults to False, so scripts reach the object's members only through Name.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(2500)>
        Sub AddObject(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Name As String, <System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.IDispatch)> ByVal [Object] As Object, <System.Runtime.InteropServices.InAttribute()> Optional ByVal AddMembers As Boolean = False)
        ' Reset, AddCode and Eval.
        Sub _VtblGap2_3()
        ''' <summary>
        ''' Runs a statement for its effects and returns nothing.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(2002)>
        Sub ExecuteStatement(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal Statement As String)
        ''' <summary>
        ''' Parameters travels ByRef as an object array, and the result comes back as a VARIANT.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(2003)>
        Function Run(<System.Runtime.InteropServices.InAttribute(), System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)> ByVal ProcedureName As String, <System.Runtime.InteropServices.InAttribute()> ByRef Parameters As Object()) As <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)> Object
    End Interface
End Namespace
