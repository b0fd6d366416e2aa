using System;
using System.Runtime.InteropServices;

/// <summary>
/// The Windows and C run-time functions the routines call, declared as C++/CLI declares them (raw
/// pointers, no marshalling), and the plug-in's own helpers that the routines call.
/// </summary>
internal unsafe partial class Module1
{
    [DllImport("kernel32.dll")] internal static extern void* GlobalAlloc(uint uFlags, uint dwBytes);
    [DllImport("kernel32.dll")] internal static extern void* GlobalLock(void* hMem);
    [DllImport("kernel32.dll")] internal static extern int GlobalUnlock(void* hMem);
    [DllImport("kernel32.dll")] internal static extern void* GlobalFree(void* hMem);
    [DllImport("kernel32.dll")] internal static extern void Sleep(uint dwMilliseconds);
    [DllImport("kernel32.dll")] internal static extern uint GetPrivateProfileStringW(char* lpAppName, char* lpKeyName, char* lpDefault, char* lpReturnedString, uint nSize, char* lpFileName);
    [DllImport("kernel32.dll")] internal static extern int CreateDirectoryW(char* lpPathName, _SECURITY_ATTRIBUTES* lpSecurityAttributes);
    [DllImport("kernel32.dll")] internal static extern int DeleteFileW(char* lpFileName);
    [DllImport("kernel32.dll")] internal static extern int CopyFileW(char* lpExistingFileName, char* lpNewFileName, int bFailIfExists);

    [DllImport("user32.dll")] internal static extern int OpenClipboard(HWND__* hWndNewOwner);
    [DllImport("user32.dll")] internal static extern int EmptyClipboard();
    [DllImport("user32.dll")] internal static extern void* SetClipboardData(uint uFormat, void* hMem);
    [DllImport("user32.dll")] internal static extern int CloseClipboard();
    [DllImport("user32.dll")] internal static extern int SendMessageW(HWND__* hWnd, uint Msg, uint wParam, int lParam);
    [DllImport("user32.dll")] internal static extern int DrawTextW(HDC__* hdc, char* lpchText, int cchText, tagRECT* lprc, uint format);
    [DllImport("user32.dll")] internal static extern HWND__* GetWindow(HWND__* hWnd, uint uCmd);
    [DllImport("user32.dll")] internal static extern int MessageBoxW(HWND__* hWnd, char* lpText, char* lpCaption, uint uType);
    [DllImport("user32.dll")] internal static extern HWND__* GetDlgItem(HWND__* hDlg, int nIDDlgItem);
    [DllImport("user32.dll")] internal static extern int GetDlgCtrlID(HWND__* hWnd);
    [DllImport("user32.dll")] internal static extern int SetWindowLongW(HWND__* hWnd, int nIndex, int dwNewLong);
    [DllImport("user32.dll")] internal static extern HDC__* GetWindowDC(HWND__* hWnd);
    [DllImport("user32.dll")] internal static extern int ReleaseDC(HWND__* hWnd, HDC__* hDC);
    [DllImport("user32.dll")] internal static extern int GetWindowRect(HWND__* hWnd, tagRECT* lpRect);
    [DllImport("user32.dll")] internal static extern int MoveWindow(HWND__* hWnd, int X, int Y, int nWidth, int nHeight, int bRepaint);
    [DllImport("user32.dll")] internal static extern HWND__* GetDesktopWindow();

