using System;
using System.Linq;
using System.Text;

/// <summary>
/// Calls a few of the routines as the plug-in would: hashes a text, copies it to the clipboard,
/// stores it through the registry tool and reads it back, and prints what came back.
/// </summary>
internal static unsafe class Program
{
    private static void Main(string[] args)
    {
        string text = args.Length > 0 ? args[0] : "0301 5550100";
        Cmd5 md5;
        Module1.Md5Construct(&md5);
        fixed (byte* bytes = Encoding.UTF8.GetBytes(text)) Module1.Md5Update(&md5, bytes, (uint)Encoding.UTF8.GetByteCount(text));
        byte* digest = Module1.Md5GetDigest(&md5);
        Console.WriteLine("MD5: " + string.Concat(Enumerable.Range(0, 16).Select(i => digest[i].ToString("x2"))));

        fixed (char* value = text)
        {
            Console.WriteLine("copied to the clipboard: " + Module1.CopyToClipboard(null, value, 1));
            CRegTool tool = default;
            char* read = stackalloc char[128];
            fixed (char* key = "Software\\PluginSearch", name = "LastCall", fallback = "")
            {
                Module1.RegTool_Open(&tool, (HKEY__*)0x80000001, key);
                Module1.RegTool_WriteString(&tool, name, value);
                Module1.RegTool_ReadString(&tool, name, read, 128, fallback);
                Module1.RegTool_Close(&tool);
            }
            Console.WriteLine("read back from the registry: " + new string(read));
        }
    }
}
