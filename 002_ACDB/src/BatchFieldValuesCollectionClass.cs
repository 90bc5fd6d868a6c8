/*
 * Imports a creatable COM collection of batch field values; Refresh takes a field name, and the
 * collection is enumerated like the other collection classes.
 */
using System.Runtime.InteropServices;
using System.Collections;

namespace ACDB
{
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    [Guid("B10AC8D3-BD23-4E9F-A071-A66AD55EB360")]
    public class BatchFieldValuesCollectionClass : _BatchFieldValuesCollection, BatchFieldValuesCollection, System.Collections.IEnumerable
	{
		/// <summary>
		/// Unlike the other collections' Refresh, the field name goes in by value as a BSTR and
		/// nothing is passed back.
		/// </summary>
		[DispId(1610809348)]
		public virtual extern void Refresh([In]
			[MarshalAs(UnmanagedType.BStr)] string strFieldName);

        /// <summary>
        /// Same hidden DispId -4 enumerator, marshalled to an IEnumerator.
        /// </summary>
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        public virtual extern IEnumerator GetEnumerator();
    }
}
