/*
 * Drives the native routines through Module1 and checks what they leave behind: raw blocks from
 * Native.Zeroed or stackalloc stand for the native objects, and each test writes or reads their
 * fields at the byte offsets that NativeTypes documents. The tests cover the clipboard, safe
 * string copies and formatting, list view helpers, MD5, registry access, window placement, dialog
 * colours and fonts, search results, the growing vector and the contact list. A test that opens a
 * registry key, window or clipboard finishes reading from it before closing or freeing it. The
 * helpers Md5, Key, Call and BrushColour build or inspect one native object each, so the tests can
 * stay short.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using Xunit;
using static Native;

public unsafe class RoutineTests
{
    /// <summary>
    /// HRESULTs the safe string routines return: Truncated when the copy was cut to fit the buffer,
    /// InvalidArgument for a zero size.
    /// </summary>
    private const int Truncated = -2147024774, InvalidArgument = -2147024809;
    /// <summary>
    /// Predefined registry root handles, passed as parents to the RegTool routines.
    /// </summary>
    private static readonly HKEY__* CurrentUser = (HKEY__*)0x80000001, LocalMachine = (HKEY__*)0x80000002;

    [Fact]
    public void Clipboard_CopiedTextReadsBackAndClearEmptiesIt()
    {
        // Format 13 is the one the text is read back in; GlobalLock turns the clipboard handle
        // into the wide string.
        Assert.Equal(1, Module1.CopyToClipboard(null, Text("hello"), 1));
        Module1.OpenClipboard(null);
        Assert.Equal("hello", new string((char*)Module1.GlobalLock(GetClipboardData(13))));
        Module1.CloseClipboard();
        Module1.ClearClipBoard(null);
        Module1.OpenClipboard(null);
        Assert.True(GetClipboardData(13) == null);
        Module1.CloseClipboard();
    }

    [Fact]
    public void SafeStrings_CopyTruncateAndRejectABadSize()
    {
        char* buffer = stackalloc char[10];
        Assert.Equal(0, Module1.StringCchCopyW(buffer, 10, Text("abc")));
        Assert.Equal("abc", new string(buffer));
        // A 4-character buffer takes three characters plus the terminator, so "hello" becomes
        // "hel" and the truncation code is returned.
        Assert.Equal(Truncated, Module1.StringCchCopyW(buffer, 4, Text("hello")));
        Assert.Equal("hel", new string(buffer));
        Assert.Equal(InvalidArgument, Module1.StringCchCopyW(buffer, 0, Text("x")));
        // The N variant stops after 3 source characters even though the buffer could hold all six.
        Assert.Equal(0, Module1.StringCchCopyNW(buffer, 10, Text("abcdef"), 3));
        Assert.Equal("abc", new string(buffer));
        sbyte* narrow = stackalloc sbyte[3];
        // The narrow copy truncates the same way: a 3-byte buffer keeps two characters and the
        // terminator.
        fixed (byte* source = new byte[] { 120, 121, 122, 0 })
            Assert.Equal(Truncated, Module1.StringCchCopyA(narrow, 3, (sbyte*)source));
        Assert.Equal("xy", new string(narrow));
    }

    [Fact]
    public void SafeStrings_PrintfFormatsTheArgumentsAndReportsACutShort()
    {
        char* buffer = stackalloc char[20];
        int* args = stackalloc int[2];
        // The argument block is a 32-bit va_list, so the string pointer is stored as an int beside
        // the integer.
        args[0] = (int)Text("Bob");
        args[1] = -42;
        Assert.Equal(0, Module1.StringCchVPrintfW(buffer, 20, Text("%s is %03d|%x"), (sbyte*)args));
        // Width 3 adds no padding to "-42", which is already three characters; only the first 12
        // characters are compared.
        Assert.Equal("Bob is -42|0", new string(buffer).Substring(0, 12));
        Assert.Equal(Truncated, Module1.StringCchVPrintfW(buffer, 5, Text("%s is %d"), (sbyte*)args));
        // A 5-character buffer keeps four characters, "Bob ", and reports truncation.
        Assert.Equal("Bob ", new string(buffer));
    }

    [Fact]
    public void ListView_HelpersFindColumnsSelectionChecksAndDelete()
    {
        HWND__* list = Window("SysListView32");
        int* column = stackalloc int[11];
        column[0] = 4;
        foreach (var (name, at) in new[] { ("Name", 0), ("Phone", 1) })
        {
            *(char**)(column + 3) = Text(name);
            // Inserts each header at its index; the column block's text pointer lives at int
            // offset 3.
            Module1.SendMessage(list, 4193, (uint)at, (int)column);
        }
        int* item = stackalloc int[15];
        // The three states pair with the checks below: item 0 reads as checked (1), item 1 as
        // unchecked (0) and selected, item 2 as having no check state (-1).
        uint[] states = { 0x2000, 0x1000 | 2, 0 };
        for (int i = 0; i < 3; i++)
        {
            // Each item is given its own 8-byte heap block as its parameter.
            item[0] = 4 | 8; item[1] = i; item[3] = (int)states[i]; item[4] = -1; item[8] = (int)Marshal.AllocHGlobal(8);
            Module1.SendMessage(list, 4173, 0, (int)item);
        }
        Assert.Equal(2, Module1.ListControl_GetColumnCount(list));
        Assert.Equal(1, Module1.ListControl_GetColPos(list, Text("Phone")));
        Assert.Equal(-1, Module1.ListControl_GetColPos(list, Text("phone")));
        Assert.Equal(1, Module1.ListControl_GetSelectedItem(list));
        // IsItemSelected returns the masked state bit, 2, not a plain true.
        Assert.Equal(2, Module1.ListControl_IsItemSelected(list, 1));
        Assert.Equal(new[] { 1, 0, -1 }, new[] { 0, 1, 2 }.Select(i => Module1.ListControl_IsItemChecked(list, i)));
        Module1.ListControl_SetExtraParameter(list, 4, 1);
        Assert.Equal(4, Module1.SendMessage(list, 4151, 0, 0));
        Module1.ListControl_DeleteItem(list, 1, 1);
        // Deleting the only selected item leaves no selection, so GetSelectedItem falls back to
        // -1.
        Assert.Equal(-1, Module1.ListControl_GetSelectedItem(list));
        Module1.ListControl_DeleteAllItems(list, 1);
        Assert.Equal(0, Module1.SendMessage(list, 4100, 0, 0));
    }

    /// <summary>
    /// Feeds the input in two Md5Update calls so the digest also covers data that is buffered
    /// across calls; the 16 digest bytes come back as lowercase hex.
    /// </summary>
    private static string Md5(byte[] input, int firstChunk)
    {
        Cmd5* md5 = Module1.Md5Construct(Zeroed<Cmd5>(104));
        fixed (byte* data = input)
        {
            Module1.Md5Update(md5, data, (uint)firstChunk);
            Module1.Md5Update(md5, data + firstChunk, (uint)(input.Length - firstChunk));
        }
        byte* digest = Module1.Md5GetDigest(md5);
        return string.Concat(Enumerable.Range(0, 16).Select(i => digest[i].ToString("x2")));
    }

    [Fact]
    public void Md5_OfAbcAndOfAHundredBytesInTwoPieces()
    {
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", Md5(new byte[] { 97, 98, 99 }, 1));
        byte[] input = Enumerable.Range(0, 100).Select(i => (byte)(i * 7)).ToArray();
        string expected = string.Concat(MD5.Create().ComputeHash(input).Select(b => b.ToString("x2")));
        // Splitting 100 bytes at 60 leaves a partial 64-byte block after the first call, which the
        // second call must complete; the result must equal the framework's MD5.
        Assert.Equal(expected, Md5(input, 60));
    }

    /// <summary>
    /// Reads the open key handle CRegTool keeps at +8.
    /// </summary>
    private static HKEY__* Key(CRegTool* tool) => *(HKEY__**)((byte*)tool + 8);

    [Fact]
    public void RegTool_WritesReadsDeletesAndFallsBackToTheDefault()
    {
        CRegTool* tool = Zeroed<CRegTool>(20);
        Assert.Equal(0, Module1.RegTool_Open(tool, CurrentUser, Text("Software\\Search\\Test")));
        // The disposition at +12 reads 1 after Open on a key that the test expects to be newly
        // created.
        Assert.Equal(1u, *(uint*)((byte*)tool + 12));
        Assert.Equal(0, Module1.RegTool_WriteString(tool, Text("Name"), Text("Alice")));
        char* buffer = stackalloc char[16];
        // The lookup uses "name" for a value written as "Name" and still finds it; a hit returns
        // 1.
        Assert.Equal(1, Module1.RegTool_ReadString(tool, Text("name"), buffer, 16, Text("none")));
        Assert.Equal("Alice", new string(buffer));
        Module1.RegTool_DeleteValue(tool, Text("Name"));
        // Once the value is gone, the default "none" is copied into the buffer and 0 is returned.
        Assert.Equal(0, Module1.RegTool_ReadString(tool, Text("Name"), buffer, 16, Text("none")));
        Assert.Equal("none", new string(buffer));
        Module1.RegTool_Close(tool);
        // Close clears the stored handle, so the same block can be opened again.
        Assert.True(Key(tool) == null);
        Module1.RegTool_DeleteKey(tool, CurrentUser, Text("Software\\Search"), Text("Test"));
        // After the subkey is deleted, OpenExisting reports 2 instead of creating it.
        Assert.Equal(2, Module1.RegTool_OpenExisting(tool, CurrentUser, Text("Software\\Search\\Test")));
    }

    [Fact]
    public void RegTool_Open_FallsBackToReadOnlyWhereItMayNotWrite()
    {
        CRegTool* tool = Zeroed<CRegTool>(20);
        // Open still succeeds on this root, but the next write is refused with 5, and a subkey
        // that doesn't exist can't be made, giving 2.
        Assert.Equal(0, Module1.RegTool_Open(tool, LocalMachine, Text("SOFTWARE")));
        Assert.Equal(5, Module1.RegTool_WriteString(tool, Text("Name"), Text("x")));
        Assert.Equal(2, Module1.RegTool_Open(tool, LocalMachine, Text("SOFTWARE\\New")));
    }

    [Fact]
    public void RegTool_SavesAndRestoresWindowsAndCentresAnUnsavedOne()
    {
        CRegTool* tool = Zeroed<CRegTool>(20);
        Module1.RegTool_Open(tool, CurrentUser, Text("Software\\Search\\Windows"));
        HWND__* dialog = Window("Dialog", x: 10, y: 20), child = Window("Button", dialog, 7, 5, 5);
        // Both windows are 200 by 100; the dialog sits at 10,20 and the child is item 7 at 5,5.
        Module1.RegTool_SaveWindows(tool, dialog, Text("Main"), 1);
        Module1.MoveWindow(dialog, 300, 300, 50, 50, 1);
        Module1.MoveWindow(child, 1, 1, 10, 10, 1);
        // With the last argument 1, restoring also moves the child back, undoing both MoveWindow
        // calls.
        Module1.RegTool_RestoreWindows(tool, dialog, Text("Main"), 1);
        int* rect = stackalloc int[4];
        Module1.GetWindowRect(dialog, (tagRECT*)rect);
        Assert.Equal(new[] { 10, 20, 210, 120 }, new[] { rect[0], rect[1], rect[2], rect[3] });
        Module1.GetWindowRect(child, (tagRECT*)rect);
        Assert.Equal(new[] { 5, 5, 205, 105 }, new[] { rect[0], rect[1], rect[2], rect[3] });
        HWND__* other = Window("Dialog");
        Module1.RegTool_RestoreWindows(tool, other, Text("Other"), 0);
        Module1.GetWindowRect(other, (tagRECT*)rect);
        // "Other" was never saved, so the window is centred: a 200-by-100 window in a 1024-by-768
        // area gives (1024-200)/2 = 412 and (768-100)/2 = 334.
        Assert.Equal(new[] { 412, 334 }, new[] { rect[0], rect[1] });
        string file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".reg");
        Module1.RegTool_SaveKey(tool, Text(file));
        // The export begins with the value "Main0", whose 16-byte record starts with 10, the saved
        // left edge, written as little-endian hex.
        Assert.StartsWith("Main0 3 16 0a000000", File.ReadAllText(file));
    }

    [Fact]
    public void RegTool_ViewFlagsAndStaticLength()
    {
        CRegTool* tool = Zeroed<CRegTool>(20);
        *(int*)((byte*)tool + 16) = 256 | 1;
        // Use32BitView swaps the 256 bit for 512 and keeps the 1 bit; ClearViewFlags then drops
        // both view bits.
        Module1.RegTool_Use32BitView(tool);
        Assert.Equal(512 | 1, *(int*)((byte*)tool + 16));
        Module1.RegTool_ClearViewFlags(tool);
        Assert.Equal(1, *(int*)((byte*)tool + 16));
        Module1.staticText = Text("abcd");
        // staticLength becomes the character count of staticText, 4 for "abcd".
        Module1.InitStaticLength();
        Assert.Equal(4u, Module1.staticLength);
    }

    [Fact]
    public void ThinWrappers_ReachFilesIniTextBrushesAndWindows()
    {
        string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()), ini = Path.Combine(dir, "a.ini");
        Assert.Equal(1, Module1.CreateDirectory(Text(dir), null));
        File.WriteAllText(ini, "[Other]\nKey=no\n[Search]\n Key = found \n");
        Assert.Equal(1, Module1.CopyFile(Text(ini), Text(ini + ".bak"), 1));
        // The second copy fails because the target already exists and overwriting is refused.
        Assert.Equal(0, Module1.CopyFile(Text(ini), Text(ini + ".bak"), 1));
        char* buffer = stackalloc char[16];
        // Section and key match regardless of case and the spaces around " found " are trimmed, so
        // 5 characters are returned.
        Assert.Equal(5u, Module1.GetPrivateProfileString(Text("search"), Text("key"), Text("dflt"), buffer, 16, Text(ini + ".bak")));
        Assert.Equal("found", new string(buffer));
        Module1.GetPrivateProfileString(Text("Search"), Text("Missing"), Text("dflt"), buffer, 16, Text(ini));
        Assert.Equal("dflt", new string(buffer));
        Assert.Equal(1, Module1.DeleteFile(Text(ini)));
        Assert.False(File.Exists(ini));
        Assert.Equal(1, Module1.MessageBox(null, Text("hi"), Text("caption"), 0));
        Assert.Equal(32, Module1.DrawText(null, Text("one\ntwo"), -1, Zeroed<tagRECT>(16), 0));
        int* logBrush = stackalloc int[3];
        // GetObject fills the 12-byte brush record, whose second int holds the colour.
        Assert.Equal(12, Module1.GetObject(Module1.CreateSolidBrush(0x123456), 12, logBrush));
        Assert.Equal(0x123456, logBrush[1]);
        char* text = Text("find the needle");
        // "find the " is 9 characters, so the match points 9 characters into the text.
        Assert.True(Module1.wcsstr(text, Text("needle")) == text + 9);
        Assert.True(Module1.wcsstr(text, Text("pin")) == null);
    }

    /// <summary>
    /// Builds a call block with count at +5024 and one 3908-byte result per identifier from +5028,
    /// each identifier at +2052 in its result; the call string is always "0301 555".
    /// </summary>
    private static CHimCallStruct* Call(int count, params string[] ids)
    {
        var call = Zeroed<CHimCallStruct>(20660);
        *(int*)((byte*)call + 5024) = count;
        for (int i = 0; i < ids.Length; i++)
            fixed (char* id = ids[i]) Module1.StringCchCopyW((char*)((byte*)call + 5028 + 3908 * i + 2052), 64, id);
        fixed (char* number = "0301 555") Module1.StringCchCopyW((char*)((byte*)call + 4896), 64, number);
        return call;
    }

    [Fact]
    public void SearchResults_CountSelectAndMatchTheCall()
    {
        CHimCallStruct* call = Call(2, "first", "second");
        Assert.Equal(2u, Module1.GetSearchResultCount(call));
        Module1.SelectSearchResult(call, null, 1);
        // The selected result is returned only while its identifier equals the text given, so
        // "first" gets null.
        Assert.True(Module1.GetCurrentSearchResult(call, Text("second")) == Module1.GetSearchResult(call, 1));
        Assert.True(Module1.GetCurrentSearchResult(call, Text("first")) == null);
        Assert.Equal(1, Module1.MatchesCallString(call, Text("0301 555")));
        // Only the whole call string matches; a prefix returns 0.
        Assert.Equal(0, Module1.MatchesCallString(call, Text("0301")));
    }

    [Fact]
    public void SearchResults_IndexFourOrMoreIsSlotZero_AndZeroCountWithAFirstSlotIsOne()
    {
        CHimCallStruct* call = Call(0);
        // There are four result slots, and any index from 4 up falls back to slot 0.
        Assert.True(Module1.GetSearchResult(call, 4) == Module1.GetSearchResult(call, 0));
        Assert.Equal(0u, Module1.GetSearchResultCount(call));
        *(char*)((byte*)call + 5032) = 'x';
        Assert.Equal(1u, Module1.GetSearchResultCount(call));
    }

    private static int BrushColour(HBRUSH__* brush)
    {
        int* logBrush = stackalloc int[3];
        // Returns the brush colour, or -1 once GetObject can no longer read the brush because it
        // has been deleted.
        return Module1.GetObject(brush, 12, logBrush) == 12 ? logBrush[1] : -1;
    }

    [Fact]
    public void Colours_SchemeSetsColoursAndBrushes_ReleaseClearsThem()
    {
        CHimDlgColors* colours = Zeroed<CHimDlgColors>(104);
        Module1.ApplyColorScheme(colours, 1);
        Assert.Equal(new uint[] { 4144959, 12615808, 16448255, 8355711, 9211020, 15138815 },
                     new[] { Module1.GetBackgroundColor(colours), Module1.GetAccentColor(colours), Module1.GetTextColor(colours),
                             Module1.GetBorderColor(colours), Module1.GetEditBackgroundColor(colours), Module1.GetEditTextColor(colours) });
        HBRUSH__* dialog = Module1.GetDialogBrush(colours);
        // The dialog brush takes the background colour and the list brush the edit background
        // colour.
        Assert.Equal(4144959, BrushColour(dialog));
        Assert.Equal(9211020, BrushColour(Module1.GetListBrush(colours)));
        Module1.ReleaseColors(colours);
        // ReleaseColors deletes the brushes, so the saved handle no longer reads, and it also
        // zeroes the colour and brush fields.
        Assert.Equal(-1, BrushColour(dialog));
        Assert.True(Module1.GetDialogBrush(colours) == null);
        Assert.Equal(0u, Module1.GetBackgroundColor(colours));
    }

    [Fact]
    public void Colours_SchemeAboveFourLeavesZeroAndNoBrushes()
    {
        CHimDlgColors* colours = Zeroed<CHimDlgColors>(104);
        Module1.ApplyColorScheme(colours, 0);
        // After scheme 5 the colours read 0 and no brush is present.
        Module1.ApplyColorScheme(colours, 5);
        Assert.Equal(0u, Module1.GetTextColor(colours));
        Assert.True(Module1.GetStatusBrush(colours) == null);
    }

    [Fact]
    public void Fonts_ApplyToADialogItemAndRelease()
    {
        CHimDlgFonts* fonts = Zeroed<CHimDlgFonts>(16);
        var font = Module1.CreateSolidBrush(1);
        *(int*)((byte*)fonts + 8) = (int)font;
        HWND__* dialog = Window("Dialog"), item = Window("Edit", dialog, 12);
        Module1.ApplyDialogItemFont(fonts, dialog, 12);
        Assert.Equal((int)font, Module1.SendMessage(item, 49, 0, 0));
        // Applying the font also leaves 2 in the item's window long at -21.
        Assert.Equal(2, GetWindowLongW(item, -21));
        Module1.ReleaseFonts(fonts);
        // ReleaseFonts zeroes the slot and deletes the object, which GetObject then can't read.
        Assert.Equal(0, *(int*)((byte*)fonts + 8));
        Assert.Equal(-1, BrushColour((HBRUSH__*)font));
    }

    [Fact]
    public void Vector_GrowsByHalfKeepsItsElementsAndFinds()
    {
        std.vector_uint* vector = Zeroed<std.vector_uint>(12);
        var capacities = new System.Collections.Generic.List<uint>();
        for (uint i = 1; i <= 10; i++)
        {
            Module1.VectorPushBack(vector, &i);
            capacities.Add(Module1.VectorCapacity(vector));
        }
        // Capacity grows by half of itself, or just enough for the new element when half is too
        // little: 0 to 1, 1 to 2, 2 to 3, 3 to 4, 4 to 6, 6 to 9, 9 to 13.
        Assert.Equal(new uint[] { 1, 2, 3, 4, 6, 6, 9, 9, 9, 13 }, capacities);
        std._Vector_iterator* begin = Zeroed<std._Vector_iterator>(4), end = Zeroed<std._Vector_iterator>(4);
        uint* first = Module1.UnwrapIterator(Module1.VectorBegin(vector, begin));
        uint* last = Module1.UnwrapIterator(Module1.VectorEnd(vector, end));
        Assert.Equal(Enumerable.Range(1, 10).Select(i => (uint)i), Enumerable.Range(0, 10).Select(i => first[i]));
        Assert.True(Module1.IteratorsDiffer((std._Vector_const_iterator*)begin, (std._Vector_const_iterator*)end));
        // FindTrivial returns a pointer to the first match, 7 at index 6, or the end pointer when
        // nothing matches.
        Assert.True(Module1.FindTrivial(first, last, 7) == first + 6);
        Assert.True(Module1.FindTrivial(first, last, 70) == last);
    }

    [Fact]
    public void ContactList_GivesTheContactAtAnIndexAndNullPastTheEnd()
    {
        CContactList* list = Zeroed<CContactList>(16);
        var elements = (CCommonContactElement*)Marshal.AllocHGlobal(3);
        *(CCommonContactElement**)((byte*)list + 4) = elements;
        *(CCommonContactElement**)((byte*)list + 8) = elements + 3;
        Assert.True(Module1.GetContactById(list, 2) == elements + 2);
        // Index 3 equals the element count and so gives null instead of a pointer past the end.
        Assert.True(Module1.GetContactById(list, 3) == null);
    }
}