    [DllImport("advapi32.dll")] internal static extern int RegOpenKeyExW(HKEY__* hKey, char* lpSubKey, uint ulOptions, uint samDesired, HKEY__** phkResult);
    [DllImport("advapi32.dll")] internal static extern int RegCreateKeyExW(HKEY__* hKey, char* lpSubKey, uint Reserved, char* lpClass, uint dwOptions, uint samDesired, _SECURITY_ATTRIBUTES* lpSecurityAttributes, HKEY__** phkResult, uint* lpdwDisposition);
    [DllImport("advapi32.dll")] internal static extern int RegFlushKey(HKEY__* hKey);
    [DllImport("advapi32.dll")] internal static extern int RegCloseKey(HKEY__* hKey);
    [DllImport("advapi32.dll")] internal static extern int RegSetValueExW(HKEY__* hKey, char* lpValueName, uint Reserved, uint dwType, byte* lpData, uint cbData);
    [DllImport("advapi32.dll")] internal static extern int RegQueryValueExW(HKEY__* hKey, char* lpValueName, uint* lpReserved, uint* lpType, byte* lpData, uint* lpcbData);
    [DllImport("advapi32.dll")] internal static extern int RegDeleteValueW(HKEY__* hKey, char* lpValueName);
    [DllImport("advapi32.dll")] internal static extern int RegDeleteKeyW(HKEY__* hKey, char* lpSubKey);
    [DllImport("advapi32.dll")] internal static extern int RegSaveKeyW(HKEY__* hKey, char* lpFile, _SECURITY_ATTRIBUTES* lpSecurityAttributes);

