using System;

internal partial class Module1
{
    internal static unsafe uint GetSearchResultCount(CHimCallStruct* callStruct)
    {
        // The count field sits at offset 5024, directly before the first result slot at 5028; a
        // zero count is still reported as one result when the first slot's character at offset 4
        // (5032) is non-zero.
        uint b = (uint)(*(int*)((nint)callStruct + 5024));
        // Only slot 0 is probed here, so a zero count can turn into at most one result, never
        // more.
        if (b == 0u && *(ushort*)((nint)callStruct + 5028 + 4) != 0)
        {
            b = 1u;
        }
        uint c = b;
        return c;
    }

    internal static unsafe tag_search_result_struct* GetSearchResult(CHimCallStruct* callStruct, uint index)
    {
        // Indexes of 4 or more fall back to slot 0 instead of reading past the four slots, so a
        // bad index still yields a valid pointer, but to the wrong result.
        if (index >= 4u)
        {
            index = 0u;
        }
        // Each slot is 3908 bytes from 5028; slot 3 starts at 5028 + 3 * 3908 = 16752 and ends at
        // 20660.
        tag_search_result_struct* b = (tag_search_result_struct*)((nint)callStruct + 5028 + (int)(index * 3908u));
        return b;
    }

    internal static unsafe tag_search_result_struct* GetCurrentSearchResult(CHimCallStruct* callStruct, char* id)
    {
        // The selected index is read from offset 32, the same field SelectSearchResult writes, and
        // GetSearchResult clamps it to slot 0 when it is 4 or more.
        tag_search_result_struct* b = Module1.GetSearchResult(callStruct, (uint)(*(int*)((nint)callStruct + 32)));
        // The result counts as current only if its identifier at offset 2052 equals id exactly,
        // because wcscmp is case-sensitive; on a mismatch the caller gets null, so every caller
        // must check for null.
        if (Module1.wcscmp((char*)((nint)b + 2052), id) != 0)
        {
            b = null;
        }
        tag_search_result_struct* c = b;
        return c;
    }

