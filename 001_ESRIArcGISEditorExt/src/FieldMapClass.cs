/*
 * Wraps a native mapping between the fields of a source object class and a target object class. A
 * caller sets the two classes, adds source-to-target field pairs with SetFieldMap, removes them
 * with DeleteFieldMap, and looks either side up from the other or enumerates every pair. Through
 * IPersistStream the mapping can be written to and read from a stream, and through IClone it can
 * be copied and compared. All members forward to the native object, which holds the state they
 * share.
 */
using ESRI.ArcGIS.Editor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// The setters and getters are exposed as set_ and get_ methods instead of C# properties, so
	/// callers write set_SourceClass(x) rather than assigning a property.
	/// </summary>
	[ComImport, ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate), Guid("DA144E32-926D-4110-89EC-4F1903DA439A")]
	public class FieldMapClass : IFieldMap, FieldMap, IPersistStream, IClone
	{
		[DispId(1610743808), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void set_SourceClass([In][MarshalAs(UnmanagedType.Interface)] IObjectClass ppSourceTable);
		[DispId(1610743809), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IObjectClass get_SourceClass();
		[DispId(1610743810), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void set_TargetClass([In][MarshalAs(UnmanagedType.Interface)] IObjectClass ppTargetTable);
		[DispId(1610743811), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IObjectClass get_TargetClass();
		/// <summary>
		/// Adds one pair; pSourceField should come from the source class and pTargetField from the
		/// target class set above.
		/// </summary>
		[DispId(1610743812), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void SetFieldMap([In][MarshalAs(UnmanagedType.Interface)] IField pSourceField, [In][MarshalAs(UnmanagedType.Interface)] IField pTargetField);
		/// <summary>
		/// The flag picks which side pField is matched on when the pair is removed.
		/// </summary>
		[DispId(1610743813), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void DeleteFieldMap([In] bool sourceLayer, [In][MarshalAs(UnmanagedType.Interface)] IField pField);
		/// <summary>
		/// Returns an enumerator over the pairs added by SetFieldMap.
		/// </summary>
		[DispId(1610743814), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IEnumFieldMap get_FieldMap();
		/// <summary>
		/// Reverse lookup over the stored pairs, from a target field to its source field.
		/// </summary>
		[DispId(1610743815), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IField GetSourceField([In][MarshalAs(UnmanagedType.Interface)] IField pTargetField);
		[DispId(1610743816), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IField GetTargetField([In][MarshalAs(UnmanagedType.Interface)] IField pSourceField);
		/// <summary>
		/// True while no field pairs are stored.
		/// </summary>
		[DispId(1610743817), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern bool get_IsEmpty();
		/// <summary>
		/// Returns the class GUID written with a persisted stream, so a reader can recreate the
		/// right class before calling Load.
		/// </summary>
		[DispId(1610743819), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void GetClassID(out Guid pClassID);
		[DispId(1610743820), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void IsDirty();
		/// <summary>
		/// Restores the classes and pairs from a stream that Save wrote.
		/// </summary>
		[DispId(1610743821), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Load([In][MarshalAs(UnmanagedType.Interface)] IStream pstm);
		/// <summary>
		/// A nonzero fClearDirty resets the dirty state once the write succeeds, following
		/// IPersistStream.
		/// </summary>
		[DispId(1610743822), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Save([In][MarshalAs(UnmanagedType.Interface)] IStream pstm, [In] int fClearDirty);
		/// <summary>
		/// Reports an upper bound in bytes on what Save will write.
		/// </summary>
		[DispId(1610743823), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void GetSizeMax(out _ULARGE_INTEGER pcbSize);
		/// <summary>
		/// Returns a new native object holding the same mapping, as an IClone that the caller casts
		/// back.
		/// </summary>
		[DispId(1610809345), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern IClone Clone();
		/// <summary>
		/// Overwrites this mapping with the contents of src.
		/// </summary>
		[DispId(1610809346), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Assign([In][MarshalAs(UnmanagedType.Interface)] IClone src);
		/// <summary>
		/// IsEqual compares contents, while IsIdentical asks whether other is this same object.
		/// </summary>
		[DispId(1610809347), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern bool IsEqual([In][MarshalAs(UnmanagedType.Interface)] IClone other);
		[DispId(1610809348), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern bool IsIdentical([In][MarshalAs(UnmanagedType.Interface)] IClone other);
	}
}
