/*
 * Reads search results out of a raw call structure by byte offset, manages dialog colour, brush
 * and font handles, and supplies bounded wide-string helpers, the element steps of a growable uint
 * array and a contact lookup by position. Search results sit in four fixed slots of 3908 bytes
 * starting at offset 5028. The selected slot index at offset 32 is written by SelectSearchResult
 * and read by GetCurrentSearchResult. ApplyColorScheme first frees old brushes through
 * ReleaseColors, which then zeroes every slot through ResetColors; it then fills the colour slots
 * at offsets 4 to 68 and builds brushes, and the getters read those slots afterwards. The array
 * helpers work on three pointers at offsets 0, 4 and 8 (first, end and capacity end), and several
 * of them only return or forward their argument.
 */
using System;

internal partial class Module1
{
    internal static unsafe uint GetSearchResultCount(CHimCallStruct* callStruct)
    {
        uint count = *(uint*)((nint)callStruct + 5024);
        // A stored count of zero still reports one result when the 16-bit value 4 bytes into the
        // first result slot (5028 + 4) is nonzero, so slot 0 stays reachable while the count field
        // at 5024 is zero.
        if (count == 0u && *(ushort*)((nint)callStruct + 5028 + 4) != 0)
        {
            count = 1u;
        }
        return count;
    }

    internal static unsafe tag_search_result_struct* GetSearchResult(CHimCallStruct* callStruct, uint index)
    {
        // An index of 4 or more falls back to slot 0, so the returned pointer lies in one of the
        // four slots instead of past the last one.
        if (index >= 4u)
        {
            index = 0u;
        }
        // Slot i starts at 5028 + i * 3908; index 2 gives 5028 + 7816 = 12844 bytes from the start
        // of the call structure.
        return (tag_search_result_struct*)((nint)callStruct + 5028 + (int)(index * 3908u));
    }

    internal static unsafe tag_search_result_struct* GetCurrentSearchResult(CHimCallStruct* callStruct, char* id)
    {
        // Uses the index stored at offset 32 by SelectSearchResult; through GetSearchResult an
        // index of 4 or more reads slot 0.
        tag_search_result_struct* result = Module1.GetSearchResult(callStruct, *(uint*)((nint)callStruct + 32));
        // The wide string 2052 bytes into the slot must equal id exactly; on any mismatch null is
        // returned, so callers must check for null before using the result.
        if (Module1.wcscmp((char*)((nint)result + 2052), id) != 0)
        {
            result = null;
        }
        return result;
    }

    internal static unsafe int MatchesCallString(CHimCallStruct* callStruct, char* text)
    {
        // Turns wcscmp's zero-on-match into 1 when text equals the wide string at offset 4896, and
        // 0 otherwise.
        return (Module1.wcscmp(text, (char*)((nint)callStruct + 4896)) != 0) ? 0 : 1;
    }

    internal static unsafe void SelectSearchResult(CHimCallStruct* callStruct, HWND__* window, uint index)
    {
        *(int*)((nint)callStruct + 32) = (int)index;
        // The index is stored before NotifyFieldChanged runs, so NotifyFieldChanged sees the new
        // selection at offset 32. The index is not range-checked here; GetSearchResult later maps 4
        // or more to slot 0.
        Module1.NotifyFieldChanged(callStruct, window, 32u);
    }

    /// <summary>
    /// Formats into pszDest, allowing at most cchDest - 1 characters plus a terminator, and reports
    /// the length written. With cchDest 10 the limit is 9: output of 5 characters returns 0 with
    /// length 5; output of exactly 9 gets its terminator added at index 9 and returns 0; longer
    /// output is cut to 9 characters and returns -2147024774.
    /// </summary>
    internal static unsafe int StringVPrintfWorker(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList)
    {
        int result = 0;
        uint num = 0u;
        // One slot is kept back for the terminator, so cchDest must be at least 1.
        uint num2 = cchDest - 1u;
        int num3 = _vsnwprintf(pszDest, num2, pszFormat, argList);
        // _vsnwprintf gives a negative value when the output did not fit, so that case and a count
        // over the limit are both handled as truncation.
        if (num3 < 0 || (uint)num3 > num2)
        {
            pszDest += num2;
            *pszDest = '\0';
            num = num2;
            result = -2147024774;
        }
        else if (num3 == (int)num2)
        {
            // When the output exactly fills the limit, _vsnwprintf writes no terminator, so one is
            // placed at index num2 here.
            pszDest += num2;
            *pszDest = '\0';
            num = num2;
        }
        else
        {
            // Shorter output was already terminated by _vsnwprintf, and its return value is the
            // new length.
            num = (uint)num3;
        }
        // The length out-parameter is optional; null skips the write.
        if (pcchNewDestLength != null)
        {
            *pcchNewDestLength = num;
        }
        return result;
    }

    /// <summary>
    /// Counts characters before the terminator, looking at no more than cchMax of them. For "abc"
    /// with cchMax 10 the loop stops with cchMax at 7, so the length is 10 - 7 = 3 and the result
    /// is 0.
    /// </summary>
    internal static unsafe int StringLengthWorker(char* psz, uint cchMax, uint* pcchLength)
    {
        int num = 0;
        // The starting limit is kept so the length can be derived from how much of it the loop
        // used up.
        uint num2 = cchMax;
        while (cchMax != 0u && *psz != 0)
        {
            psz++;
            cchMax -= 1u;
        }
        // Reaching zero means no terminator was found within cchMax characters, which covers a
        // cchMax of 0 and a string of exactly cchMax characters; the result is -2147024809 and any
        // reported length is 0.
        if (cchMax == 0u)
        {
            num = -2147024809;
        }
        if (pcchLength != null)
        {
            if (num >= 0)
            {
                *pcchLength = num2 - cchMax;
            }
            else
            {
                *pcchLength = 0;
            }
        }
        return num;
    }

