/*
 * Declares the subset of Word's COM document interface that this program calls, bound to Word's
 * own interface through its GUID. With TypeIdentifier, type equivalence lets this local
 * declaration and Word's interop type count as the same type. Each member is reached by its
 * DispId, and only the listed members can be called through it.
 */
using System;

namespace Microsoft.Office.Interop.Word
{
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// DefaultMember names Name as the default member, which matches its DispId of 0.
    /// </summary>
    [DefaultMember("Name")]
    [ComImport]
    [Guid("0002096B-0000-0000-C000-000000000046")]
    [TypeIdentifier]
    public interface _Document
    {
        [DispId(0)]
        string Name
        {
            // The getter returns a COM BSTR, which is marshalled to a .NET string.
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(0)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(1)]
        Application Application
        {
            // MarshalAs Interface marshals the returned object as a COM interface pointer.
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(20)]
        Fields Fields
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(20)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(41)]
        Range Content
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(41)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(42)]
        Window ActiveWindow
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(42)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        /// <summary>
        /// Each optional argument is a ref object, so a caller that wants Word's default passes a
        /// variable holding System.Reflection.Missing.Value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x451)]
        void Close([In, MarshalAs(UnmanagedType.Struct)] [Optional] ref object SaveChanges, [In, MarshalAs(UnmanagedType.Struct)] [Optional] ref object OriginalFormat, [In, MarshalAs(UnmanagedType.Struct)] [Optional] ref object RouteDocument);
        /// <summary>
        /// Start and End are character positions in the document; when both are given as Missing,
        /// Word returns a range over the whole document.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x7d0)]
        Microsoft.Office.Interop.Word.Range Range([In, MarshalAs(UnmanagedType.Struct)] [Optional] ref object Start, [In, MarshalAs(UnmanagedType.Struct)] [Optional] ref object End);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x71)]
        void Activate();
        /// <summary>
        /// Each call flips forms design mode, so calling it twice restores the previous mode.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x90)]
        void ToggleFormsDesign();
        /// <summary>
        /// Gives the document's collection of content controls.
        /// </summary>
        [DispId(0x1fc)]
        ContentControls ContentControls
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(0x1fc)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
