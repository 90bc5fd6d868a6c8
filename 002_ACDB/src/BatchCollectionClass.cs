/*
 * Imports the COM collection of batches, which callers can refresh with filter options, add to,
 * remove from and walk with foreach.
 */
using System.Runtime.InteropServices;
using System.Collections;

namespace ACDB
{
    [ComImport]
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("C49DF778-F12D-11D3-A41D-009027253C28")]
    public class BatchCollectionClass : _BatchCollection, BatchCollection, System.Collections.IEnumerable
	{
        /// <summary>
        /// All four arguments are in/out refs, so the COM side may write back the filter, process
        /// id and states; bUserFilter defaults to true.
        /// </summary>
        [DispId(1610809349)]
		public virtual extern void Refresh([In]
			[Out] ref DorvolinDbFilter eFilterOptions, [In]
			[Out] ref int lProcessID, [In]
			[Out] ref DorvolinDbState eStates, [In]
			[Out]
			[Optional]
			[DefaultParameterValue(true)] ref bool bUserFilter);

        [DispId(1610809350)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public virtual extern object Add([In] [MarshalAs(UnmanagedType.Interface)] Batch oBatch);

        [DispId(1610809352)]
		public virtual extern void Remove([In] [MarshalAs(UnmanagedType.Struct)] object vntIndexKey);

        /// <summary>
        /// DispId -4 is the standard COM new-enumerator id; the custom marshaler wraps the returned
        /// IEnumVARIANT as an IEnumerator so foreach works.
        /// </summary>
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
    }
}
