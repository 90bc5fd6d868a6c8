/*
 * Declares the .NET view of a COM library for logins, runtime sessions and batches, so managed
 * code can call that library through the types here. A caller creates the login object (new
 * Login() resolves to LoginClass), validates a user and reads RuntimeSession. The session's
 * members create or fetch Batch objects and return batch, field-name and field-value collections
 * that foreach can walk. Each interface is matched by its GUID and each member by its DispId, and
 * on the dual interfaces the declared member order also fixes the vtable, so changing any of these
 * breaks calls into the existing COM object. Sessions also raise a BatchAvailable event, and the
 * enums supply the state and filter values those calls take.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ACDB
{

	#pragma warning disable 1591

	    /// <summary>
	    /// TypeLibType marks a dispatchable, dual, hidden interface; methods are called
	    /// through the listed DispIds, so each DispId must stay as it is or the call reaches a
	    /// different member.
	    /// </summary>
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [Guid("4EC787E4-6874-4C1A-B263-3B4C2C31A9CA")]
	    [ComImport()]
	    public interface _Batch
	    {
	        /// <summary>
	        /// First vtable slot of _Batch: inserting a member above BatchClose moves BatchClose
	        /// and every later member one slot down, so early-bound callers would reach the wrong
	        /// method even with all DispIds unchanged.
	        /// </summary>
	        [DispId(1610809362)]
	        void BatchOpen([In()] int lRequestingProcessId);
	        [DispId(1610809366)]
	        void BatchClose([In()] DorvolinDbState eNewState, [In()] DorvolinDbQueue eQueue, [In()] int lErrorCode, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strErrorText);
	        /// <summary>
	        /// Only the runtime file name is required; when the setup file name is omitted, C#
	        /// sends the empty string given as its default.
	        /// </summary>
	        [DispId(1610809367)]
	        void XMLExport([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLSetupFileName = "");
	        /// <summary>
	        /// Exports from lFirstDoc; lLastDoc sends -1 when omitted, so XMLExportDocuments(path,
	        /// 3) passes 3 and -1.
	        /// </summary>
	        [DispId(1610809368)]
	        void XMLExportDocuments([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In()] int lFirstDoc, [In()] int lLastDoc = -1);
	        /// <summary>
	        /// Unlike XMLExport, the setup file name here is marked Optional but has no default
	        /// value in this declaration.
	        /// </summary>
	        [DispId(1610809369)]
	        void XMLExportBatchOnly([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY), Optional()] string strXMLSetupFileName);
	        [DispId(1610809370)]
	        void XMLImport([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName);
	        /// <summary>
	        /// Both bounds default to -1, so XMLImportDocuments(path) sends -1 for the first and
	        /// for the last document.
	        /// </summary>
	        [DispId(1610809371)]
	        void XMLImportDocuments([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In()] int lFirstDoc = -1, [In()] int lLastDoc = -1);
	        [DispId(1610809372)]
	        void XMLImportBatchOnly([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName);
	        /// <summary>
	        /// Both collections are in/out by reference, so the COM object may replace the caller's
	        /// references. Because the interface is ComImport, C# lets a caller omit them or pass
	        /// them without ref through a temporary, and anything written back is then dropped.
	        /// </summary>
	        [DispId(1610809373)]
	        bool ValidityCheck([In(), Out(), IDispatchConstant(), Optional(), MarshalAs(UnmanagedType.Interface)] ref VBA.Collection oErrorCollection, [In(), Out(), IDispatchConstant(), Optional(), MarshalAs(UnmanagedType.Interface)] ref VBA.Collection oWarningCollection);
	        [DispId(1610809374)]
	        void Refresh();
	        [DispId(1610809375)]
	        void BatchDelete();
	        /// <summary>
	        /// Returns a 16-bit short, so the result lies between -32768 and 32767;
	        /// GenerateDocumentUniqueID2 below returns a 32-bit int.
	        /// </summary>
	        [DispId(1610809384)]
	        short GenerateDocumentUniqueID();
	        /// <summary>
	        /// A COM property getter that takes an argument, written as a method because a C#
	        /// property other than an indexer cannot take parameters; it has no setter here.
	        /// </summary>
	        [DispId(1745027114)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_BitonalImageFile([In()] int lImageID);
	        /// <summary>
	        /// Same pattern with the extension as a second argument; declared after
	        /// get_BitonalImageFile, so its vtable slot comes later although its DispId is lower.
	        /// </summary>
	        [DispId(1745027113)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_ImageFileWithExt([In()] int lImageID, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strExt);
	        /// <summary>
	        /// 32-bit counterpart of GenerateDocumentUniqueID, declared much later, so its slot
	        /// sits after the image getters.
	        /// </summary>
	        [DispId(1610809395)]
	        int GenerateDocumentUniqueID2();
	        /// <summary>
	        /// get_ and set_CustomStorageString share DispId 1745027124, making them the getter and
	        /// setter of one COM property keyed by strName; the name goes by reference in both, so
	        /// the caller supplies a variable or relies on C#'s ref omission for ComImport calls.
	        /// </summary>
	        [DispId(1745027124)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_CustomStorageString([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strName);
	        /// <summary>
	        /// The value to store comes last in p1, after the name, and is also passed by reference
	        /// and in/out.
	        /// </summary>
	        [DispId(1745027124)]
	        void set_CustomStorageString([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strName, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string p1);
	        /// <summary>
	        /// lHints is in/out, so the call may write a value back into the caller's variable; the
	        /// result is typed as the member-less DBLiteOpt.ACDataElement.
	        /// </summary>
	        [DispId(1610809415)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        DBLiteOpt.ACDataElement ExtractSetupACDataElement([In(), Out()] ref int lHints);
	        /// <summary>
	        /// Runtime counterpart of ExtractSetupACDataElement, with the same in/out hints
	        /// argument and return type.
	        /// </summary>
	        [DispId(1610809416)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        DBLiteOpt.ACDataElement ExtractRuntimeACDataElement([In(), Out()] ref int lHints);
	        /// <summary>
	        /// Takes the module ID by reference and returns the folder as a string.
	        /// </summary>
	        [DispId(1610809425)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string CustomPublishedDataFolder([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strModuleID);
	        /// <summary>
	        /// strBatchName is optional and in/out, so the object may write a name back; the child
	        /// comes back as a Batch, so every member of this interface applies to it.
	        /// </summary>
	        [DispId(1610809448)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreate([In(), Out(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strBatchName);
	        /// <summary>
	        /// Takes only a module ID and the new state, without the queue, error code and text
	        /// that BatchClose takes.
	        /// </summary>
	        [DispId(1610809449)]
	        void BatchCloseWithModuleID([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strModuleID, [In()] DorvolinDbState eNewState);
	        /// <summary>
	        /// Batch class name is required; the batch name is optional and passed by value, unlike
	        /// the by-reference name of ChildBatchCreate.
	        /// </summary>
	        [DispId(1610809472)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreateWithBatchClass([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchClassName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchName);
	        /// <summary>
	        /// Adds an optional GUID string after the arguments of ChildBatchCreateWithBatchClass.
	        /// </summary>
	        [DispId(1610809482)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreateWithBatchClass2([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchClassName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strGUID);
	        /// <summary>
	        /// Adds an optional GUID string to ChildBatchCreate, keeping the batch name in/out by
	        /// reference.
	        /// </summary>
	        [DispId(1610809483)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreate2([In(), Out(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strBatchName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strGUID);
	    }

	    /// <summary>
	    /// Batch collection; it extends IEnumerable so foreach walks it through the GetEnumerator
	    /// declared below.
	    /// </summary>
	    [Guid("C49DF777-F12D-11D3-A41D-009027253C28")]
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [ComImport()]
	    public interface _BatchCollection : System.Collections.IEnumerable
	    {
	        /// <summary>
	        /// All four arguments are in/out by reference; bUserFilter sends true when omitted.
	        /// _RuntimeSession.get_BatchCollection takes the same four settings by value.
	        /// </summary>
	        [DispId(1610809349)]
	        void Refresh([In(), Out()] ref DorvolinDbFilter eFilterOptions, [In(), Out()] ref int lProcessID, [In(), Out()] ref DorvolinDbState eStates, [In(), Out(), Optional(), DefaultParameterValue(true)] ref bool bUserFilter);
	        /// <summary>
	        /// The result is a VARIANT mapped to object, so the caller casts or inspects it.
	        /// </summary>
	        [DispId(1610809350)]
	        [return: MarshalAs(UnmanagedType.Struct)]
	        object Add([In(), MarshalAs(UnmanagedType.Interface)] Batch oBatch);
	        /// <summary>
	        /// vntIndexKey is marshaled as a VARIANT and passed by value, so any value that
	        /// converts to a VARIANT fits.
	        /// </summary>
	        [DispId(1610809352)]
	        void Remove([In(), MarshalAs(UnmanagedType.Struct)] object vntIndexKey);
	        /// <summary>
	        /// DispId -4 is DISPID_NEWENUM; the custom marshaler turns the IEnumVARIANT the object
	        /// returns into an IEnumerator, and new hides IEnumerable.GetEnumerator so foreach
	        /// binds to this member.
	        /// </summary>
	        [DispId(-4)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    /// <summary>
	    /// Field-name collection, enumerated like _BatchCollection and refreshed with only the
	    /// optional user-filter flag, which sends true when omitted.
	    /// </summary>
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [Guid("33FC4548-3160-49D9-A92E-9A7687B98427")]
	    [ComImport()]
	    public interface _BatchFieldNamesCollection : System.Collections.IEnumerable
	    {
	        [DispId(1610809348)]
	        void Refresh([In(), Out(), Optional(), DefaultParameterValue(true)] ref bool bUserFilter);
	        [DispId(-4)]
	        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [Guid("F82FCD13-2639-4489-9F14-AD2D4397EBD6")]
	    [ComImport()]
	    public interface _BatchFieldValuesCollection : System.Collections.IEnumerable
	    {
	        /// <summary>
	        /// Here Refresh takes a field name by value instead of the user-filter flag the other
	        /// collections take.
	        /// </summary>
	        [DispId(1610809348)]
	        void Refresh([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strFieldName);
	        [DispId(-4)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [Guid("1436CAA4-EA03-4DEC-BF75-490B7271147C")]
	    [ComImport()]
	    public interface _Login
	    {
	        /// <summary>
	        /// Both arguments default to the empty string, so Login() sends two empty strings.
	        /// </summary>
	        [DispId(1610809351)]
	        void Login([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes1 = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes2 = "");
	        /// <summary>
	        /// Only strUniqueID is required; ValidateUser(id) sends true for bShowDlg and empty
	        /// strings for the user ID and the password.
	        /// </summary>
	        [DispId(1610809352)]
	        void ValidateUser([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUniqueID, [In()] bool bShowDlg = true, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUserID = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strPwd = "");
	        /// <summary>
	        /// Seven in/out parameters, so the object may change any of them, codes and text
	        /// included; bRaise sends false when omitted.
	        /// </summary>
	        [DispId(1610809353)]
	        void LogError([In(), Out()] ref int lErrCode1, [In(), Out()] ref int lErrCode2, [In(), Out()] ref int lErrCode3, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strSource, [In(), Out()] ref int lLineNum, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strDesc, [In(), Out(), Optional(), DefaultParameterValue(false)] ref bool bRaise);
	        /// <summary>
	        /// Getter and setter share DispId 1745027083; the setter takes the flag by reference,
	        /// so a bool literal needs C#'s COM ref omission.
	        /// </summary>
	        [DispId(1745027083)]
	        bool get_EnableSecurityBoost();
	        [DispId(1745027083)]
	        void set_EnableSecurityBoost([In(), Out()] ref bool p0);
	        [DispId(1610809359)]
	        void Logout();
	    }

	    /// <summary>
	    /// Second login interface under its own GUID; it repeats _Login's members under other
	    /// DispIds, e.g. Login is 1610809353 here and 1610809351 in _Login, so a DispId from one
	    /// does not reach the same member on the other.
	    /// </summary>
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    [Guid("F3AF747A-F42F-44A8-B5D6-E3219D72D165")]
	    [ComImport()]
	    public interface _Login2
	    {
	        [DispId(1610809353)]
	        void Login([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes1 = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes2 = "");
	        [DispId(1745027078)]
	        bool get_EnableSecurityBoost();
	        [DispId(1745027078)]
	        void set_EnableSecurityBoost([In(), Out()] ref bool p0);
	        [DispId(1610809354)]
	        void ValidateUser([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUniqueID, [In()] bool bShowDlg = true, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUserID = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strPwd = "");
	        [DispId(1610809355)]
	        void LogError([In(), Out()] ref int lErrCode1, [In(), Out()] ref int lErrCode2, [In(), Out()] ref int lErrCode3, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strSource, [In(), Out()] ref int lLineNum, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strDesc, [In(), Out(), Optional(), DefaultParameterValue(false)] ref bool bRaise);
	        [DispId(1610809356)]
	        void Logout();
	        /// <summary>
	        /// Property pair at DispId 1745027072, declared only in _Login2.
	        /// </summary>
	        [DispId(1745027072)]
	        bool get_SharedUserProfileModel();
	        [DispId(1745027072)]
	        void set_SharedUserProfileModel([In(), Out()] ref bool p0);
	        /// <summary>
	        /// The setter is declared before the getter here, unlike the other pairs; because
	        /// declaration order sets the vtable slots, the two must stay in this order.
	        /// </summary>
	        [DispId(1745027085)]
	        void set_EnableReporting([In(), Out()] ref bool p0);
	        [DispId(1745027085)]
	        bool get_EnableReporting();
	    }

	    /// <summary>
	    /// Process collection whose Refresh takes no arguments; Add takes a Process and returns a
	    /// VARIANT as object.
	    /// </summary>
	    [Guid("C49DF783-F12D-11D3-A41D-009027253C28")]
	    [ComImport()]
	    [ComConversionLoss()]
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    public interface _ProcessCollection : System.Collections.IEnumerable
	    {
	        [DispId(1610809348)]
	        void Refresh();
	        [DispId(1610809349)]
	        [return: MarshalAs(UnmanagedType.Struct)]
	        object Add([In(), MarshalAs(UnmanagedType.Interface)] Process oProcess);
	        [DispId(1610809350)]
	        void Remove([In(), MarshalAs(UnmanagedType.Struct)] object vntIndexKey);
	        /// <summary>
	        /// Attributes are listed in another order than in the other collections, with the same
	        /// effect: DISPID_NEWENUM marshaled to an IEnumerator.
	        /// </summary>
	        [DispId(-4)]
	        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				[MethodImpl(MethodImplOptions.InternalCall)]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    /// <summary>
	    /// Holds only a Name property, read and written through the get_Name and set_Name pair
	    /// sharing DispId 1745027075.
	    /// </summary>
	    [Guid("C49DF77D-F12D-11D3-A41D-009027253C28")]
	    [ComImport()]
	    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
	    public interface _PublishedBatchClass
	    {
	        [DispId(1745027075)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_Name();
	        [DispId(1745027075)]
	        void set_Name([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string p0);
	    }


    
    
    /// <summary>
    /// Same collection pattern written with fully qualified attribute names, which mean the same as
    /// the short forms above.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden | System.Runtime.InteropServices.TypeLibTypeFlags.FDual | System.Runtime.InteropServices.TypeLibTypeFlags.FNonExtensible | System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
    [System.Runtime.InteropServices.GuidAttribute("C49DF77F-F12D-11D3-A41D-009027253C28")]
    public interface _PublishedBatchClassCollection : System.Collections.IEnumerable
    {
        
        [System.Runtime.InteropServices.DispIdAttribute(1610809349)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Refresh([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.DefaultParameterValueAttribute(true)] ref bool bUserFilter);
        
        [System.Runtime.InteropServices.DispIdAttribute(1610809350)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)]
        object Add([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] PublishedBatchClass oBatch);
        
        /// <summary>
        /// Unlike _BatchCollection.Remove, the key here is passed by reference and in/out, so the
        /// object can write back into it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809352)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Remove([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object vntIndexKey);
        
        /// <summary>
        /// MarshalTypeRef names the marshaler by type rather than by an assembly-qualified string,
        /// selecting the same EnumeratorToEnumVariantMarshaler.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute(System.Runtime.InteropServices.TypeLibFuncFlags.FHidden)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler))]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
    }
    
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden | System.Runtime.InteropServices.TypeLibTypeFlags.FDual | System.Runtime.InteropServices.TypeLibTypeFlags.FNonExtensible | System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
    [System.Runtime.InteropServices.GuidAttribute("221359A0-E541-44B2-88DC-D3B4CE09C105")]
    [System.Runtime.InteropServices.ComConversionLossAttribute()]
    public interface _RuntimeSession
    {
        /// <summary>
        /// All four arguments go by value with defaults, so get_BatchCollection() sends no filter,
        /// process 0, no state filter and true.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027074)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        BatchCollection get_BatchCollection([System.Runtime.InteropServices.InAttribute()] DorvolinDbFilter eFilterOptions = DorvolinDbFilter.DorvolinDbNoFilter, [System.Runtime.InteropServices.InAttribute()] int lProcessID = 0, [System.Runtime.InteropServices.InAttribute()] DorvolinDbState eStates = DorvolinDbState.DorvolinDbNoStateFilter, [System.Runtime.InteropServices.InAttribute()] bool bUserFilter = true);
        
        /// <summary>
        /// Batch class name, batch name and process ID are all required; BatchCreate2 below adds a
        /// GUID string before the process ID.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809359)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        Batch BatchCreate([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strBatchClassName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strBatchName, [System.Runtime.InteropServices.InAttribute()] int lProcessID);
        
        /// <summary>
        /// The filter and state arguments are passed by reference, so the runtime may write back
        /// into the caller's variables. If they are left out, the filter defaults to 7 and the
        /// state to DorvolinDbBatchReady.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809360)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        Batch NextBatchGet([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] ref int lRequestingProcessId, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.DefaultParameterValueAttribute(((DorvolinDbFilter)(7)))] ref DorvolinDbFilter eFilterOptions, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] [System.Runtime.InteropServices.OptionalAttribute()] [System.Runtime.InteropServices.DefaultParameterValueAttribute(DorvolinDbState.DorvolinDbBatchReady)] ref DorvolinDbState eStates);
        
        /// <summary>
        /// FHidden hides this member from type-library browsers but it stays callable; it takes an
        /// enable flag and an options string and returns a bool.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809361)]
        [System.Runtime.InteropServices.TypeLibFuncAttribute(System.Runtime.InteropServices.TypeLibFuncFlags.FHidden)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        bool DorvolinLogging([System.Runtime.InteropServices.InAttribute()] bool bEnabled, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strOptions);
        
        /// <summary>
        /// get_ProcessID and set_ProcessID share DispId 1745027095; the setter takes the ID by
        /// reference.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027095)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        int get_ProcessID();
        
        [System.Runtime.InteropServices.DispIdAttribute(1745027095)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void set_ProcessID([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] ref int p0);
        
        /// <summary>
        /// The module ID goes by reference and in/out; the folder comes back as a string.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809383)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string CustomDataFolder([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.OutAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string strModuleID);
        
        [System.Runtime.InteropServices.DispIdAttribute(1610809384)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void LogMonitoringMessage([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Message);
        
        /// <summary>
        /// Takes the filter as an XML string and returns a bool; NextBatchFilteredGet takes no
        /// filter arguments of its own.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809391)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        bool SetBatchFilter([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strFilterStringXML);
        
        [System.Runtime.InteropServices.DispIdAttribute(1610809392)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        Batch NextBatchFilteredGet();
        
        /// <summary>
        /// Takes only the user-filter flag, true when omitted, unlike get_BatchCollection with its
        /// four settings.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027115)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        BatchCollection get_BatchCollectionFiltered([System.Runtime.InteropServices.InAttribute()] bool bUserFilter = true);
        
        /// <summary>
        /// Returns the field-name collection; bUserFilter defaults to true.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027114)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        BatchFieldNamesCollection get_BatchFieldNamesCollection([System.Runtime.InteropServices.InAttribute()] bool bUserFilter = true);
        
        /// <summary>
        /// The field name goes by value, like the name _BatchFieldValuesCollection.Refresh takes.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027113)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        BatchFieldValuesCollection get_BatchFieldValuesCollection([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strBatchFieldName);
        
        /// <summary>
        /// Takes no arguments and returns a bool.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809397)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        bool CanFilterOnBatchField();
        
        [System.Runtime.InteropServices.DispIdAttribute(1610809401)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        Batch BatchCreate2([System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strBatchClassName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strBatchName, [System.Runtime.InteropServices.InAttribute()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string strGUID, [System.Runtime.InteropServices.InAttribute()] int lProcessID);
    }
    
    /// <summary>
    /// Outgoing event interface declared as pure IDispatch, so the object calls BatchAvailable on a
    /// sink by DispId 1 rather than through a vtable slot.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [System.Runtime.InteropServices.GuidAttribute("D263B10B-D122-401B-A86B-4A4996D8E417")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden | System.Runtime.InteropServices.TypeLibTypeFlags.FNonExtensible | System.Runtime.InteropServices.TypeLibTypeFlags.FDispatchable)]
    public interface __RuntimeSession
    {
        /// <summary>
        /// PreserveSig keeps the signature exactly as declared, with no HRESULT turned into an
        /// exception; the event carries no arguments.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void BatchAvailable();
    }
    
    /// <summary>
    /// Handler type for BatchAvailable, parameterless to match the event method; ComVisible(false)
    /// keeps it out of COM's view.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    public delegate void __RuntimeSession_BatchAvailableEventHandler();

    /// <summary>
    /// Batch states; a state filter may combine them. 0 is no filter.
    /// </summary>
    public enum DorvolinDbState
    {
        DorvolinDbNoStateFilter = 0,
        /// <summary>
        /// Each named state is a distinct single bit, so states combine by OR: Ready | Error gives
        /// 2 | 32 = 34.
        /// </summary>
        DorvolinDbBatchReady = 2,
        DorvolinDbBatchInProgress = 4,
        DorvolinDbBatchSuspended = 8,
        DorvolinDbBatchError = 32,
        DorvolinDbBatchCompleted = 64,
        DorvolinDbBatchReserved = 128
    }

    /// <summary>
    /// Declares no named values, so BatchClose callers pass an integer cast to this type.
    /// </summary>
    public enum DorvolinDbQueue
    {
    }

    /// <summary>
    /// Only the zero value is named; NextBatchGet's default casts 7 into this type, so other values
    /// are passed as casts.
    /// </summary>
    public enum DorvolinDbFilter
    {
        DorvolinDbNoFilter = 0
    }

    /// <summary>
    /// Shares _Batch's GUID and adds nothing; CoClass lets C# write new Batch() to create the class
    /// it names.
    /// </summary>
    [ComImport()]
    [Guid("4EC787E4-6874-4C1A-B263-3B4C2C31A9CA")]
    [CoClass(typeof(BatchClass))]
    public interface Batch : _Batch
    {
    }

    /// <summary>
    /// Same coclass pattern for the batch collection: shared GUID, no added members.
    /// </summary>
    [ComImport()]
    [Guid("C49DF777-F12D-11D3-A41D-009027253C28")]
    [CoClass(typeof(BatchCollectionClass))]
    public interface BatchCollection : _BatchCollection
    {
    }

    [ComImport()]
    [Guid("33FC4548-3160-49D9-A92E-9A7687B98427")]
    [CoClass(typeof(BatchFieldNamesCollectionClass))]
    public interface BatchFieldNamesCollection : _BatchFieldNamesCollection
    {
    }

    [ComImport()]
    [Guid("F82FCD13-2639-4489-9F14-AD2D4397EBD6")]
    [CoClass(typeof(BatchFieldValuesCollectionClass))]
    public interface BatchFieldValuesCollection : _BatchFieldValuesCollection
    {
    }

    /// <summary>
    /// The login object; after Login and ValidateUser, RuntimeSession is the session of the
    /// validated user.
    /// </summary>
    [ComImport()]
    [Guid("1436CAA4-EA03-4DEC-BF75-490B7271147C")]
    [CoClass(typeof(LoginClass))]
    public interface Login : _Login
    {
        /// <summary>
        /// Read-only; the session comes back as the RuntimeSession interface, giving both the
        /// _RuntimeSession members and the BatchAvailable event.
        /// </summary>
        [DispId(1745027084)]
        RuntimeSession RuntimeSession { [return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    /// <summary>
    /// A ComImport class whose GUID is the class ID; new LoginClass(), or new Login() through
    /// CoClass, asks COM to create that object, and each extern member forwards to it.
    /// ClassInterface(None) generates no class interface.
    /// </summary>
    [ComImport()]
    [Guid("C49DF781-F12D-11D3-A41D-009027253C28")]
    [ClassInterface(ClassInterfaceType.None)]
    public class LoginClass : Login
    {
        /// <summary>
        /// These DispIds must match _Login's, because calls through the class and through the
        /// interface reach the same object.
        /// </summary>
        [DispId(1610809351)]
        public virtual extern void Login([MarshalAs(UnmanagedType.BStr)] string strRes1 = "", [MarshalAs(UnmanagedType.BStr)] string strRes2 = "");
        [DispId(1610809352)]
        public virtual extern void ValidateUser([MarshalAs(UnmanagedType.BStr)] string strUniqueID, bool bShowDlg = true, [MarshalAs(UnmanagedType.BStr)] string strUserID = "", [MarshalAs(UnmanagedType.BStr)] string strPwd = "");
        [DispId(1610809353)]
        public virtual extern void LogError([In, Out] ref int lErrCode1, [In, Out] ref int lErrCode2, [In, Out] ref int lErrCode3, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string strSource, [In, Out] ref int lLineNum, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string strDesc, [In, Out, Optional, DefaultParameterValue(false)] ref bool bRaise);
        [DispId(1745027083)]
        public virtual extern bool get_EnableSecurityBoost();
        [DispId(1745027083)]
        public virtual extern void set_EnableSecurityBoost([In, Out] ref bool p0);
        [DispId(1610809359)]
        public virtual extern void Logout();
        [DispId(1745027084)]
        public virtual extern RuntimeSession RuntimeSession { [return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    /// <summary>
    /// Has no CoClass, so it cannot be created with new; it is obtained from Login.RuntimeSession.
    /// </summary>
    [ComImport()]
    [Guid("221359A0-E541-44B2-88DC-D3B4CE09C105")]
    public interface RuntimeSession : _RuntimeSession, __RuntimeSession_Event
    {
    }

    /// <summary>
    /// ComEventInterface pairs this interface with the __RuntimeSession source interface and the
    /// event provider type; adding a handler to BatchAvailable makes the provider connect a sink to
    /// the COM object, and removing it disconnects.
    /// </summary>
    [ComEventInterface(typeof(__RuntimeSession), typeof(__RuntimeSession_EventProvider))]
    [ComVisible(false)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    public interface __RuntimeSession_Event
    {
        event __RuntimeSession_BatchAvailableEventHandler BatchAvailable;
    }

    /// <summary>
    /// Declares no members; it serves as the argument type of _ProcessCollection.Add.
    /// </summary>
    [ComImport()]
    [Guid("C49DF784-F12D-11D3-A41D-009027253C28")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface Process
    {
    }

    /// <summary>
    /// Shares _PublishedBatchClass's GUID and adds nothing; it is the argument type of
    /// _PublishedBatchClassCollection.Add.
    /// </summary>
    [ComImport()]
    [Guid("C49DF77D-F12D-11D3-A41D-009027253C28")]
    public interface PublishedBatchClass : _PublishedBatchClass
    {
    }

	#pragma warning restore 1591
}

namespace VBA
{
    /// <summary>
    /// Declares no members, so code here can hold and pass a collection, as ValidityCheck does, but
    /// calls nothing on it through this type.
    /// </summary>
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.Guid("5E1F0A21-7C3B-4D8E-9A61-2B0F4C9D3E71")]
    public interface Collection
    {
    }
}

namespace DBLiteOpt
{
    /// <summary>
    /// Also member-less; it is the return type of the two Extract…ACDataElement methods of _Batch.
    /// </summary>
    [System.Runtime.InteropServices.ComImport()]
    [System.Runtime.InteropServices.Guid("C49DF790-F12D-11D3-A41D-009027253C28")]
    public interface ACDataElement
    {
    }
}