    /// <summary>
    /// Checks cchDest against cchMax and only then measures pszDest; when the check fails the
    /// length is set to 0 without measuring.
    /// </summary>
    internal static unsafe int StringValidateDestAndLength(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax)
    {
        int num = Module1.StringValidateDest(pszDest, cchDest, cchMax);
        if (num >= 0)
        {
            // Measuring is bounded by cchDest, so a buffer with no terminator inside cchDest
            // characters fails instead of being read past its end.
            num = Module1.StringLengthWorker(pszDest, cchDest, pcchDestLength);
        }
        else
        {
            *pcchDestLength = 0;
        }
        return num;
    }

    /// <summary>
    /// Accepts cchDest from 1 to cchMax inclusive; 0 or any larger value returns -2147024809.
    /// </summary>
    internal static unsafe int StringValidateDest(char* pszDest, uint cchDest, uint cchMax)
    {
        int result = 0;
        if (cchDest == 0u || cchDest > cchMax)
        {
            result = -2147024809;
        }
        return result;
    }

    /// <summary>
    /// Copies from pszSrc until the destination is full, cchToCopy characters are taken or the
    /// source terminator is met, then terminates the destination; cchDest must be at least 1.
    /// </summary>
    internal static unsafe int StringCopyWorker(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy)
    {
        int result = 0;
        uint num = 0u;
        // With source "hi" and cchDest 4, the loop ends on the terminator after 2 characters, so
        // the terminator lands at index 2, the length is 2 and the result 0.
        while (cchDest != 0u && cchToCopy != 0u && *pszSrc != 0)
        {
            char num2 = *pszSrc;
            pszSrc++;
            *pszDest = num2;
            pszDest++;
            cchDest -= 1u;
            cchToCopy -= 1u;
            num += 1u;
        }
        // A full destination means the source did not fit: the last copied character is replaced
        // by the terminator and the count drops by one. With cchDest 4 and source "hello", "hell"
        // is copied, then index 3 becomes the terminator, leaving "hel", length 3 and result
        // -2147024774.
        if (cchDest == 0u)
        {
            pszDest--;
            num -= 1u;
            result = -2147024774;
        }
        *pszDest = '\0';
        if (pcchNewDestLength != null)
        {
            *pcchNewDestLength = num;
        }
        return result;
    }