    internal static unsafe int MatchesCallString(CHimCallStruct* callStruct, char* text)
    {
        // Returns 1 only on an exact, case-sensitive match with the string at offset 4896, and 0
        // otherwise.
        int result = (Module1.wcscmp(text, (char*)((nint)callStruct + 4896)) != 0) ? 0 : 1;
        return result;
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
    /// Formats into pszDest and always leaves it terminated. Returns 0, or -2147024774 (0x8007007A)
    /// when the output was cut short. cchDest must be at least 1, because cchDest - 1 wraps around
    /// at zero.
    /// </summary>
    internal static unsafe int StringVPrintfWorker(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList)
    {
        int result = 0;
        uint num = 0u;
        // One character is kept back for the terminator; _vsnwprintf may fill num2 characters
        // without adding one.
        uint num2 = cchDest - 1u;
        int num3 = _vsnwprintf(pszDest, num2, pszFormat, argList);
        // A negative result or one above num2 means the text did not fit, so the last cell gets
        // the terminator and the length is reported as num2.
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
    /// Counts characters up to the terminator, checking at most cchMax of them. If no terminator is
    /// found within cchMax, returns -2147024809 (0x80070057) and reports length 0. For "abc" with
    /// cchMax 10 the length is 3.
    /// </summary>
    internal static unsafe int StringLengthWorker(char* psz, uint cchMax, uint* pcchLength)
    {
        int num = 0;
        uint num2 = cchMax;
        while (cchMax != 0u && *psz != 0)
        {
            psz++;
            cchMax -= 1u;
        }
        // cchMax reaching zero means the terminator was not within range, even if the string
        // itself is valid.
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
    /// Checks the buffer size first and only then scans it. On a size failure *pcchDestLength is
    /// written without a null check, so callers must always pass a pointer there, unlike
    /// StringLengthWorker.
    /// </summary>
    internal static unsafe int StringValidateDestAndLength(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax)
    {
        int num = Module1.StringValidateDest(pszDest, cchDest, cchMax);
        if (num >= 0)
        {
            // The scan is limited to cchDest, the buffer size, not cchMax.
            num = Module1.StringLengthWorker(pszDest, cchDest, pcchDestLength);
        }
        else
        {
            *pcchDestLength = 0;
        }
        return num;
    }

    internal static unsafe int StringValidateDest(char* pszDest, uint cchDest, uint cchMax)
    {
        int result = 0;
        // A buffer of 0 characters, or one larger than cchMax, is rejected with -2147024809.
        if (cchDest == 0u || cchDest > cchMax)
        {
            result = -2147024809;
        }
        return result;
    }

    /// <summary>
    /// Copies until the source ends, cchToCopy runs out, or the buffer is full. The destination is
    /// always terminated, so cchDest must be at least 1. If the buffer fills up, the last copied
    /// character is replaced by the terminator and -2147024774 is returned. For "hello" into 4
    /// characters the result is "hel" with length 3.
    /// </summary>
    internal static unsafe int StringCopyWorker(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy)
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
        // A full buffer is treated as truncation even when the source ended at that point, because
        // the terminator needs a cell.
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
    /// The old brushes are freed and every colour is zeroed before the new scheme is applied.
    /// Scheme numbers above 4 match no case, so the dialog keeps all-zero colours and no brushes.
    /// </summary>
    internal static unsafe void ApplyColorScheme(CHimDlgColors* a, uint scheme)
    {
        Module1.ReleaseColors(a);
        // Each colour is passed through GetNearestColor on the screen DC so it matches the
        // display's palette. The DC is released at the end on every path.
        HDC__* windowDC = GetWindowDC(null);
        switch (scheme)
        {
            case 0u:
                {
                    // The colour values are COLORREF numbers, laid out as 0x00BBGGRR.
                    uint background = 16777215u;
                    uint alternate = 16119285u;
                    uint panel = 16579836u;
                    uint text = 0u;
                    uint nearestColor6 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 4) = (int)nearestColor6;
                    uint nearestColor7 = Module1.GetNearestColor(windowDC, 12599360u);
                    *(int*)((nint)a + 8) = (int)nearestColor7;
                    uint nearestColor8 = Module1.GetNearestColor(windowDC, 0u);
                    *(int*)((nint)a + 12) = (int)nearestColor8;
                    uint nearestColor9 = Module1.GetNearestColor(windowDC, 10526880u);
                    *(int*)((nint)a + 16) = (int)nearestColor9;
                    uint nearestColor10 = Module1.GetNearestColor(windowDC, 14120960u);
                    *(int*)((nint)a + 20) = (int)nearestColor10;
                    uint nearestColor11 = Module1.GetNearestColor(windowDC, 12632256u);
                    *(int*)((nint)a + 24) = (int)nearestColor11;
                    uint nearestColor12 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 28) = (int)nearestColor12;
                    uint nearestColor13 = Module1.GetNearestColor(windowDC, 13421772u);
                    *(int*)((nint)a + 32) = (int)nearestColor13;
                    uint nearestColor14 = Module1.GetNearestColor(windowDC, 8421504u);
                    *(int*)((nint)a + 36) = (int)nearestColor14;
                    uint nearestColor15 = Module1.GetNearestColor(windowDC, 15790320u);
                    *(int*)((nint)a + 40) = (int)nearestColor15;
                    uint nearestColor16 = Module1.GetNearestColor(windowDC, 0u);
                    *(int*)((nint)a + 44) = (int)nearestColor16;
                    uint nearestColor17 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 48) = (int)nearestColor17;
                    uint nearestColor18 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 52) = (int)nearestColor18;
                    uint nearestColor19 = Module1.GetNearestColor(windowDC, alternate);
                    *(int*)((nint)a + 56) = (int)nearestColor19;
                    uint nearestColor20 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 60) = (int)nearestColor20;
                    // Offset 68 is written before offset 64; each is set once, so the order does
                    // not change the result.
                    uint nearestColor21 = Module1.GetNearestColor(windowDC, 255u);
                    *(int*)((nint)a + 68) = (int)nearestColor21;
                    uint nearestColor22 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 64) = (int)nearestColor22;
                    // CreateBrushes is called only after every colour slot is filled.
                    Module1.CreateBrushes(a);
                    break;
                }
            case 1u:
                {
                    uint background = 4144959u;
                    uint alternate = 6579300u;
                    uint panel = 9211020u;
                    uint text = 15138815u;
                    uint nearestColor23 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 4) = (int)nearestColor23;
                    uint nearestColor24 = Module1.GetNearestColor(windowDC, 12615808u);
                    *(int*)((nint)a + 8) = (int)nearestColor24;
                    uint nearestColor25 = Module1.GetNearestColor(windowDC, 16448255u);
                    *(int*)((nint)a + 12) = (int)nearestColor25;
                    uint nearestColor26 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 16) = (int)nearestColor26;
                    uint nearestColor27 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 20) = (int)nearestColor27;
                    uint nearestColor28 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 24) = (int)nearestColor28;
                    uint nearestColor29 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 28) = (int)nearestColor29;
                    uint nearestColor30 = Module1.GetNearestColor(windowDC, 2960685u);
                    *(int*)((nint)a + 32) = (int)nearestColor30;
                    uint nearestColor31 = Module1.GetNearestColor(windowDC, 5592405u);
                    *(int*)((nint)a + 36) = (int)nearestColor31;
                    uint nearestColor32 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 40) = (int)nearestColor32;
                    uint nearestColor33 = Module1.GetNearestColor(windowDC, 2162687u);
                    *(int*)((nint)a + 44) = (int)nearestColor33;
                    uint nearestColor34 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 48) = (int)nearestColor34;
                    uint nearestColor35 = Module1.GetNearestColor(windowDC, 12632256u);
                    *(int*)((nint)a + 52) = (int)nearestColor35;
                    uint nearestColor36 = Module1.GetNearestColor(windowDC, alternate);
                    *(int*)((nint)a + 56) = (int)nearestColor36;
                    uint nearestColor37 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 60) = (int)nearestColor37;
                    uint nearestColor38 = Module1.GetNearestColor(windowDC, 49344u);
                    *(int*)((nint)a + 68) = (int)nearestColor38;
                    uint nearestColor39 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 64) = (int)nearestColor39;
                    Module1.CreateBrushes(a);
                    break;
                }
            case 2u:
                {
                    uint background = 16579836u;
                    uint alternate = 15790330u;
                    uint panel = 16777215u;
                    uint text = 4144959u;
                    uint nearestColor40 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 4) = (int)nearestColor40;
                    uint nearestColor41 = Module1.GetNearestColor(windowDC, 16744576u);
                    *(int*)((nint)a + 8) = (int)nearestColor41;
                    uint nearestColor42 = Module1.GetNearestColor(windowDC, 4144959u);
                    *(int*)((nint)a + 12) = (int)nearestColor42;
                    uint nearestColor43 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 16) = (int)nearestColor43;
                    uint nearestColor44 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 20) = (int)nearestColor44;
                    uint nearestColor45 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 24) = (int)nearestColor45;
                    uint nearestColor46 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 28) = (int)nearestColor46;
                    uint nearestColor47 = Module1.GetNearestColor(windowDC, 16119285u);
                    *(int*)((nint)a + 32) = (int)nearestColor47;
                    uint nearestColor48 = Module1.GetNearestColor(windowDC, 14606046u);
                    *(int*)((nint)a + 36) = (int)nearestColor48;
                    uint nearestColor49 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 40) = (int)nearestColor49;
                    uint nearestColor50 = Module1.GetNearestColor(windowDC, 16727871u);
                    *(int*)((nint)a + 44) = (int)nearestColor50;
                    uint nearestColor51 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 48) = (int)nearestColor51;
                    uint nearestColor52 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 52) = (int)nearestColor52;
                    uint nearestColor53 = Module1.GetNearestColor(windowDC, alternate);
                    *(int*)((nint)a + 56) = (int)nearestColor53;
                    uint nearestColor54 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 60) = (int)nearestColor54;
                    uint nearestColor55 = Module1.GetNearestColor(windowDC, 255u);
                    *(int*)((nint)a + 68) = (int)nearestColor55;
                    uint nearestColor56 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 64) = (int)nearestColor56;
                    Module1.CreateBrushes(a);
                    break;
                }
            case 3u:
                {
                    uint background = 9191208u;
                    uint alternate = 16772070u;
                    uint panel = 16775925u;
                    uint text = 5586751u;
                    uint nearestColor57 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 4) = (int)nearestColor57;
                    uint nearestColor58 = Module1.GetNearestColor(windowDC, 16744576u);
                    *(int*)((nint)a + 8) = (int)nearestColor58;
                    uint nearestColor59 = Module1.GetNearestColor(windowDC, 16777152u);
                    *(int*)((nint)a + 12) = (int)nearestColor59;
                    uint nearestColor60 = Module1.GetNearestColor(windowDC, 12632192u);
                    *(int*)((nint)a + 16) = (int)nearestColor60;
                    uint nearestColor61 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 20) = (int)nearestColor61;
                    uint nearestColor62 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 24) = (int)nearestColor62;
                    uint nearestColor63 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 28) = (int)nearestColor63;
                    uint nearestColor64 = Module1.GetNearestColor(windowDC, 8404799u);
                    *(int*)((nint)a + 32) = (int)nearestColor64;
                    uint nearestColor65 = Module1.GetNearestColor(windowDC, 12615551u);
                    *(int*)((nint)a + 36) = (int)nearestColor65;
                    uint nearestColor66 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 40) = (int)nearestColor66;
                    uint nearestColor67 = Module1.GetNearestColor(windowDC, 16711680u);
                    *(int*)((nint)a + 44) = (int)nearestColor67;
                    uint nearestColor68 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 48) = (int)nearestColor68;
                    uint nearestColor69 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 52) = (int)nearestColor69;
                    uint nearestColor70 = Module1.GetNearestColor(windowDC, alternate);
                    *(int*)((nint)a + 56) = (int)nearestColor70;
                    uint nearestColor71 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 60) = (int)nearestColor71;
                    uint nearestColor72 = Module1.GetNearestColor(windowDC, 255u);
                    *(int*)((nint)a + 68) = (int)nearestColor72;
                    uint nearestColor73 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 64) = (int)nearestColor73;
                    Module1.CreateBrushes(a);
                    break;
                }
            case 4u:
                {
                    uint background = 4145023u;
                    uint alternate = 15790335u;
                    uint panel = 16448255u;
                    uint text = 16448u;
                    uint nearestColor74 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 4) = (int)nearestColor74;
                    uint nearestColor75 = Module1.GetNearestColor(windowDC, 16744576u);
                    *(int*)((nint)a + 8) = (int)nearestColor75;
                    uint nearestColor76 = Module1.GetNearestColor(windowDC, 12648384u);
                    *(int*)((nint)a + 12) = (int)nearestColor76;
                    uint nearestColor77 = Module1.GetNearestColor(windowDC, 8437888u);
                    *(int*)((nint)a + 16) = (int)nearestColor77;
                    uint nearestColor78 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 20) = (int)nearestColor78;
                    uint nearestColor79 = Module1.GetNearestColor(windowDC, background);
                    *(int*)((nint)a + 24) = (int)nearestColor79;
                    uint nearestColor80 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 28) = (int)nearestColor80;
                    uint nearestColor81 = Module1.GetNearestColor(windowDC, 6579340u);
                    *(int*)((nint)a + 32) = (int)nearestColor81;
                    uint nearestColor82 = Module1.GetNearestColor(windowDC, 8421568u);
                    *(int*)((nint)a + 36) = (int)nearestColor82;
                    uint nearestColor83 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 40) = (int)nearestColor83;
                    uint nearestColor84 = Module1.GetNearestColor(windowDC, 32896u);
                    *(int*)((nint)a + 44) = (int)nearestColor84;
                    uint nearestColor85 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 48) = (int)nearestColor85;
                    uint nearestColor86 = Module1.GetNearestColor(windowDC, 8355711u);
                    *(int*)((nint)a + 52) = (int)nearestColor86;
                    uint nearestColor87 = Module1.GetNearestColor(windowDC, alternate);
                    *(int*)((nint)a + 56) = (int)nearestColor87;
                    uint nearestColor88 = Module1.GetNearestColor(windowDC, panel);
                    *(int*)((nint)a + 60) = (int)nearestColor88;
                    uint nearestColor89 = Module1.GetNearestColor(windowDC, 255u);
                    *(int*)((nint)a + 68) = (int)nearestColor89;
                    uint nearestColor90 = Module1.GetNearestColor(windowDC, text);
                    *(int*)((nint)a + 64) = (int)nearestColor90;
                    Module1.CreateBrushes(a);
                    break;
                }
        }
        // The screen DC must be released; it is held only for the colour lookups.
        ReleaseDC(null, windowDC);
        windowDC = null;
    }

    /// <summary>
    /// Zeroes the colours and the brush slots at 72 to 100 without freeing the brushes. Calling it
    /// on live brushes leaks them, so go through ReleaseColors.
    /// </summary>
    internal static unsafe void ResetColors(CHimDlgColors* a)
    {
        *(int*)((nint)a + 4) = 0;
        *(int*)((nint)a + 8) = 0;
        *(int*)((nint)a + 12) = 0;
        *(int*)((nint)a + 16) = 0;
        *(int*)((nint)a + 20) = 0;
        *(int*)((nint)a + 24) = 0;
        *(int*)((nint)a + 28) = 0;
        *(int*)((nint)a + 32) = 0;
        *(int*)((nint)a + 36) = 0;
        *(int*)((nint)a + 40) = 0;
        *(int*)((nint)a + 44) = 0;
        *(int*)((nint)a + 48) = 0;
        *(int*)((nint)a + 52) = 0;
        *(int*)((nint)a + 56) = 0;
        *(int*)((nint)a + 60) = 0;
        *(int*)((nint)a + 68) = 0;
        *(int*)((nint)a + 64) = 0;
        *(int*)((nint)a + 72) = 0;
        *(int*)((nint)a + 76) = 0;
        *(int*)((nint)a + 80) = 0;
        *(int*)((nint)a + 84) = 0;
        *(int*)((nint)a + 88) = 0;
        *(int*)((nint)a + 92) = 0;
        *(int*)((nint)a + 96) = 0;
        *(int*)((nint)a + 100) = 0;
    }

    internal static unsafe void ReleaseColors(CHimDlgColors* a)
    {
        // Each of the eight brush slots, 72 to 100, is deleted only if it is non-zero, so a partly
        // filled or already released set is handled.
        if (*(int*)((nint)a + 72) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 72)));
        }
        if (*(int*)((nint)a + 76) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 76)));
        }
        if (*(int*)((nint)a + 80) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 80)));
        }
        if (*(int*)((nint)a + 84) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 84)));
        }
        if (*(int*)((nint)a + 88) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 88)));
        }
        if (*(int*)((nint)a + 92) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 92)));
        }
        if (*(int*)((nint)a + 96) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 96)));
        }
        if (*(int*)((nint)a + 100) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 100)));
        }

        // The slots are zeroed after the deletes, so a second ReleaseColors call does not delete
        // anything twice.
        Module1.ResetColors(a);
    }

    /// <summary>
    /// Each font handle is zeroed after it is deleted, so calling this again does nothing.
    /// </summary>
    internal static unsafe void ReleaseFonts(CHimDlgFonts* a)
    {
        if (*(int*)((nint)a + 4) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 4)));
            *(int*)((nint)a + 4) = 0;
        }
        if (*(int*)((nint)a + 8) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 8)));
            *(int*)((nint)a + 8) = 0;
        }
        if (*(int*)((nint)a + 12) != 0)
        {
            DeleteObject((void*)(*(int*)((nint)a + 12)));
            *(int*)((nint)a + 12) = 0;
        }
    }

    internal static unsafe void ApplyDialogItemFont(CHimDlgFonts* a, HWND__* dialog, uint itemId)
    {
        HWND__* dlgItem = GetDlgItem(dialog, (int)itemId);
        // Message 48 is WM_SETFONT, using the font at offset 8; the last argument of 1 asks the
        // control to redraw.
        SendMessage(dlgItem, 48u, (uint)(*(int*)((nint)a + 8)), 1);
        // Index -21 is GWLP_USERDATA; the value 2 is stored in the control's user data.
        SetWindowLongW(dlgItem, -21, 2);
    }

    internal static unsafe int GetObject(void* h, int c, void* pv)
    {
        int result = GetObjectW(h, c, pv);
        return result;
    }

    /// <summary>
    /// Same rule as StringValidateDest: the size must be non-zero and at most cchMax.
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
    /// Same behaviour as StringCopyWorker: the result is always terminated, and truncation returns
    /// -2147024774.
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

    internal static unsafe HBRUSH__* GetListBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 84);
        return result;
    }

    internal static unsafe HBRUSH__* GetEditBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 80);
        return result;
    }

    internal static unsafe uint GetEditTextColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 64));
        return result;
    }

    internal static unsafe HBRUSH__* GetStatusBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 100);
        return result;
    }

    internal static unsafe HBRUSH__* GetButtonBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 88);
        return result;
    }

    internal static unsafe HBRUSH__* GetHighlightBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 92);
        return result;
    }

    internal static unsafe uint GetBorderColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 16));
        return result;
    }

    internal static unsafe HBRUSH__* GetControlBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 76);
        return result;
    }

    internal static unsafe uint GetEditBackgroundColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 28));
        return result;
    }

    internal static unsafe uint GetBackgroundColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 4));
        return result;
    }

    internal static unsafe uint GetTextColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 12));
        return result;
    }

    internal static unsafe uint GetAccentColor(CHimDlgColors* a)
    {
        uint result = (uint)(*(int*)((nint)a + 8));
        return result;
    }

    internal static unsafe HBRUSH__* GetDialogBrush(CHimDlgColors* a)
    {
        HBRUSH__* result = *(HBRUSH__**)((nint)a + 72);
        return result;
    }

    /// <summary>
    /// Same as StringVPrintfWorker; cchDest must be at least 1.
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
    /// Same as StringLengthWorker; a missing terminator returns -2147024809 and length 0.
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
    /// Same as StringValidateDestAndLength; pcchDestLength must not be null.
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

    internal static unsafe int StringValidateDest3(char* pszDest, uint cchDest, uint cchMax)
    {
        int result = 0;
        if (cchDest == 0u || cchDest > cchMax)
        {
            result = -2147024809;
        }
        return result;
    }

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
    /// True when the two iterators point at different elements.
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
    /// Builds an iterator at the current end pointer, stored at offset 4.
    /// </summary>
    internal static unsafe std._Vector_iterator* VectorEnd(std.vector_uint* vector, std._Vector_iterator* iterator)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        std._Vector_val* container = Module1.GetVectorStorage(ptr);
        uint* last = *(uint**)((nint)ptr + 4);
        std._Vector_iterator* result = Module1.ConstructIterator(iterator, last, (std._Container_base0*)container);
        return result;
    }

    /// <summary>
    /// Builds an iterator at the first element, stored at offset 0.
    /// </summary>
    internal static unsafe std._Vector_iterator* VectorBegin(std.vector_uint* vector, std._Vector_iterator* iterator)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        std._Vector_val* container = Module1.GetVectorStorage(ptr);
        uint* first = *(uint**)ptr;
        std._Vector_iterator* result = Module1.ConstructIterator(iterator, first, (std._Container_base0*)container);
        return result;
    }

    internal static unsafe void VectorPushBack(std.vector_uint* vector, uint* _Val)
    {
        Module1.VectorEmplaceBack(vector, _Val);
    }

    internal static unsafe std._Vector_iterator* ConstructIterator(std._Vector_iterator* iterator, uint* pointer, std._Container_base0* container)
    {
        Module1.InitializeIterator((std._Vector_const_iterator*)iterator, pointer, container);
        return iterator;
    }

    internal static unsafe bool IteratorsEqual(std._Vector_const_iterator* iterator, std._Vector_const_iterator* _Right)
    {
        Module1.CheckIteratorCompatibility(iterator, _Right);
        int result;
        // Only the element pointers at offset 0 are compared.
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

    internal static unsafe std._Vector_const_iterator* InitializeIterator(std._Vector_const_iterator* iterator, uint* _Parg, std._Container_base0* _Pvector)
    {
        *(uint**)iterator = _Parg;
        AdoptIterator((std._Iterator_base0*)iterator, (void*)_Pvector);
        return iterator;
    }

    internal static unsafe void CheckIteratorCompatibility(std._Vector_const_iterator* iterator, std._Vector_const_iterator* _Right)
    {
    }

    internal static unsafe uint* UnwrapIterator(std._Vector_iterator* _It)
    {
        uint* ptr = Module1.IteratorUnwrapped(_It);
        return ptr;
    }

    internal static unsafe uint* UnwrapConstIterator(std._Vector_iterator* _It)
    {
        uint* ptr = Module1.IteratorUnwrapped(_It);
        return ptr;
    }

    internal static unsafe std._Vector_val* GetVectorStorage(std._Vector_val* _Val)
    {
        std._Vector_val* ptr = _Val;
        return ptr;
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
        if (*ptr2 != *(uint**)((nint)ptr + 8))
        {
            result = Module1.VectorEmplaceBackInPlace(vector, Module1.ForwardValue(value));
        }
        else
        {
            uint* forwarded = Module1.ForwardValue(value);
            uint* position = *ptr2;
            result = Module1.VectorEmplaceReallocate(vector, position, forwarded);
        }
        return result;
    }

    internal static unsafe uint* IteratorUnwrapped(std._Vector_iterator* iterator)
    {
        uint* result = Module1.UnfancyPointer(*(uint**)iterator);
        return result;
    }

    internal static unsafe void VerifyIteratorRange(std._Vector_iterator* _First, std._Vector_iterator* _Last)
    {
    }

    internal static unsafe uint* LoadPointer(uint** _Val)
    {
        uint* result = *_Val;
        return result;
    }

    internal static unsafe void SeekIterator(std._Vector_iterator* _It, uint** _UIt)
    {
        Module1.IteratorSeekTo((std._Vector_const_iterator*)_It, *Module1.ForwardPointer(_UIt));
    }

    internal static unsafe uint* ForwardValue(uint* _Arg)
    {
        uint* ptr = _Arg;
        return ptr;
    }

    /// <summary>
    /// Returns the slot just written, then moves the end pointer forward by one element.
    /// </summary>
    internal static unsafe uint* VectorEmplaceBackInPlace(std.vector_uint* vector, uint* value)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint** ptr2 = (uint**)((nint)ptr + 4);
        uint* value2 = Module1.ForwardValue(value);
        Module1.ConstructAt(*ptr2, value2);
        Module1.OrphanRange(vector, *ptr2, *ptr2);
        uint* result = *ptr2;
        *ptr2 += 1;
        return result;
    }

    internal static unsafe uint* UnfancyPointer(uint* _Ptr)
    {
        uint* ptr = _Ptr;
        return ptr;
    }

    internal static unsafe void IteratorSeekTo(std._Vector_const_iterator* iterator, uint* _It)
    {
        *(uint**)iterator = Module1.UnfancyIteratorPointer(_It);
    }

    internal static unsafe std.allocator* VectorAllocator(std.vector_uint* vector)
    {
        std.allocator* result = Module1.AllocatorFromPair((std._Compressed_pair*)vector);
        return result;
    }

    internal static unsafe void OrphanRange(std.vector_uint* vector, uint* first, uint* last)
    {
    }

    /// <summary>
    /// Frees the old block, if there is one, before taking on the new one. Its size comes from the
    /// capacity, so _Newvec must already hold the copied elements.
    /// </summary>
    internal static unsafe void VectorChangeArray(std.vector_uint* vector, uint* _Newvec, uint _Newsize, uint _Newcapacity)
    {
        std.allocator* allocator = Module1.VectorAllocator(vector);
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint** ptr2 = (uint**)ptr;
        uint** ptr3 = (uint**)((nint)ptr + 4);
        uint** ptr4 = (uint**)((nint)ptr + 8);
        OrphanAllIterators((std._Container_base0*)ptr);
        if (*ptr2 != null)
        {
            Module1.DestroyRange(*ptr2, *ptr3, allocator);
            // The element count is capacity end minus start; DeallocateElements multiplies it by 4
            // to get bytes.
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

    internal static unsafe void DeallocateElements(std.allocator* allocator, uint* _Ptr, uint _Count)
    {
        Deallocate((void*)_Ptr, _Count * 4u);
    }

    internal static unsafe std.allocator* AllocatorFromPair(std._Compressed_pair* pair)
    {
        std.allocator* ptr = (std.allocator*)pair;
        return ptr;
    }

    internal static unsafe std.allocator* VectorAllocatorConst(std.vector_uint* vector)
    {
        std.allocator* result = Module1.AllocatorFromPairConst((std._Compressed_pair*)vector);
        return result;
    }

    internal static unsafe uint VectorCapacity(std.vector_uint* vector)
    {
        std._Vector_val* ptr = (std._Vector_val*)vector;
        uint result = (uint)(*(uint**)((nint)ptr + 8) - *(uint**)ptr);
        return result;
    }

    internal static unsafe uint AllocatorMaxSize(std.allocator* allocator)
    {
        // 1073741823 is 0x3FFFFFFF, the most 4-byte elements whose byte size still fits in 32
        // bits.
        uint result = 1073741823u;
        return result;
    }

    internal static unsafe std.allocator* AllocatorFromPairConst(std._Compressed_pair* pair)
    {
        std.allocator* ptr = (std.allocator*)pair;
        return ptr;
    }

    internal static unsafe bool FitsInUnsigned(uint* _Val)
    {
        bool result = *_Val <= uint.MaxValue;
        return result;
    }

    internal static unsafe uint* FindTrivial(uint* _First, uint* _Last, uint _Val)
    {
        uint* result = (uint*)__std_find_trivial_4((void*)_First, (void*)_Last, _Val);
        return result;
    }

    internal static unsafe uint** ForwardPointer(uint** _Arg)
    {
        uint** ptr = _Arg;
        return ptr;
    }

    internal static unsafe void ConstructAt(uint* _Obj, uint* value)
    {
        *(uint*)@new(4u, (void*)Module1.Voidify(_Obj)) = *Module1.ForwardValue(value);
    }

    internal static unsafe uint* AllocateAtLeast(std.allocator* _Al, uint* _Count)
    {
        uint* result = Module1.AllocateElements(_Al, *_Count);
        return result;
    }

    internal static unsafe uint* UnfancyBackoutPointer(uint* _Ptr)
    {
        uint* ptr = _Ptr;
        return ptr;
    }

    internal static unsafe void AllocatorConstruct(std.allocator* allocator, uint* _Ptr, uint* value)
    {
        *(uint*)@new(4u, (void*)_Ptr) = *Module1.ForwardValue(value);
    }

    internal static unsafe uint* GetIteratorPointer(uint** _It)
    {
        uint* result = *_It;
        return result;
    }

    internal static unsafe void DestroyRange(uint* _First, uint* _Last, std.allocator* _Al)
    {
    }

    internal static unsafe uint* UnfancyIteratorPointer(uint* _Ptr)
    {
        uint* ptr = _Ptr;
        return ptr;
    }

    /// <summary>
    /// Sets the start to the current end, so the elements built so far are kept, and returns that
    /// end.
    /// </summary>
    internal static unsafe uint* BackoutRelease(std._Uninitialized_backout* backout)
    {
        *(uint**)backout = *(uint**)((nint)backout + 4);
        uint* result = *(uint**)((nint)backout + 4);
        return result;
    }

    internal static unsafe void BackoutDestroy(std._Uninitialized_backout* backout)
    {
        Module1.DestroyRange(*(uint**)backout, *(uint**)((nint)backout + 4), *(std.allocator**)((nint)backout + 8));
    }

    internal static unsafe uint* AllocateElements(std.allocator* allocator, uint _Count)
    {
        uint* result = (uint*)Allocate(GetAllocationSize(_Count));
        return result;
    }

    internal static unsafe uint* Voidify(uint* _Val)
    {
        uint* ptr = _Val;
        return ptr;
    }

    internal static unsafe uint* ForwardArgument(uint* _Arg)
    {
        uint* ptr = _Arg;
        return ptr;
    }

    internal static unsafe void BackoutEmplaceBack(std._Uninitialized_backout* backout, uint* value)
    {
        uint* ptr = Module1.ForwardBackoutValue(value);
        uint* ptr2 = Module1.UnfancyBackoutPointer(*(uint**)((nint)backout + 4));
        Module1.BackoutConstruct(*(std.allocator**)((nint)backout + 8), ptr2, ptr);
        *(uint**)((nint)backout + 4) += 1;
    }

    internal static unsafe uint* ForwardBackoutValue(uint* _Arg)
    {
        uint* ptr = _Arg;
        return ptr;
    }

    internal static unsafe void BackoutConstruct(std.allocator* allocator, uint* _Ptr, uint* value)
    {
        *(uint*)@new(4u, (void*)_Ptr) = *Module1.ForwardBackoutValue(value);
    }

    /// <summary>
    /// An index at or beyond the list size gives null rather than reading out of range; the list at
    /// offset 4 is indexed from 0.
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
    /// Placement form: returns _Where unchanged without allocating, so the value is built in
    /// storage the caller already owns.
    /// </summary>
    internal static unsafe void* @new(uint size, void* _Where, j.__clr_placement_new_t tag = default)
    {
        void* result = _Where;
        return result;
    }

    internal static unsafe void DestroyContactRange(std.vector_contact* contacts, CCommonContactElement* first, CCommonContactElement* last)
    {
    }
}
