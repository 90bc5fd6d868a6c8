using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ACDB
{

	#pragma warning disable 1591

	    /// <summary>
	    /// TypeLibType 4304 marks a dispatchable, dual, hidden interface; methods are called
	    /// through the listed DispIds, so each DispId must stay as it is or the call reaches a
	    /// different member.
	    /// </summary>
	    [TypeLibType(4304)]
	    [Guid("4EC787E4-6874-4C1A-B263-3B4C2C31A9CA")]
	    [ComImport()]
	    public interface _Batch
	    {
	        [DispId(1610809362)]
	        void BatchOpen([In()] int lRequestingProcessId);
	        /// <summary>
	        /// Closes the batch, moving it to eNewState in eQueue; lErrorCode and strErrorText
	        /// travel with the close.
	        /// </summary>
	        [DispId(1610809366)]
	        void BatchClose([In()] DorvolinDbState eNewState, [In()] DorvolinDbQueue eQueue, [In()] int lErrorCode, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strErrorText);
	        /// <summary>
	        /// strXMLSetupFileName defaults to an empty string, so callers that pass only the
	        /// runtime file name get the runtime export alone.
	        /// </summary>
	        [DispId(1610809367)]
	        void XMLExport([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLSetupFileName = "");
	        /// <summary>
	        /// lLastDoc defaults to -1, which the callee receives as a plain integer; lFirstDoc has
	        /// no default and must always be given.
	        /// </summary>
	        [DispId(1610809368)]
	        void XMLExportDocuments([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In()] int lFirstDoc, [In()] int lLastDoc = -1);
	        [DispId(1610809369)]
	        void XMLExportBatchOnly([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY), Optional()] string strXMLSetupFileName);
	        [DispId(1610809370)]
	        void XMLImport([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName);
	        /// <summary>
	        /// Both document bounds default to -1 here, unlike the export, where the first document
	        /// is required.
	        /// </summary>
	        [DispId(1610809371)]
	        void XMLImportDocuments([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName, [In()] int lFirstDoc = -1, [In()] int lLastDoc = -1);
	        [DispId(1610809372)]
	        void XMLImportBatchOnly([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strXMLRuntimeFileName);
	        /// <summary>
	        /// Both collections are optional in-out references; the callee may fill them, so pass
	        /// fresh collections if the error and warning lists are to be read afterwards.
	        /// </summary>
	        [DispId(1610809373)]
	        bool ValidityCheck([In(), Out(), IDispatchConstant(), Optional(), MarshalAs(UnmanagedType.Interface)] ref VBA.Collection oErrorCollection, [In(), Out(), IDispatchConstant(), Optional(), MarshalAs(UnmanagedType.Interface)] ref VBA.Collection oWarningCollection);
	        [DispId(1610809374)]
	        void Refresh();
	        [DispId(1610809375)]
	        void BatchDelete();
	        /// <summary>
	        /// Returns a 16-bit short; GenerateDocumentUniqueID2 below returns a 32-bit int.
	        /// </summary>
	        [DispId(1610809384)]
	        short GenerateDocumentUniqueID();
	        [DispId(1745027114)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_BitonalImageFile([In()] int lImageID);
	        [DispId(1745027113)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_ImageFileWithExt([In()] int lImageID, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strExt);
	        [DispId(1610809395)]
	        int GenerateDocumentUniqueID2();
	        /// <summary>
	        /// Indexed property read: strName selects the stored string and, being passed by
	        /// reference, may come back changed.
	        /// </summary>
	        [DispId(1745027124)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_CustomStorageString([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strName);
	        /// <summary>
	        /// The getter and setter share one DispId because COM exposes them as the get and put
	        /// halves of a single indexed property; both arguments are passed by reference, so the
	        /// callee may rewrite strName as well as the value.
	        /// </summary>
	        [DispId(1745027124)]
	        void set_CustomStorageString([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strName, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string p1);
	        [DispId(1610809415)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        DBLiteOpt.ACDataElement ExtractSetupACDataElement([In(), Out()] ref int lHints);
	        [DispId(1610809416)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        DBLiteOpt.ACDataElement ExtractRuntimeACDataElement([In(), Out()] ref int lHints);
	        [DispId(1610809425)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string CustomPublishedDataFolder([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strModuleID);
	        /// <summary>
	        /// strBatchName is optional and passed by reference, so the callee may write back the
	        /// name it actually used.
	        /// </summary>
	        [DispId(1610809448)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreate([In(), Out(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strBatchName);
	        [DispId(1610809449)]
	        void BatchCloseWithModuleID([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strModuleID, [In()] DorvolinDbState eNewState);
	        [DispId(1610809472)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreateWithBatchClass([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchClassName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchName);
	        /// <summary>
	        /// As ChildBatchCreateWithBatchClass, with an optional GUID string added; all three
	        /// arguments are passed by value.
	        /// </summary>
	        [DispId(1610809482)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreateWithBatchClass2([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchClassName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strBatchName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strGUID);
	        /// <summary>
	        /// Same as ChildBatchCreate, with an extra optional GUID string passed by value only.
	        /// </summary>
	        [DispId(1610809483)]
	        [return: MarshalAs(UnmanagedType.Interface)]
	        Batch ChildBatchCreate2([In(), Out(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strBatchName, [In(), Optional(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strGUID);
	    }

	    /// <summary>
	    /// Batches can be added, removed by index or key, refreshed and enumerated.
	    /// </summary>
	    [Guid("C49DF777-F12D-11D3-A41D-009027253C28")]
	    [TypeLibType(4304)]
	    [ComImport()]
	    public interface _BatchCollection : System.Collections.IEnumerable
	    {
	        /// <summary>
	        /// All arguments are in-out references, so the values held by the caller may be changed
	        /// by the call; bUserFilter defaults to true when omitted.
	        /// </summary>
	        [DispId(1610809349)]
	        void Refresh([In(), Out()] ref DorvolinDbFilter eFilterOptions, [In(), Out()] ref int lProcessID, [In(), Out()] ref DorvolinDbState eStates, [In(), Out(), Optional(), DefaultParameterValue(true)] ref bool bUserFilter);
	        [DispId(1610809350)]
	        [return: MarshalAs(UnmanagedType.Struct)]
	        object Add([In(), MarshalAs(UnmanagedType.Interface)] Batch oBatch);
	        [DispId(1610809352)]
	        void Remove([In(), MarshalAs(UnmanagedType.Struct)] object vntIndexKey);
	        /// <summary>
	        /// DispId -4 is the COM DISPID_NEWENUM slot; the custom marshaler wraps the returned
	        /// IEnumVARIANT so a C# foreach over the collection walks the underlying COM
	        /// enumerator.
	        /// </summary>
	        [DispId(-4)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [TypeLibFunc(64)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [TypeLibType(4304)]
	    [Guid("33FC4548-3160-49D9-A92E-9A7687B98427")]
	    [ComImport()]
	    public interface _BatchFieldNamesCollection : System.Collections.IEnumerable
	    {
	        [DispId(1610809348)]
	        void Refresh([In(), Out(), Optional(), DefaultParameterValue(true)] ref bool bUserFilter);
	        [DispId(-4)]
	        [TypeLibFunc(64)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [TypeLibType(4304)]
	    [Guid("F82FCD13-2639-4489-9F14-AD2D4397EBD6")]
	    [ComImport()]
	    public interface _BatchFieldValuesCollection : System.Collections.IEnumerable
	    {
	        /// <summary>
	        /// strFieldName selects which batch field's values the collection is reloaded with.
	        /// </summary>
	        [DispId(1610809348)]
	        void Refresh([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strFieldName);
	        [DispId(-4)]
	        [MethodImpl(MethodImplOptions.InternalCall)]
	        [TypeLibFunc(64)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [TypeLibType(4304)]
	    [Guid("1436CAA4-EA03-4DEC-BF75-490B7271147C")]
	    [ComImport()]
	    public interface _Login
	    {
	        /// <summary>
	        /// Both reserved strings default to empty and are passed by value.
	        /// </summary>
	        [DispId(1610809351)]
	        void Login([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes1 = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strRes2 = "");
	        /// <summary>
	        /// bShowDlg defaults to true; the user ID and password default to empty strings.
	        /// </summary>
	        [DispId(1610809352)]
	        void ValidateUser([In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUniqueID, [In()] bool bShowDlg = true, [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strUserID = "", [In(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] string strPwd = "");
	        /// <summary>
	        /// Every argument is an in-out reference; bRaise defaults to false when omitted.
	        /// </summary>
	        [DispId(1610809353)]
	        void LogError([In(), Out()] ref int lErrCode1, [In(), Out()] ref int lErrCode2, [In(), Out()] ref int lErrCode3, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strSource, [In(), Out()] ref int lLineNum, [In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string strDesc, [In(), Out(), Optional(), DefaultParameterValue(false)] ref bool bRaise);
	        [DispId(1745027083)]
	        bool get_EnableSecurityBoost();
	        /// <summary>
	        /// The setter takes its value by reference, as COM property put accessors in this
	        /// library do, and shares its DispId with the getter above.
	        /// </summary>
	        [DispId(1745027083)]
	        void set_EnableSecurityBoost([In(), Out()] ref bool p0);
	        [DispId(1610809359)]
	        void Logout();
	    }

	    /// <summary>
	    /// Second login interface; its DispIds differ from _Login for the same member names, so the
	    /// two cannot be swapped by casting alone.
	    /// </summary>
	    [TypeLibType(4304)]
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
	        [DispId(1745027072)]
	        bool get_SharedUserProfileModel();
	        [DispId(1745027072)]
	        void set_SharedUserProfileModel([In(), Out()] ref bool p0);
	        /// <summary>
	        /// Put half of the reporting property, declared before its get half; both share DispId
	        /// 1745027085.
	        /// </summary>
	        [DispId(1745027085)]
	        void set_EnableReporting([In(), Out()] ref bool p0);
	        [DispId(1745027085)]
	        bool get_EnableReporting();
	    }

	    /// <summary>
	    /// ComConversionLoss means some type information could not be carried into this managed
	    /// definition.
	    /// </summary>
	    [Guid("C49DF783-F12D-11D3-A41D-009027253C28")]
	    [ComImport()]
	    [ComConversionLoss()]
	    [TypeLibType(4304)]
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
	        /// Same enumerator binding as the batch collection, so foreach works the same way here.
	        /// </summary>
	        [DispId(-4)]
	        [TypeLibFunc(64)]
	        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
				[MethodImpl(MethodImplOptions.InternalCall)]
				new System.Collections.IEnumerator GetEnumerator();
	    }

	    [Guid("C49DF77D-F12D-11D3-A41D-009027253C28")]
	    [ComImport()]
	    [TypeLibType(4304)]
	    public interface _PublishedBatchClass
	    {
	        [DispId(1745027075)]
	        [return: MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)]
	        string get_Name();
	        /// <summary>
	        /// Name is read and written through one DispId; the new name is passed by reference.
	        /// </summary>
	        [DispId(1745027075)]
	        void set_Name([In(), Out(), MarshalAs(UnmanagedType.BStr, SafeArraySubType = VarEnum.VT_EMPTY)] ref string p0);
	    }

	#pragma warning restore 1591
}
