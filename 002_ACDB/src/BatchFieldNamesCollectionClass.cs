/*
 * Imports a creatable COM collection of batch field names that can be refreshed and enumerated
 * with foreach.
 */
using System.Runtime.InteropServices;
using System.Collections;

namespace ACDB
{
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("EDB4F28C-FA44-4041-977F-7BDDAC8A0FD1")]
	[ComImport]
    [ClassInterface(ClassInterfaceType.None)]
    public class BatchFieldNamesCollectionClass : _BatchFieldNamesCollection, BatchFieldNamesCollection, System.Collections.IEnumerable
    {
        /// <summary>
        /// bUserFilter is an in/out ref that defaults to true, so the COM side may change the
        /// caller's value.
        /// </summary>
        [DispId(1610809348)]
		public virtual extern void Refresh([In]
			[Out]
			[Optional]
			[DefaultParameterValue(true)] ref bool bUserFilter);

        /// <summary>
        /// Hidden enumerator with DispId -4, exposed to .NET as an IEnumerator by the custom
        /// marshaler.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
    }
}
