using System;
using System.Runtime.InteropServices;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>What the tests need beside Module1: zeroed native blocks, and a window or list view made through the stand-in.</summary>
internal static unsafe class Native
{
    [DllImport("user32.dll")] internal static extern HWND__* CreateWindowExW(uint exStyle, char* className, char* windowName, uint style, int x, int y, int width, int height, HWND__* parent, int id, void* instance, void* param);
    [DllImport("user32.dll")] internal static extern void* GetClipboardData(uint format);
    [DllImport("user32.dll")] internal static extern int GetWindowLongW(HWND__* hWnd, int index);

    internal static T* Zeroed<T>(int size) where T : unmanaged
    {
        var block = (byte*)Marshal.AllocHGlobal(size);
        for (int i = 0; i < size; i++) block[i] = 0;
        return (T*)block;
    }

    internal static char* Text(string text) => (char*)Marshal.StringToHGlobalUni(text);

    internal static HWND__* Window(string className, HWND__* parent = null, int id = 0, int x = 0, int y = 0)
    {
        // WS_CHILD (0x40000000) when there is a parent.
        return CreateWindowExW(0, Text(className), null, parent == null ? 0u : 0x40000000u, x, y, 200, 100, parent, id, null, null);
    }
}
