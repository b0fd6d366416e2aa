using System.Runtime.InteropServices;

// The native types as C++/CLI leaves them: opaque value types with the size of the native
// object, read and written by offset (32-bit layouts). A type whose contents nothing here reads
// has the size 1 that C++/CLI gives an empty one.

/// <summary>MD5 state 0..15, bit count 16..23, input buffer 24..87, digest 88..103.</summary>
[StructLayout(LayoutKind.Sequential, Size = 104)]
internal struct Cmd5 { }

/// <summary>Parent key +4, open key +8, disposition +12, view flags +16.</summary>
[StructLayout(LayoutKind.Sequential, Size = 20)]
internal struct CRegTool { }

/// <summary>Selected index +32, call string +4896, count +5024, four results from +5028.</summary>
[StructLayout(LayoutKind.Sequential, Size = 20660)]
internal struct CHimCallStruct { }

/// <summary>One search result; its identifier at +2052.</summary>
[StructLayout(LayoutKind.Sequential, Size = 3908)]
internal struct tag_search_result_struct { }

/// <summary>Colours +4..+68, brushes +72..+100.</summary>
[StructLayout(LayoutKind.Sequential, Size = 104)]
internal struct CHimDlgColors { }

/// <summary>Fonts +4..+12.</summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct CHimDlgFonts { }

/// <summary>The vector of contacts at +4.</summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct CContactList { }

[StructLayout(LayoutKind.Sequential, Size = 1)]
internal struct CCommonContactElement { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HWND__ { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HDC__ { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HBRUSH__ { }

[StructLayout(LayoutKind.Sequential, Size = 4)]
internal struct HKEY__ { }

/// <summary>left, top, right, bottom.</summary>
[StructLayout(LayoutKind.Sequential, Size = 16)]
internal struct tagRECT { }

[StructLayout(LayoutKind.Sequential, Size = 12)]
internal struct _SECURITY_ATTRIBUTES { }

namespace std
{
    /// <summary>Vector iterator: the element pointer at 0.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 4)]
    internal struct _Vector_iterator { }

    [StructLayout(LayoutKind.Sequential, Size = 4)]
    internal struct _Vector_const_iterator { }

    /// <summary>Vector: first at 0, last at +4, end of capacity at +8.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 12)]
    internal struct vector_uint { }

    [StructLayout(LayoutKind.Sequential, Size = 12)]
    internal struct _Vector_val { }

    /// <summary>The allocator: empty.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 1)]
    internal struct allocator { }

    [StructLayout(LayoutKind.Sequential, Size = 12)]
    internal struct _Compressed_pair { }

    /// <summary>Backout: first at 0, last at +4, allocator at +8.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 12)]
    internal struct _Uninitialized_backout { }

    /// <summary>The contact vector: first at 0, last at +4, end of capacity at +8.</summary>
    [StructLayout(LayoutKind.Sequential, Size = 12)]
    internal struct vector_contact { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    internal struct _Container_base0 { }

    [StructLayout(LayoutKind.Sequential, Size = 1)]
    internal struct _Iterator_base0 { }
}

namespace j
{
    [StructLayout(LayoutKind.Sequential, Size = 1)]
    internal struct __clr_placement_new_t { }
}