    /// <summary>
    /// Rebuilds the colour set for schemes 0 to 4, mapping each colour through GetNearestColor on a
    /// screen device context and then creating brushes. Any other scheme value leaves all colour
    /// and brush slots zero, because the release step has already cleared them.
    /// </summary>
    internal static unsafe void ApplyColorScheme(CHimDlgColors* colors, uint scheme)
    {
        // Deleting the brushes of an earlier call before their slots are overwritten keeps
        // repeated calls from leaking them.
        Module1.ReleaseColors(colors);
        // A null window gives a device context for the whole screen; it is released after the
        // switch on every path, including an unknown scheme.
        HDC__* windowDC = GetWindowDC(null);
        switch (scheme)
        {
            case 0u:
                {
                    // Each case names four colours that go into more than one slot and writes the
                    // rest directly; in every case slots 48 and 64 both receive the text colour.
                    uint background = 16777215u;
                    uint alternate = 16119285u;
                    uint panel = 16579836u;
                    uint text = 0u;
                    *(uint*)((nint)colors + 4) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 8) = Module1.GetNearestColor(windowDC, 12599360u);
                    *(uint*)((nint)colors + 12) = Module1.GetNearestColor(windowDC, 0u);
                    *(uint*)((nint)colors + 16) = Module1.GetNearestColor(windowDC, 10526880u);
                    *(uint*)((nint)colors + 20) = Module1.GetNearestColor(windowDC, 14120960u);
                    *(uint*)((nint)colors + 24) = Module1.GetNearestColor(windowDC, 12632256u);
                    *(uint*)((nint)colors + 28) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 32) = Module1.GetNearestColor(windowDC, 13421772u);
                    *(uint*)((nint)colors + 36) = Module1.GetNearestColor(windowDC, 8421504u);
                    *(uint*)((nint)colors + 40) = Module1.GetNearestColor(windowDC, 15790320u);
                    *(uint*)((nint)colors + 44) = Module1.GetNearestColor(windowDC, 0u);
                    *(uint*)((nint)colors + 48) = Module1.GetNearestColor(windowDC, text);
                    *(uint*)((nint)colors + 52) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 56) = Module1.GetNearestColor(windowDC, alternate);
                    *(uint*)((nint)colors + 60) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 68) = Module1.GetNearestColor(windowDC, 255u);
                    *(uint*)((nint)colors + 64) = Module1.GetNearestColor(windowDC, text);
                    // CreateBrushes is called only after every colour slot is filled.
                    Module1.CreateBrushes(colors);
                    break;
                }
            // Fills the same slots in the same order as case 0, with this scheme's values.
            case 1u:
                {
                    uint background = 4144959u;
                    uint alternate = 6579300u;
                    uint panel = 9211020u;
                    uint text = 15138815u;
                    *(uint*)((nint)colors + 4) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 8) = Module1.GetNearestColor(windowDC, 12615808u);
                    *(uint*)((nint)colors + 12) = Module1.GetNearestColor(windowDC, 16448255u);
                    *(uint*)((nint)colors + 16) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 20) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 24) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 28) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 32) = Module1.GetNearestColor(windowDC, 2960685u);
                    *(uint*)((nint)colors + 36) = Module1.GetNearestColor(windowDC, 5592405u);
                    *(uint*)((nint)colors + 40) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 44) = Module1.GetNearestColor(windowDC, 2162687u);
                    *(uint*)((nint)colors + 48) = Module1.GetNearestColor(windowDC, text);
                    *(uint*)((nint)colors + 52) = Module1.GetNearestColor(windowDC, 12632256u);
                    *(uint*)((nint)colors + 56) = Module1.GetNearestColor(windowDC, alternate);
                    *(uint*)((nint)colors + 60) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 68) = Module1.GetNearestColor(windowDC, 49344u);
                    *(uint*)((nint)colors + 64) = Module1.GetNearestColor(windowDC, text);
                    // Brushes are created from the colours just stored, so they match this scheme.
                    Module1.CreateBrushes(colors);
                    break;
                }
            case 2u:
                {
                    uint background = 16579836u;
                    uint alternate = 15790330u;
                    uint panel = 16777215u;
                    uint text = 4144959u;
                    *(uint*)((nint)colors + 4) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 8) = Module1.GetNearestColor(windowDC, 16744576u);
                    *(uint*)((nint)colors + 12) = Module1.GetNearestColor(windowDC, 4144959u);
                    *(uint*)((nint)colors + 16) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 20) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 24) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 28) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 32) = Module1.GetNearestColor(windowDC, 16119285u);
                    *(uint*)((nint)colors + 36) = Module1.GetNearestColor(windowDC, 14606046u);
                    *(uint*)((nint)colors + 40) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 44) = Module1.GetNearestColor(windowDC, 16727871u);
                    *(uint*)((nint)colors + 48) = Module1.GetNearestColor(windowDC, text);
                    *(uint*)((nint)colors + 52) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 56) = Module1.GetNearestColor(windowDC, alternate);
                    *(uint*)((nint)colors + 60) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 68) = Module1.GetNearestColor(windowDC, 255u);
                    *(uint*)((nint)colors + 64) = Module1.GetNearestColor(windowDC, text);
                    Module1.CreateBrushes(colors);
                    break;
                }
            case 3u:
                {
                    uint background = 9191208u;
                    uint alternate = 16772070u;
                    uint panel = 16775925u;
                    uint text = 5586751u;
                    *(uint*)((nint)colors + 4) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 8) = Module1.GetNearestColor(windowDC, 16744576u);
                    *(uint*)((nint)colors + 12) = Module1.GetNearestColor(windowDC, 16777152u);
                    *(uint*)((nint)colors + 16) = Module1.GetNearestColor(windowDC, 12632192u);
                    *(uint*)((nint)colors + 20) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 24) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 28) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 32) = Module1.GetNearestColor(windowDC, 8404799u);
                    *(uint*)((nint)colors + 36) = Module1.GetNearestColor(windowDC, 12615551u);
                    *(uint*)((nint)colors + 40) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 44) = Module1.GetNearestColor(windowDC, 16711680u);
                    *(uint*)((nint)colors + 48) = Module1.GetNearestColor(windowDC, text);
                    *(uint*)((nint)colors + 52) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 56) = Module1.GetNearestColor(windowDC, alternate);
                    *(uint*)((nint)colors + 60) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 68) = Module1.GetNearestColor(windowDC, 255u);
                    *(uint*)((nint)colors + 64) = Module1.GetNearestColor(windowDC, text);
                    Module1.CreateBrushes(colors);
                    break;
                }
            case 4u:
                {
                    uint background = 4145023u;
                    uint alternate = 15790335u;
                    uint panel = 16448255u;
                    uint text = 16448u;
                    *(uint*)((nint)colors + 4) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 8) = Module1.GetNearestColor(windowDC, 16744576u);
                    *(uint*)((nint)colors + 12) = Module1.GetNearestColor(windowDC, 12648384u);
                    *(uint*)((nint)colors + 16) = Module1.GetNearestColor(windowDC, 8437888u);
                    *(uint*)((nint)colors + 20) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 24) = Module1.GetNearestColor(windowDC, background);
                    *(uint*)((nint)colors + 28) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 32) = Module1.GetNearestColor(windowDC, 6579340u);
                    *(uint*)((nint)colors + 36) = Module1.GetNearestColor(windowDC, 8421568u);
                    *(uint*)((nint)colors + 40) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 44) = Module1.GetNearestColor(windowDC, 32896u);
                    *(uint*)((nint)colors + 48) = Module1.GetNearestColor(windowDC, text);
                    *(uint*)((nint)colors + 52) = Module1.GetNearestColor(windowDC, 8355711u);
                    *(uint*)((nint)colors + 56) = Module1.GetNearestColor(windowDC, alternate);
                    *(uint*)((nint)colors + 60) = Module1.GetNearestColor(windowDC, panel);
                    *(uint*)((nint)colors + 68) = Module1.GetNearestColor(windowDC, 255u);
                    *(uint*)((nint)colors + 64) = Module1.GetNearestColor(windowDC, text);
                    Module1.CreateBrushes(colors);
                    break;
                }
        }
        // The screen context is released once, after the switch, which works because no case
        // returns early.
        ReleaseDC(null, windowDC);
        windowDC = null;
    }

    /// <summary>
    /// Zeroes the colours and the brush slots at 72 to 100 without freeing the brushes. Calling it
    /// on live brushes leaks them, so go through ReleaseColors.
    /// </summary>
    internal static unsafe void ResetColors(CHimDlgColors* colors)
    {
        *(int*)((nint)colors + 4) = 0;
        *(int*)((nint)colors + 8) = 0;
        *(int*)((nint)colors + 12) = 0;
        *(int*)((nint)colors + 16) = 0;
        *(int*)((nint)colors + 20) = 0;
        *(int*)((nint)colors + 24) = 0;
        *(int*)((nint)colors + 28) = 0;
        *(int*)((nint)colors + 32) = 0;
        *(int*)((nint)colors + 36) = 0;
        *(int*)((nint)colors + 40) = 0;
        *(int*)((nint)colors + 44) = 0;
        *(int*)((nint)colors + 48) = 0;
        *(int*)((nint)colors + 52) = 0;
        *(int*)((nint)colors + 56) = 0;
        *(int*)((nint)colors + 60) = 0;
        *(int*)((nint)colors + 68) = 0;
        *(int*)((nint)colors + 64) = 0;
        *(int*)((nint)colors + 72) = 0;
        *(int*)((nint)colors + 76) = 0;
        *(int*)((nint)colors + 80) = 0;
        *(int*)((nint)colors + 84) = 0;
        *(int*)((nint)colors + 88) = 0;
        *(int*)((nint)colors + 92) = 0;
        *(int*)((nint)colors + 96) = 0;
        *(int*)((nint)colors + 100) = 0;
    }

    /// <summary>
    /// Deletes each nonzero brush handle in the eight slots at 72 to 100, then zeroes all colour
    /// and brush slots through ResetColors, so a second call finds only zeros and deletes nothing.
    /// </summary>
    internal static unsafe void ReleaseColors(CHimDlgColors* colors)
    {
        // A zero slot holds no brush, so it is skipped rather than passed to DeleteObject.
        if (*(int*)((nint)colors + 72) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 72)));
        }
        if (*(int*)((nint)colors + 76) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 76)));
        }
        if (*(int*)((nint)colors + 80) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 80)));
        }
        if (*(int*)((nint)colors + 84) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 84)));
        }
        if (*(int*)((nint)colors + 88) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 88)));
        }
        if (*(int*)((nint)colors + 92) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 92)));
        }
        if (*(int*)((nint)colors + 96) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 96)));
        }
        if (*(int*)((nint)colors + 100) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)colors + 100)));
        }

        // Zeroing runs only after the deletions, because clearing first would drop the handles
        // before they could be deleted.
        Module1.ResetColors(colors);
    }

    /// <summary>
    /// Deletes the font handles at offsets 4, 8 and 12 and zeroes each one straight after, so a
    /// repeated call does nothing and no handle is deleted twice.
    /// </summary>
    internal static unsafe void ReleaseFonts(CHimDlgFonts* fonts)
    {
        if (*(int*)((nint)fonts + 4) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)fonts + 4)));
            *(int*)((nint)fonts + 4) = 0;
        }
        if (*(int*)((nint)fonts + 8) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)fonts + 8)));
            *(int*)((nint)fonts + 8) = 0;
        }
        if (*(int*)((nint)fonts + 12) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)fonts + 12)));
            *(int*)((nint)fonts + 12) = 0;
        }
    }

    /// <summary>
    /// Sends message 48 to the dialog item with the font handle from offset 8 and a last argument
    /// of 1, then sets window long index -21 on the item to 2. Only the font at offset 8 is used;
    /// after ReleaseFonts that slot is zero.
    /// </summary>
    internal static unsafe void ApplyDialogItemFont(CHimDlgFonts* fonts, HWND__* dialog, uint itemId)
    {
        HWND__* dlgItem = GetDlgItem(dialog, (int)itemId);
        SendMessage(dlgItem, 48u, *(uint*)((nint)fonts + 8), 1);
        SetWindowLongW(dlgItem, -21, 2);
    }

    /// <summary>
    /// Forwards to GetObjectW and returns its result unchanged.
    /// </summary>
    internal static unsafe int GetObject(void* h, int c, void* pv)
    {
        return GetObjectW(h, c, pv);
    }

    /// <summary>
    /// Same check as StringValidateDest: cchDest must lie between 1 and cchMax.
    /// </summary>
    internal static unsafe int StringValidateDest2(char* pszDest, uint cchDest, uint cchMax)
    {
        int result = 0;
        if (cchDest == 0u || cchDest > cchMax)
        {
            result = -2147024809;
        }
        return result;
    }

    /// <summary>
    /// Same steps and results as StringCopyWorker, including turning a full destination into a
    /// shortened, terminated string with result -2147024774.
    /// </summary>
    internal static unsafe int StringCopyWorker2(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy)
    {
        int result = 0;
        uint num = 0u;
        while (cchDest != 0u && cchToCopy != 0u && *pszSrc != 0)
        {
            char num2 = *pszSrc;
            pszSrc++;
            *pszDest = num2;
            pszDest++;
            cchDest -= 1u;
            cchToCopy -= 1u;
            num += 1u;
        }
        if (cchDest == 0u)
        {
            pszDest--;
            num -= 1u;
            result = -2147024774;
        }
        *pszDest = '\0';
        if (pcchNewDestLength != null)
        {
            *pcchNewDestLength = num;
        }
        return result;
    }

    /// <summary>
    /// Returns the brush handle in slot 84, one of the eight that ReleaseColors deletes; it reads
    /// zero after ReleaseColors or ResetColors.
    /// </summary>
    internal static unsafe HBRUSH__* GetListBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 84);
    }

    internal static unsafe HBRUSH__* GetEditBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 80);
    }

    /// <summary>
    /// Returns colour slot 64, which every scheme in ApplyColorScheme fills with the same text
    /// colour as slot 48.
    /// </summary>
    internal static unsafe uint GetEditTextColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 64);
    }

    /// <summary>
    /// Returns the brush handle in slot 100, the last of the slots that ReleaseColors deletes.
    /// </summary>
    internal static unsafe HBRUSH__* GetStatusBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 100);
    }

    internal static unsafe HBRUSH__* GetButtonBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 88);
    }

    internal static unsafe HBRUSH__* GetHighlightBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 92);
    }

    /// <summary>
    /// Returns colour slot 16, written as a plain colour value and never deleted.
    /// </summary>
    internal static unsafe uint GetBorderColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 16);
    }

    internal static unsafe HBRUSH__* GetControlBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 76);
    }

    /// <summary>
    /// Returns colour slot 28, which schemes 1 to 4 fill with their panel colour and scheme 0 with
    /// its background colour.
    /// </summary>
    internal static unsafe uint GetEditBackgroundColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 28);
    }

    /// <summary>
    /// Returns colour slot 4, which every scheme fills with its background colour.
    /// </summary>
    internal static unsafe uint GetBackgroundColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 4);
    }

    internal static unsafe uint GetTextColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 12);
    }

    internal static unsafe uint GetAccentColor(CHimDlgColors* colors)
    {
        return *(uint*)((nint)colors + 8);
    }

    /// <summary>
    /// Returns the brush handle in slot 72, the first slot that ReleaseColors checks.
    /// </summary>
    internal static unsafe HBRUSH__* GetDialogBrush(CHimDlgColors* colors)
    {
        return *(HBRUSH__**)((nint)colors + 72);
    }

    /// <summary>
    /// Same steps as StringVPrintfWorker: output is limited to cchDest - 1 characters, always
    /// terminated within the buffer, and truncation returns -2147024774.
    /// </summary>
    internal static unsafe int StringVPrintfWorker2(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList)
    {
        int result = 0;
        uint num = 0u;
        uint num2 = cchDest - 1u;
        int num3 = _vsnwprintf(pszDest, num2, pszFormat, argList);
        if (num3 < 0 || (uint)num3 > num2)
        {
            pszDest += num2;
            *pszDest = '\0';
            num = num2;
            result = -2147024774;
        }
        else if (num3 == (int)num2)
        {
            pszDest += num2;
            *pszDest = '\0';
            num = num2;
        }
        else
        {
            num = (uint)num3;
        }
        if (pcchNewDestLength != null)
        {
            *pcchNewDestLength = num;
        }
        return result;
    }

    /// <summary>
    /// Same counting as StringLengthWorker, returning -2147024809 and a length of 0 when no
    /// terminator appears within cchMax characters.
    /// </summary>
    internal static unsafe int StringLengthWorker2(char* psz, uint cchMax, uint* pcchLength)
    {
        int num = 0;
        uint num2 = cchMax;
        while (cchMax != 0u && *psz != 0)
        {
            psz++;
            cchMax -= 1u;
        }
        if (cchMax == 0u)
        {
            num = -2147024809;
        }
        if (pcchLength != null)
        {
            if (num >= 0)
            {
                *pcchLength = num2 - cchMax;
            }
            else
            {
                *pcchLength = 0;
            }
        }
        return num;
    }

    /// <summary>
    /// Same flow as StringValidateDestAndLength, using StringValidateDest3 for the check and
    /// StringLengthWorker2 for the measurement.
    /// </summary>
    internal static unsafe int StringValidateDestAndLength2(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax)
    {
        int num = Module1.StringValidateDest3(pszDest, cchDest, cchMax);
        if (num >= 0)
        {
            num = Module1.StringLengthWorker2(pszDest, cchDest, pcchDestLength);
        }
        else
        {
            *pcchDestLength = 0;
        }
        return num;
    }

    /// <summary>
    /// Same range check as StringValidateDest: cchDest from 1 to cchMax passes.
    /// </summary>
    internal static unsafe int StringValidateDest3(char* pszDest, uint cchDest, uint cchMax)
    {
        int result = 0;
        if (cchDest == 0u || cchDest > cchMax)
        {
            result = -2147024809;
        }
        return result;
    }

    /// <summary>
    /// Same steps and results as StringCopyWorker.
    /// </summary>
    internal static unsafe int StringCopyWorker3(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy)
    {
        int result = 0;
        uint num = 0u;
        while (cchDest != 0u && cchToCopy != 0u && *pszSrc != 0)
        {
            char num2 = *pszSrc;
            pszSrc++;
            *pszDest = num2;
            pszDest++;
            cchDest -= 1u;
            cchToCopy -= 1u;
            num += 1u;
        }
        if (cchDest == 0u)
        {
            pszDest--;
            num -= 1u;
            result = -2147024774;
        }
        *pszDest = '\0';
        if (pcchNewDestLength != null)
        {
            *pcchNewDestLength = num;
        }
        return result;
    }

    /// <summary>
    /// Negates IteratorsEqual, so the same compatibility call runs before the comparison.
    /// </summary>
    internal static unsafe bool IteratorsDiffer(std._Vector_const_iterator* iterator, std._Vector_const_iterator* _Right)
    {
        int result;
        if (!Module1.IteratorsEqual(iterator, _Right))
        {
            result = 1;
        }
        else
        {
            result = 0;
        }
        return result != 0;
    }

    /// <summary>
    /// Builds an iterator at the end pointer stored at offset 4, which VectorEmplaceBackInPlace
    /// keeps one past the final element.
    /// </summary>
    internal static unsafe std._Vector_iterator* VectorEnd(std.vector_uint* vector, std._Vector_iterator* iterator)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        std._Vector_val* container = Module1.GetVectorStorage(ptr);
        uint* last = *(uint**)((nint)ptr + 4);
        return Module1.ConstructIterator(iterator, last, (std._Container_base0*)container);
    }

    /// <summary>
    /// Builds an iterator at the first-element pointer at offset 0; for an empty vector it compares
    /// equal to the one from VectorEnd.
    /// </summary>
    internal static unsafe std._Vector_iterator* VectorBegin(std.vector_uint* vector, std._Vector_iterator* iterator)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        std._Vector_val* container = Module1.GetVectorStorage(ptr);
        uint* first = *(uint**)ptr;
        return Module1.ConstructIterator(iterator, first, (std._Container_base0*)container);
    }

    /// <summary>
    /// Appends a copy of *_Val through VectorEmplaceBack; if the array has to grow, earlier
    /// pointers into it may point at freed memory.
    /// </summary>
    internal static unsafe void VectorPushBack(std.vector_uint* vector, uint* _Val)
    {
        Module1.VectorEmplaceBack(vector, _Val);
    }

    /// <summary>
    /// Returns the same iterator pointer it was given, so the call can be used inline.
    /// </summary>
    internal static unsafe std._Vector_iterator* ConstructIterator(std._Vector_iterator* iterator, uint* pointer, std._Container_base0* container)
    {
        Module1.InitializeIterator((std._Vector_const_iterator*)iterator, pointer, container);
        return iterator;
    }

    /// <summary>
    /// Compares the raw element pointers stored in the first 4 bytes of each iterator; the
    /// compatibility call before it has an empty body.
    /// </summary>
    internal static unsafe bool IteratorsEqual(std._Vector_const_iterator* iterator, std._Vector_const_iterator* _Right)
    {
        Module1.CheckIteratorCompatibility(iterator, _Right);
        int result;
        if (*(int*)iterator == *(int*)_Right)
        {
            result = 1;
        }
        else
        {
            result = 0;
        }
        return result != 0;
    }

    /// <summary>
    /// Stores the element pointer in the iterator's first field, then links the iterator to the
    /// container through AdoptIterator.
    /// </summary>
    internal static unsafe std._Vector_const_iterator* InitializeIterator(std._Vector_const_iterator* iterator, uint* _Parg, std._Container_base0* _Pvector)
    {
        *(uint**)iterator = _Parg;
        AdoptIterator((std._Iterator_base0*)iterator, _Pvector);
        return iterator;
    }

    /// <summary>
    /// Its body is empty, so it performs no check.
    /// </summary>
    internal static unsafe void CheckIteratorCompatibility(std._Vector_const_iterator* iterator, std._Vector_const_iterator* _Right)
    {
    }

    /// <summary>
    /// Returns the raw element pointer held by the iterator; UnwrapConstIterator does the same.
    /// </summary>
    internal static unsafe uint* UnwrapIterator(std._Vector_iterator* _It)
    {
        return Module1.IteratorUnwrapped(_It);
    }

    internal static unsafe uint* UnwrapConstIterator(std._Vector_iterator* _It)
    {
        return Module1.IteratorUnwrapped(_It);
    }

    /// <summary>
    /// Returns its argument, because the storage pointers start at the vector's own address.
    /// </summary>
    internal static unsafe std._Vector_val* GetVectorStorage(std._Vector_val* _Val)
    {
        return _Val;
    }

    /// <summary>
    /// When the end (offset 4) differs from the capacity end (offset 8), the value is written in
    /// place. Otherwise VectorEmplaceReallocate gets the end position.
    /// </summary>
    internal static unsafe uint* VectorEmplaceBack(std.vector_uint* vector, uint* value)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint** ptr2 = (uint**)((nint)ptr + 4);
        uint* result;
        // Spare capacity exists while the end pointer differs from the capacity end; equal
        // pointers mean the array is full and must reallocate.
        if (*ptr2 != *(uint**)((nint)ptr + 8))
        {
            result = Module1.VectorEmplaceBackInPlace(vector, Module1.ForwardValue(value));
        }
        else
        {
            uint* forwarded = Module1.ForwardValue(value);
            // The current end is passed as the insert position, so the new element goes after all
            // existing ones.
            uint* position = *ptr2;
            result = Module1.VectorEmplaceReallocate(vector, position, forwarded);
        }
        return result;
    }

    /// <summary>
    /// Reads the element pointer from the iterator's first field.
    /// </summary>
    internal static unsafe uint* IteratorUnwrapped(std._Vector_iterator* iterator)
    {
        return Module1.UnfancyPointer(*(uint**)iterator);
    }

    /// <summary>
    /// Its body is empty, so no range is verified.
    /// </summary>
    internal static unsafe void VerifyIteratorRange(std._Vector_iterator* _First, std._Vector_iterator* _Last)
    {
    }

    internal static unsafe uint* LoadPointer(uint** _Val)
    {
        return *_Val;
    }

    /// <summary>
    /// Points the iterator at the raw pointer held in *_UIt.
    /// </summary>
    internal static unsafe void SeekIterator(std._Vector_iterator* _It, uint** _UIt)
    {
        Module1.IteratorSeekTo((std._Vector_const_iterator*)_It, *Module1.ForwardPointer(_UIt));
    }

    internal static unsafe uint* ForwardValue(uint* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Writes the value into the slot at the end pointer, then moves the end pointer on by one
    /// element (4 bytes). The caller must first make sure that end differs from capacity end, as
    /// VectorEmplaceBack does.
    /// </summary>
    internal static unsafe uint* VectorEmplaceBackInPlace(std.vector_uint* vector, uint* value)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint** ptr2 = (uint**)((nint)ptr + 4);
        uint* value2 = Module1.ForwardValue(value);
        Module1.ConstructAt(*ptr2, value2);
        Module1.OrphanRange(vector, *ptr2, *ptr2);
        // The address is taken before the increment so the result points at the new element, not
        // past it.
        uint* result = *ptr2;
        *ptr2 += 1;
        return result;
    }

    internal static unsafe uint* UnfancyPointer(uint* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe void IteratorSeekTo(std._Vector_const_iterator* iterator, uint* _It)
    {
        *(uint**)iterator = Module1.UnfancyIteratorPointer(_It);
    }

    /// <summary>
    /// The allocator is taken from the vector's own address, so it has no storage of its own.
    /// </summary>
    internal static unsafe std.allocator* VectorAllocator(std.vector_uint* vector)
    {
        return Module1.AllocatorFromPair((std._Compressed_pair*)vector);
    }

    /// <summary>
    /// Its body is empty; no iterators are tracked, so none are invalidated.
    /// </summary>
    internal static unsafe void OrphanRange(std.vector_uint* vector, uint* first, uint* last)
    {
    }

    /// <summary>
    /// Swaps in a new buffer: the old one, if any, is freed using its full capacity, then first,
    /// end and capacity end are set from _Newvec. With _Newsize 3 and _Newcapacity 6, end becomes
    /// _Newvec + 3 and capacity end _Newvec + 6.
    /// </summary>
    internal static unsafe void VectorChangeArray(std.vector_uint* vector, uint* _Newvec, uint _Newsize, uint _Newcapacity)
    {
        std.allocator* allocator = Module1.VectorAllocator(vector);
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint** ptr2 = (uint**)ptr;
        uint** ptr3 = (uint**)((nint)ptr + 4);
        uint** ptr4 = (uint**)((nint)ptr + 8);
        OrphanAllIterators((std._Container_base0*)ptr);
        // A null first pointer means there is no old buffer, so nothing is freed.
        if (*ptr2 != null)
        {
            Module1.DestroyRange(*ptr2, *ptr3, allocator);
            // The count passed is the capacity (capacity end minus first), not the size, and
            // DeallocateElements turns it into bytes.
            Module1.DeallocateElements(allocator, *ptr2, (uint)(*ptr4 - *ptr2));
        }
        *ptr2 = _Newvec;
        *ptr3 = _Newvec + _Newsize;
        *ptr4 = _Newvec + _Newcapacity;
    }

    /// <summary>
    /// Grows by half: a capacity of 10 becomes 15, or _Newsize if that is larger. The check num
    /// &gt; num2 - num/2 stops the growth from going over the maximum VectorMaxSize returns, and the
    /// maximum is used instead.
    /// </summary>
    internal static unsafe uint VectorCalculateGrowth(std.vector_uint* vector, uint _Newsize)
    {
        uint num = Module1.VectorCapacity(vector);
        uint num2 = Module1.VectorMaxSize(vector);
        uint result;
        if (num > num2 - num / 2u)
        {
            result = num2;
        }
        else
        {
            // For a capacity of 0 or 1, half rounds down to 0, so growth adds nothing and _Newsize
            // decides; a request for 2 gives 2.
            uint num3 = num + num / 2u;
            if (num3 < _Newsize)
            {
                result = _Newsize;
            }
            else
            {
                result = num3;
            }
        }
        return result;
    }

    /// <summary>
    /// Converts the element count to bytes at 4 per element, so 6 elements free 24 bytes; the
    /// allocator argument is not used.
    /// </summary>
    internal static unsafe void DeallocateElements(std.allocator* allocator, uint* _Ptr, uint _Count)
    {
        Deallocate(_Ptr, _Count * 4u);
    }

    internal static unsafe std.allocator* AllocatorFromPair(std._Compressed_pair* pair)
    {
        return (std.allocator*)pair;
    }

    internal static unsafe std.allocator* VectorAllocatorConst(std.vector_uint* vector)
    {
        return Module1.AllocatorFromPairConst((std._Compressed_pair*)vector);
    }

    /// <summary>
    /// Pointer subtraction on uint* already divides the byte distance by 4, so a capacity end 24
    /// bytes past first gives 6.
    /// </summary>
    internal static unsafe uint VectorCapacity(std.vector_uint* vector)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        return (uint)(*(uint**)((nint)ptr + 8) - *(uint**)ptr);
    }

    /// <summary>
    /// 1073741823 elements of 4 bytes make 4294967292 bytes, the largest multiple of 4 that fits in
    /// a uint byte count.
    /// </summary>
    internal static unsafe uint AllocatorMaxSize(std.allocator* allocator)
    {
        return 1073741823u;
    }

    internal static unsafe std.allocator* AllocatorFromPairConst(std._Compressed_pair* pair)
    {
        return (std.allocator*)pair;
    }

    /// <summary>
    /// A uint is compared with uint.MaxValue, so the result is true for every value.
    /// </summary>
    internal static unsafe bool FitsInUnsigned(uint* _Val)
    {
        return *_Val <= uint.MaxValue;
    }

    /// <summary>
    /// Passes the range and value to __std_find_trivial_4, which searches 4-byte elements, and
    /// casts its result back to a uint pointer.
    /// </summary>
    internal static unsafe uint* FindTrivial(uint* _First, uint* _Last, uint _Val)
    {
        return (uint*)__std_find_trivial_4(_First, _Last, _Val);
    }

    internal static unsafe uint** ForwardPointer(uint** _Arg)
    {
        return _Arg;
    }

    internal static unsafe void ConstructAt(uint* _Obj, uint* value)
    {
        *(uint*)@new(4u, Module1.Voidify(_Obj)) = *Module1.ForwardValue(value);
    }

    /// <summary>
    /// Allocates exactly *_Count elements and leaves the count unchanged.
    /// </summary>
    internal static unsafe uint* AllocateAtLeast(std.allocator* _Al, uint* _Count)
    {
        return Module1.AllocateElements(_Al, *_Count);
    }

    internal static unsafe uint* UnfancyBackoutPointer(uint* _Ptr)
    {
        return _Ptr;
    }

    internal static unsafe void AllocatorConstruct(std.allocator* allocator, uint* _Ptr, uint* value)
    {
        *(uint*)@new(4u, _Ptr) = *Module1.ForwardValue(value);
    }

    internal static unsafe uint* GetIteratorPointer(uint** _It)
    {
        return *_It;
    }

    /// <summary>
    /// Its body is empty, because uint elements need no destruction; callers such as
    /// VectorChangeArray and BackoutDestroy only free memory.
    /// </summary>
    internal static unsafe void DestroyRange(uint* _First, uint* _Last, std.allocator* _Al)
    {
    }

    internal static unsafe uint* UnfancyIteratorPointer(uint* _Ptr)
    {
        return _Ptr;
    }

    /// <summary>
    /// Moves the start (offset 0) up to the current position (offset 4) and returns that position,
    /// leaving an empty range so a later BackoutDestroy covers nothing.
    /// </summary>
    internal static unsafe uint* BackoutRelease(std._Uninitialized_backout* backout)
    {
        *(uint**)backout = *(uint**)((nint)backout + 4);
        return *(uint**)((nint)backout + 4);
    }

    /// <summary>
    /// Destroys from the start (offset 0) to the current position (offset 4) with the allocator at
    /// offset 8, which does nothing for uint elements.
    /// </summary>
    internal static unsafe void BackoutDestroy(std._Uninitialized_backout* backout)
    {
        Module1.DestroyRange(*(uint**)backout, *(uint**)((nint)backout + 4), *(std.allocator**)((nint)backout + 8));
    }

    /// <summary>
    /// GetAllocationSize turns the element count into a byte size before Allocate runs.
    /// </summary>
    internal static unsafe uint* AllocateElements(std.allocator* allocator, uint _Count)
    {
        return (uint*)Allocate(GetAllocationSize(_Count));
    }

    internal static unsafe uint* Voidify(uint* _Val)
    {
        return _Val;
    }

    internal static unsafe uint* ForwardArgument(uint* _Arg)
    {
        return _Arg;
    }

    /// <summary>
    /// Constructs the value at the current position (offset 4) with the allocator at offset 8, then
    /// advances the position by one element, so the built range from offset 0 grows by one.
    /// </summary>
    internal static unsafe void BackoutEmplaceBack(std._Uninitialized_backout* backout, uint* value)
    {
        uint* ptr = Module1.ForwardBackoutValue(value);
        uint* ptr2 = Module1.UnfancyBackoutPointer(*(uint**)((nint)backout + 4));
        Module1.BackoutConstruct(*(std.allocator**)((nint)backout + 8), ptr2, ptr);
        *(uint**)((nint)backout + 4) += 1;
    }

    internal static unsafe uint* ForwardBackoutValue(uint* _Arg)
    {
        return _Arg;
    }

    internal static unsafe void BackoutConstruct(std.allocator* allocator, uint* _Ptr, uint* value)
    {
        *(uint*)@new(4u, _Ptr) = *Module1.ForwardBackoutValue(value);
    }

    /// <summary>
    /// Looks a contact up by position in the vector at offset 4 of the list; an id at or beyond the
    /// size returns null. With 3 contacts, id 2 gives the third element and id 3 gives null.
    /// </summary>
    internal static unsafe CCommonContactElement* GetContactById(CContactList* contactList, uint _dwID)
    {
        uint num = Module1.ContactVectorSize((std.vector_contact*)((nint)contactList + 4));
        CCommonContactElement* result;
        if (_dwID >= num)
        {
            result = null;
        }
        else
        {
            result = Module1.ContactVectorAt((std.vector_contact*)((nint)contactList + 4), _dwID);
        }
        return result;
    }

    internal static unsafe void delete(void* memory, void* place, j.__clr_placement_new_t tag)
    {
    }

    /// <summary>
    /// Placement form: returns _Where without allocating, ignoring size and tag.
    /// </summary>
    internal static unsafe void* @new(uint size, void* _Where, j.__clr_placement_new_t tag = default)
    {
        return _Where;
    }

    /// <summary>
    /// Its body is empty, so nothing is done to the contacts in the range.
    /// </summary>
    internal static unsafe void DestroyContactRange(std.vector_contact* contacts, CCommonContactElement* first, CCommonContactElement* last)
    {
    }
}