    [DllImport("gdi32.dll")] internal static extern uint GetNearestColor(HDC__* hdc, uint color);
    [DllImport("gdi32.dll")] internal static extern int DeleteObject(void* ho);
    [DllImport("gdi32.dll")] internal static extern int GetObjectW(void* h, int c, void* pv);
    [DllImport("gdi32.dll")] internal static extern HBRUSH__* CreateSolidBrush(uint color);

    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern uint wcslen(char* str);
    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern int wcscmp(char* string1, char* string2);
    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern void* memcpy(void* dest, void* src, uint count);
    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern void* memset(void* dest, int c, uint count);
    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern void free(void* memblock);
    [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern int _vsnwprintf(char* buffer, uint count, char* format, sbyte* argptr);
    [DllImport("msvcp140.dll", CallingConvention = CallingConvention.Cdecl)] internal static extern void* __std_find_trivial_4(void* first, void* last, uint val);

    /// <summary>A wide string the plug-in sets; staticLength holds its length once InitStaticLength has run.</summary>
    internal static char* staticText = (char*)Marshal.StringToHGlobalUni("");
    internal static uint staticLength;

    private static readonly byte[] Md5Shifts = { 7, 12, 17, 22, 5, 9, 14, 20, 4, 11, 16, 23, 6, 10, 15, 21 };

    /// <summary>
    /// The MD5 transform of one 64-byte block: four rounds of sixteen steps over the block's words,
    /// with the constants floor(|sin(i + 1)| * 2^32), added into the state at 0..15.
    /// </summary>
    internal static void Md5Transform(Cmd5* md5, byte* block)
    {
        uint* x = stackalloc uint[16];
        uint* v = stackalloc uint[4];
        uint* state = (uint*)md5;
        Md5Decode(md5, x, block, 64);
        for (int j = 0; j < 4; j++) v[j] = state[j];
        for (int i = 0; i < 64; i++)
        {
            // The registers turn each step: a, b, c, d, then d, a, b, c, and so on.
            int round = i / 16, q = i % 4;
            uint* a = v + (4 - q) % 4;
            uint b = v[(5 - q) % 4], c = v[(6 - q) % 4], d = v[(7 - q) % 4];
            uint s = Md5Shifts[round * 4 + q], k = (uint)(long)(Math.Abs(Math.Sin(i + 1)) * 4294967296.0);
            switch (round)
            {
                case 0: Md5FF(md5, a, b, c, d, x[i % 16], s, k); break;
                case 1: Md5GG(md5, a, b, c, d, x[(5 * i + 1) % 16], s, k); break;
                case 2: Md5HH(md5, a, b, c, d, x[(3 * i + 5) % 16], s, k); break;
                default: Md5II(md5, a, b, c, d, x[(7 * i) % 16], s, k); break;
            }
        }
        for (int j = 0; j < 4; j++) state[j] += v[j];
    }

    /// <summary>
    /// Pads a copy of the state with 0x80, zeros and the bit count, and encodes its words into the
    /// digest at 88; the state itself is left as it was, so more input may follow.
    /// </summary>
    internal static void Md5Final(Cmd5* md5)
    {
        Cmd5 copy = *md5;
        byte* bits = stackalloc byte[8];
        byte* padding = stackalloc byte[64];
        Md5Encode(&copy, bits, (uint*)((byte*)&copy + 16), 8);
        uint index = ((uint)*(int*)((byte*)&copy + 16) >> 3) & 63;
        padding[0] = 128;
        Md5Update(&copy, padding, index < 56 ? 56 - index : 120 - index);
        Md5Update(&copy, bits, 8);
        Md5Encode(md5, (byte*)md5 + 88, (uint*)&copy, 16);
    }

    /// <summary>
    /// Makes the eight brushes at 72..100 from the scheme's colours. GetDialogBrush (72) takes the
    /// background (4), GetControlBrush (76) the colour at 24, GetEditBrush (80) the edit background
    /// (28), GetListBrush (84) the panel (60), GetButtonBrush (88) the colour at 40,
    /// GetHighlightBrush (92) the colour at 20, the brush at 96 the alternate colour (56), and
    /// GetStatusBrush (100) the colour at 32.
    /// </summary>
    internal static void CreateBrushes(CHimDlgColors* colors)
    {
        int* colourOf = stackalloc int[] { 4, 24, 28, 60, 40, 20, 56, 32 };
        for (int i = 0; i < 8; i++)
        {
            *(HBRUSH__**)((byte*)colors + 72 + 4 * i) = CreateSolidBrush(*(uint*)((byte*)colors + colourOf[i]));
        }
    }

    /// <summary>
    /// Tells the window that the call struct's field at the offset changed: WM_USER (1024) with
    /// the offset and the struct.
    /// </summary>
    internal static void NotifyFieldChanged(CHimCallStruct* callStruct, HWND__* window, uint offset)
    {
        SendMessage(window, 1024u, offset, (int)callStruct);
    }

    /// <summary>
    /// Inserts at position when the vector is full: a larger block by VectorCalculateGrowth, the
    /// elements before and after position copied around the new one, then VectorChangeArray.
    /// Returns the new element.
    /// </summary>
    internal static uint* VectorEmplaceReallocate(std.vector_uint* vector, uint* position, uint* value)
    {
        uint* first = *(uint**)vector, last = *(uint**)((byte*)vector + 4);
        uint size = (uint)(last - first), at = (uint)(position - first);
        uint capacity = VectorCalculateGrowth(vector, size + 1u);
        uint* block = AllocateElements(VectorAllocator(vector), capacity);
        ConstructAt(block + at, value);
        memcpy(block, first, at * 4u);
        memcpy(block + at + 1, position, (size - at) * 4u);
        VectorChangeArray(vector, block, size + 1u, capacity);
        return block + at;
    }

    internal static uint VectorMaxSize(std.vector_uint* vector)
    {
        return AllocatorMaxSize(VectorAllocatorConst(vector));
    }

    /// <summary>The bytes for count elements; more than AllocatorMaxSize is refused.</summary>
    internal static uint GetAllocationSize(uint count)
    {
        if (count > AllocatorMaxSize(null)) throw new OutOfMemoryException("vector too long");
        return count * 4u;
    }

    /// <summary>Allocates bytes; none gives null. Deallocate frees what it gave.</summary>
    internal static void* Allocate(uint bytes)
    {
        return bytes == 0u ? null : (void*)Marshal.AllocHGlobal((int)bytes);
    }

    internal static void Deallocate(void* memory, uint bytes)
    {
        Marshal.FreeHGlobal((IntPtr)memory);
    }

    /// <summary>Adopting an iterator: an _Iterator_base0 keeps no link to its container.</summary>
    internal static void AdoptIterator(std._Iterator_base0* iterator, void* container)
    {
    }

    /// <summary>Orphaning a container's iterators: a _Container_base0 keeps no list of them.</summary>
    internal static void OrphanAllIterators(std._Container_base0* container)
    {
    }

    /// <summary>The number of contacts in the vector.</summary>
    internal static uint ContactVectorSize(std.vector_contact* contacts)
    {
        return (uint)(*(CCommonContactElement**)((byte*)contacts + 4) - *(CCommonContactElement**)contacts);
    }

    /// <summary>The address of the contact at index.</summary>
    internal static CCommonContactElement* ContactVectorAt(std.vector_contact* contacts, uint index)
    {
        return *(CCommonContactElement**)contacts + index;
    }

    /// <summary>The first place where subText stands in text, or null; an empty subText gives text.</summary>
    internal static char* FindSubstring(char* text, char* subText)
    {
        for (; ; text++)
        {
            int i = 0;
            while (subText[i] != '\0' && text[i] == subText[i]) i++;
            if (subText[i] == '\0') return text;
            if (*text == '\0') return null;
        }
    }

    /// <summary>Saves the window's rectangle as a binary value named after name and its control id.</summary>
    internal static void SaveWindowPlace(CRegTool* regTool, HWND__* hWnd, char* name)
    {
        tagRECT rect;
        GetWindowRect(hWnd, &rect);
        fixed (char* valueName = new string(name) + GetDlgCtrlID(hWnd))
        {
            RegSetValueExW(*(HKEY__**)((byte*)regTool + 8), valueName, 0u, 3u, (byte*)&rect, 16u);
        }
    }

    /// <summary>Moves the window to the rectangle SaveWindowPlace saved; 0 when none was saved, else 1.</summary>
    internal static int RestoreWindowPlace(CRegTool* regTool, HWND__* hWnd, char* name)
    {
        int* rect = stackalloc int[4];
        uint size = 16u, type;
        fixed (char* valueName = new string(name) + GetDlgCtrlID(hWnd))
        {
            if (RegQueryValueExW(*(HKEY__**)((byte*)regTool + 8), valueName, null, &type, (byte*)rect, &size) != 0 || size != 16u)
            {
                return 0;
            }
        }
        MoveWindow(hWnd, rect[0], rect[1], rect[2] - rect[0], rect[3] - rect[1], 1);
        return 1;
    }

    /// <summary>Centres the window over its owner, or over the desktop when it has none.</summary>
    internal static void GF_CenterWindow(HWND__* hWnd)
    {
        int* rect = stackalloc int[4];
        int* outer = stackalloc int[4];
        HWND__* owner = GetWindow(hWnd, 4u);
        GetWindowRect(hWnd, (tagRECT*)rect);
        GetWindowRect(owner != null ? owner : GetDesktopWindow(), (tagRECT*)outer);
        int width = rect[2] - rect[0], height = rect[3] - rect[1];
        MoveWindow(hWnd, (outer[0] + outer[2] - width) / 2, (outer[1] + outer[3] - height) / 2, width, height, 1);
    }

    /// <summary>Reads a string value (REG_SZ) into buffer; 0 on success, else a Win32 error code.</summary>
    internal static int LoadRegistryString(HKEY__* key, char* valueName, char* buffer, uint cchBuffer)
    {
        uint type, size = cchBuffer * 2u;
        int rc = RegQueryValueExW(key, valueName, null, &type, (byte*)buffer, &size);
        // 13 is ERROR_INVALID_DATA: the value is not a string.
        return rc == 0 && type != 1u ? 13 : rc;
    }

    private static readonly char* columnText = (char*)Marshal.AllocHGlobal(520);

    /// <summary>
    /// The header text of a column, by LVM_GETCOLUMNW (4191) with LVCF_TEXT; it stays in one
    /// buffer until the next call.
    /// </summary>
    internal static char* ListControl_GetColumnText(HWND__* hWnd, int column)
    {
        int* lvColumn = stackalloc int[11];
        lvColumn[0] = 4;
        *(char**)(lvColumn + 3) = columnText;
        lvColumn[4] = 260;
        columnText[0] = '\0';
        SendMessage(hWnd, 4191u, (uint)column, (int)lvColumn);
        return columnText;
    }

    /// <summary>An item's lParam, by LVM_GETITEMW (4171) with LVIF_PARAM.</summary>
    internal static void* ListControl_GetParam(HWND__* hWnd, int pos)
    {
        int* lvItem = stackalloc int[15];
        lvItem[0] = 4;
        lvItem[1] = pos;
        SendMessage(hWnd, 4171u, 0u, (int)lvItem);
        return (void*)lvItem[8];
    }
}
