/*
 * Declares a COM-imported batch class whose members are all extern, so each call is forwarded by
 * the runtime to the COM object registered under the class GUID instead of running managed code.
 * Its methods open and close a batch, move its data to and from XML files, check its validity and
 * create child batches. Strings cross as BSTRs and object results as COM interfaces.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace ACDB
{
    /// <summary>
    /// ClassInterfaceType.None means no class interface is generated; callers reach these members
    /// through the _Batch and Batch interfaces, and each DispId selects the member on the COM side.
    /// </summary>
    [ComImport]
    [Guid("C49DF78B-F12D-11D3-A41D-009027253C28")]
    [ClassInterface(ClassInterfaceType.None)]
    public class BatchClass : _Batch, Batch
    {
		[DispId(1610809362)]
		public virtual extern void BatchOpen(int lRequestingProcessId);

		[DispId(1610809366)]
		public virtual extern void BatchClose(DorvolinDbState eNewState, DorvolinDbQueue eQueue, int lErrorCode, [MarshalAs(UnmanagedType.BStr)] string strErrorText);

		/// <summary>
		/// The setup file name is optional; when a caller omits it, the C# compiler supplies the
		/// default at the call site.
		/// </summary>
		[DispId(1610809367)]
		public virtual extern void XMLExport([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName, [MarshalAs(UnmanagedType.BStr)] string strXMLSetupFileName = "");

		/// <summary>
		/// Only lLastDoc has a default (-1), so the first document must always be given;
		/// XMLImportDocuments below defaults both bounds to -1.
		/// </summary>
		[DispId(1610809368)]
		public virtual extern void XMLExportDocuments([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName, int lFirstDoc, int lLastDoc = -1);

		[DispId(1610809369)]
		public virtual extern void XMLExportBatchOnly([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName, [MarshalAs(UnmanagedType.BStr)] [Optional] string strXMLSetupFileName);

		[DispId(1610809370)]
		public virtual extern void XMLImport([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName);

		[DispId(1610809371)]
		public virtual extern void XMLImportDocuments([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName, int lFirstDoc = -1, int lLastDoc = -1);

		[DispId(1610809372)]
		public virtual extern void XMLImportBatchOnly([MarshalAs(UnmanagedType.BStr)] string strXMLRuntimeFileName);

		/// <summary>
		/// Both collections are optional in/out refs, so the COM side can hand back filled error
		/// and warning collections through them alongside the bool result.
		/// </summary>
		[DispId(1610809373)]
		public virtual extern bool ValidityCheck([In] [Out] [Optional] [MarshalAs(UnmanagedType.Interface)] [IDispatchConstant] ref VBA.Collection oErrorCollection, [In] [Out] [Optional] [MarshalAs(UnmanagedType.Interface)] [IDispatchConstant] ref VBA.Collection oWarningCollection);

		[DispId(1610809374)]
		public virtual extern void Refresh();

		[DispId(1610809375)]
		public virtual extern void BatchDelete();

		/// <summary>
		/// Returns a 16-bit short; GenerateDocumentUniqueID2 below returns a 32-bit int instead.
		/// </summary>
		[DispId(1610809384)]
		public virtual extern short GenerateDocumentUniqueID();

		[DispId(1745027114)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_BitonalImageFile([In] int lImageID);

		[DispId(1745027113)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_ImageFileWithExt([In] int lImageID, [MarshalAs(UnmanagedType.BStr)] string strExt);

		[DispId(1610809395)]
		public virtual extern int GenerateDocumentUniqueID2();

		/// <summary>
		/// This getter and set_CustomStorageString share DispId 1745027124, making them one indexed
		/// COM property keyed by strName; in the setter, p1 is the value stored.
		/// </summary>
		[DispId(1745027124)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_CustomStorageString(
			[In]
			[Out]
			[MarshalAs(UnmanagedType.BStr)] ref string strName);

		[DispId(1745027124)]
		public virtual extern void set_CustomStorageString(
			[In]
			[Out]
			[MarshalAs(UnmanagedType.BStr)] ref string strName, 
			[In]
			[Out]
			[MarshalAs(UnmanagedType.BStr)] ref string p1);

		[DispId(1610809415)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern DBLiteOpt.ACDataElement ExtractSetupACDataElement(
			[In]
			[Out] ref int lHints);

		[DispId(1610809416)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern DBLiteOpt.ACDataElement ExtractRuntimeACDataElement(
			[In]
			[Out] ref int lHints);

		[DispId(1610809425)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string CustomPublishedDataFolder(
			[In]
			[Out]
			[MarshalAs(UnmanagedType.BStr)]	ref string strModuleID);

		/// <summary>
		/// The new child comes back through the Batch interface; ChildBatchCreate2 takes the same
		/// optional ref name plus an optional GUID string.
		/// </summary>
		[DispId(1610809448)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern Batch ChildBatchCreate([In]
			[Out]
			[Optional]
			[MarshalAs(UnmanagedType.BStr)]	ref string strBatchName);

		[DispId(1610809449)]
		public virtual extern void BatchCloseWithModuleID([MarshalAs(UnmanagedType.BStr)] string strModuleID, DorvolinDbState eNewState);

		[DispId(1610809472)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern Batch ChildBatchCreateWithBatchClass([MarshalAs(UnmanagedType.BStr)] string strBatchClassName, [MarshalAs(UnmanagedType.BStr)] [Optional] string strBatchName);

		[DispId(1610809482)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern Batch ChildBatchCreateWithBatchClass2([MarshalAs(UnmanagedType.BStr)] string strBatchClassName, [MarshalAs(UnmanagedType.BStr)] [Optional] string strBatchName, [MarshalAs(UnmanagedType.BStr)] [Optional] string strGUID);

		[DispId(1610809483)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern Batch ChildBatchCreate2([In]
			[Out]
			[Optional]
			[MarshalAs(UnmanagedType.BStr)] ref string strBatchName, [MarshalAs(UnmanagedType.BStr)] [Optional] string strGUID);
	}
}
