/*
 * Gathers Win32 helpers for a list-view plugin: copying text to the clipboard, driving a list view
 * through SendMessage, bounded wide and narrow string copy, format and length routines that return
 * HRESULTs, an MD5 hash kept in a raw Cmd5 block, and a registry wrapper kept in a raw CRegTool
 * block. The MD5 path is Md5Construct (or Md5Init), then any number of Md5Update calls, then
 * Md5GetDigest; Cmd5 holds the four state words at offset 0, a 64-bit bit count at 16 (low word)
 * and 20 (high word), a 64-byte input buffer at 24 and the digest at 88. Registry calls need
 * RegTool_Open or RegTool_OpenExisting first, which store the parent key at offset 4 and the
 * opened key at 8; the read, write and delete helpers use that key, and RegTool_Close releases it.
 * The access flags at offset 16 are ORed into every open, so view changes made by
 * RegTool_Use32BitView only affect later opens.
 */
#pragma warning disable 1591



internal unsafe partial class Module1 {
    
    /// <summary>
    /// Puts a wide string on the clipboard as Unicode text and returns 1, or returns 0 when the
    /// allocation, the lock or OpenClipboard fails; in those cases the memory is freed here.
    /// </summary>
    internal static unsafe int CopyToClipboard(HWND__* _hWnd, char* _pszText, int _bDelete) {
        void* hMem;
        // The byte count includes the terminator, two bytes per char: "abc" gives (3 + 1) * 2 = 8
        // bytes.
        uint byteCount = wcslen(_pszText);
        byteCount++;
        byteCount = (byteCount * 2);
        // The flags ask for movable, zero-filled memory, which is what SetClipboardData needs;
        // GlobalLock is needed to get a pointer to it.
        hMem = GlobalAlloc(8258, byteCount);
        if ((hMem != null)) {
            byte* pByte = ((byte*)(GlobalLock(hMem)));
            if ((pByte != null)) {
                memcpy(pByte, _pszText, byteCount);
                GlobalUnlock(hMem);
                // The block is unlocked before it is handed over, because the clipboard must
                // receive an unlocked handle.
                if ((OpenClipboard(_hWnd) != 0)) {
                    // EmptyClipboard drops every format currently held; when _bDelete is 0, only
                    // the Unicode text format is replaced.
                    if ((_bDelete != 0)) {
                        EmptyClipboard();
                    }
                    // Format 13 is Unicode text. Once it is set, the clipboard owns hMem, which is
                    // why the success path returns without freeing it.
                    SetClipboardData(13, hMem);
                    CloseClipboard();
                    return 1;
                }
            }
            // Only reached when the lock or OpenClipboard failed, so the block was never handed to
            // the clipboard.
            GlobalFree(hMem);
        }
        return 0;
    }
    
    internal static unsafe void ClearClipBoard(HWND__* _hWnd) {
        if ((OpenClipboard(_hWnd) != 0)) {
            EmptyClipboard();
            CloseClipboard();
        }
    }
    
    /// <summary>
    /// Returns E_INVALIDARG for a zero-length buffer or one larger than cchMax, and 0 otherwise;
    /// pszDest itself is not checked.
    /// </summary>
    internal static unsafe int StringValidateDestW1(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Copies chars until the destination is full, cchToCopy is used up or the source terminator is
    /// reached, and always leaves pszDest terminated.
    /// </summary>
    internal static unsafe int StringCopyWorkerW1(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy) {
        uint copied;
        int hr = 0;
        for (copied = 0; (((cchDest != 0) 
                    && (cchToCopy != 0)) 
                    && ((*pszSrc) != 0)); copied++) {
            *pszDest = *pszSrc;
            pszSrc = (pszSrc + 1);
            pszDest = (pszDest + 1);
            cchDest--;
            cchToCopy--;
        }
        // The loop ended with no room left for the terminator, so the last copied char is
        // overwritten and the result is truncated. For cchDest 4 and "hello", the loop copies
        // "hell", then this step backs up one char to leave "hel", sets copied to 3 and returns
        // the insufficient-buffer HRESULT.
        if ((cchDest == 0)) {
            pszDest = (pszDest - 1);
            copied--;
            hr = -2147024774;
        }
        *pszDest = '\0';
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = copied;
        }
        return hr;
    }
    
    /// <summary>
    /// Bounded wide copy of the whole source string; the result is 0 on success, or a negative
    /// HRESULT for a bad size or truncation.
    /// </summary>
    internal static unsafe int StringCchCopyW(char* pszDest, uint cchDest, char* pszSrc) {
        int hr = StringValidateDestW1(pszDest, cchDest, 2147483647);
        if ((hr >= 0)) {
            // The limit one below the maximum buffer size leaves room for the terminator, so only
            // cchDest and the source terminator really bound the copy.
            hr = StringCopyWorkerW1(pszDest, cchDest, null, pszSrc, 2147483646U);
        }
        else {
            // Validation failed. Only a nonzero cchDest (one above the maximum) is emptied; zero
            // means there is no char to write.
            if ((cchDest > 0)) {
                *pszDest = '\0';
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Sets or clears the extended list-view style bits in _dwExtra: the bits are the mask in
    /// wParam, and lParam carries their new value, all set or 0.
    /// </summary>
    internal static unsafe void ListControl_SetExtraParameter(HWND__* _hWndList, uint _dwExtra, int _bSet) {
        if ((_bSet != 0)) {
            SendMessage(_hWndList, 4150, _dwExtra, ((int)(_dwExtra)));
        }
        else {
            SendMessage(_hWndList, 4150, _dwExtra, 0);
        }
    }
    
    /// <summary>
    /// Returns the index of the first header column whose text equals _pszColumn exactly, case
    /// included, or -1 when there is no match or the name is null or empty.
    /// </summary>
    internal static unsafe int ListControl_GetColPos(HWND__* _hWnd, char* _pszColumn) {
        char* pszTmp;
        int result;
        int column = -1;
        if (((_pszColumn != null) 
                    && (_pszColumn[0] != '\0'))) {
            int columnCount = ListControl_GetColumnCount(_hWnd);
            for (result = 0; (result < columnCount); result++) {
                pszTmp = ListControl_GetColumnText(_hWnd, result);
                // ListControl_GetColumnText is called for each column in turn until a match is
                // found, so its result only needs to stay valid for this comparison.
                if ((wcscmp(pszTmp, _pszColumn) == 0)) {
                    column = result;
                    break;
                }
            }
        }
        return column;
    }
    
    /// <summary>
    /// Column count is read from the list's header control; 0 is returned when the list reports no
    /// header.
    /// </summary>
    internal static unsafe int ListControl_GetColumnCount(HWND__* _hWnd) {
        HWND__* hWndHeader;
        int result = 0;
        // The list is asked for its header window handle, which comes back in the int result and
        // is cast to a window pointer.
        hWndHeader = ((HWND__*)(SendMessage(_hWnd, 4127, 0U, 0)));
        if ((hWndHeader != null)) {
            result = SendMessage(hWndHeader, 4608, 0, 0);
        }
        return result;
    }
    
    /// <summary>
    /// Returns the item state masked to the selected bit, so a selected item yields 2, not 1;
    /// callers should only test for nonzero.
    /// </summary>
    internal static unsafe int ListControl_IsItemSelected(HWND__* _hWndList, int _nPos) {
        return SendMessage(_hWndList, 4140, ((uint)(_nPos)), 2);
    }
    
    /// <summary>
    /// Searches from -1, which means the start of the list, and returns the first selected item's
    /// index or -1 when none is selected.
    /// </summary>
    internal static unsafe int ListControl_GetSelectedItem(HWND__* _hWnd) {
        return SendMessage(_hWnd, 4108, 4294967295U, 2);
    }
    
    /// <summary>
    /// Removes one row; with _bDeleteObject set, the item's lParam is first released with free, so
    /// it must have come from a malloc-compatible allocator.
    /// </summary>
    internal static unsafe void ListControl_DeleteItem(HWND__* _hWnd, int _nPos, int _bDeleteObject) {
        void* pParam;
        if ((_bDeleteObject != 0)) {
            // The parameter is read before the delete message, because once the row is gone its
            // lParam can no longer be queried.
            pParam = ListControl_GetParam(_hWnd, _nPos);
            if ((pParam != null)) {
                free(pParam);
            }
        }
        SendMessage(_hWnd, 4104, ((uint)(_nPos)), 0);
    }
    
    /// <summary>
    /// Removes every row, optionally freeing each item's parameter through ListControl_DeleteItem.
    /// </summary>
    internal static unsafe void ListControl_DeleteAllItems(HWND__* _hWnd, int _bDeleteObject) {
        int nPos;
        int itemCount = SendMessage(_hWnd, 4100, 0, 0);
        // Deleting from the last index down keeps the lower indexes valid; going upward would skip
        // every other row as the items shift.
        for (nPos = (itemCount - 1); (nPos >= 0); nPos--) {
            ListControl_DeleteItem(_hWnd, nPos, _bDeleteObject);
        }
    }
    
    /// <summary>
    /// Returns 1 for a checked check box, 0 for an unchecked one and -1 when the item has no state
    /// image.
    /// </summary>
    internal static unsafe int ListControl_IsItemChecked(HWND__* _hWnd, int _nPos) {
        int result;
        result = SendMessage(_hWnd, 4140, ((uint)(_nPos)), 61440);
        // The state image index sits in bits 12 to 15. An index of 2 gives 0x2000 >> 12 = 2, and 2
        // - 1 = 1 means checked; an index of 1 gives 0.
        result = (result >> 12);
        result = (result - 1);
        return result;
    }
    
    internal static unsafe int DrawText(HDC__* hdc, char* lpchText, int cchText, tagRECT* lprc, uint format) {
        return DrawTextW(hdc, lpchText, cchText, lprc, format);
    }
    
    /// <summary>
    /// Same check as StringValidateDestW1: E_INVALIDARG for 0 or above cchMax.
    /// </summary>
    internal static unsafe int StringValidateDestW2(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Formats into pszDest with at most cchDest - 1 chars and always terminates. It returns the
    /// insufficient-buffer HRESULT on overflow and reports the resulting length through
    /// pcchNewDestLength when that pointer is given.
    /// </summary>
    internal static unsafe int StringVPrintfWorkerW1(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList) {
        uint maxChars;
        int written;
        uint newLength;
        int hr = 0;
        newLength = 0;
        // cchDest must be at least 1, which the validate step guarantees for the public entry
        // points; 0 would wrap to a huge count.
        maxChars = (cchDest - 1);
        // _vsnwprintf returns a negative count when the output did not fit, and does not terminate
        // the string in that case or when it fills exactly maxChars.
        written = _vsnwprintf(pszDest, maxChars, pszFormat, argList);
        if (((written < 0) 
                    || (((uint)(written)) > maxChars))) {
            pszDest = (pszDest + maxChars);
            *pszDest = '\0';
            newLength = maxChars;
            hr = -2147024774;
        }
        else {
            // The output fit exactly, e.g. "hello" with cchDest 6: written = maxChars = 5, so the
            // terminator is written by hand at index 5 and the call succeeds.
            if ((((uint)(written)) == maxChars)) {
                pszDest = (pszDest + maxChars);
                *pszDest = '\0';
                newLength = maxChars;
            }
            else {
                newLength = ((uint)(written));
            }
        }
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = newLength;
        }
        return hr;
    }
    
    /// <summary>
    /// Thin wrapper over SendMessageW; the returned int carries whatever the message defines,
    /// including handles.
    /// </summary>
    internal static unsafe int SendMessage(HWND__* hWnd, uint Msg, uint wParam, int lParam) {
        return SendMessageW(hWnd, Msg, wParam, lParam);
    }
    
    /// <summary>
    /// Resets a hash: it clears the 64-bit bit count and loads the four standard MD5 starting
    /// words. The buffer is left as is, because a zero count means none of it is used.
    /// </summary>
    internal static unsafe void Md5Init(Cmd5* md5) {
        // Offset 16 covers both count words, low at 16 and high at 20.
        memset(((byte*)md5 + 16), 0, 8);
        *(int*)((byte*)md5) = 1732584193;
        *(int*)((byte*)md5 + 4) = -271733879;
        *(int*)((byte*)md5 + 8) = -1732584194;
        *(int*)((byte*)md5 + 12) = 271733878;
    }
    
    /// <summary>
    /// Hashes nInputLen more bytes. Input is collected in the 64-byte buffer, and each full block
    /// is passed to Md5Transform, which is called for a block only once it holds 64 bytes.
    /// </summary>
    internal static unsafe void Md5Update(Cmd5* md5, byte* chInput, uint nInputLen) {
        uint I;
        // The bytes already waiting in the buffer: the bit count divided by 8, modulo 64.
        uint BB = (((uint)(*(int*)((byte*)md5 + 16))) >> 3) & 63;
        uint AA;
        uint BIT_LOW = ((uint)(*(int*)((byte*)md5 + 16))) + (nInputLen << 3);
        *(int*)((byte*)md5 + 16) = ((int)(BIT_LOW));
        // The low word wrapped past 32 bits, so a carry goes into the high word; the next step
        // adds the top 3 bits of nInputLen that the << 3 shift dropped.
        if ((BIT_LOW < (nInputLen << 3))) {
            *(int*)((byte*)md5 + 20) = (*(int*)((byte*)md5 + 20) + 1);
        }
        *(int*)((byte*)md5 + 20) = (*(int*)((byte*)md5 + 20) + ((int)(nInputLen >> 29)));
        // AA is the room left in the buffer. With 10 bytes waiting and 200 new ones, AA is 54:
        // those bytes complete the buffer, blocks at 54 and 118 are hashed straight from the
        // input, and the last 18 bytes (10 + 200 = 3 * 64 + 18) are kept in the buffer at offset
        // 0.
        AA = 64 - BB;
        if ((nInputLen >= AA)) {
            memcpy(((byte*)md5 + 24 + BB), chInput, AA);
            Md5Transform(md5, ((byte*)md5 + 24));
            // Only whole 64-byte blocks are transformed here; the condition I + 63 < nInputLen
            // means a full block remains at I.
            for (I = AA; ((I + 63) 
                        < nInputLen); I = (I + 64)) {
                Md5Transform(md5, (chInput + I));
            }
            BB = 0;
        }
        else {
            I = 0;
        }
        memcpy(((byte*)md5 + 24 + BB), (chInput + I), (nInputLen - I));
    }
    
    /// <summary>
    /// Writes length bytes from length / 4 words in little-endian order, e.g. 0x12345678 becomes 78
    /// 56 34 12. length should be a multiple of 4.
    /// </summary>
    internal static unsafe void Md5Encode(Cmd5* md5, byte* output, uint* input, uint length) {
        uint A;
        uint J = 0;
        for (A = 0; (A < length); A = (A + 4)) {
            output[A] = ((byte)((input[J] & 255)));
            output[(A + 1)] = ((byte)(((input[J] >> 8) 
                        & 255)));
            output[(A + 2)] = ((byte)(((input[J] >> 16) 
                        & 255)));
            output[(A + 3)] = ((byte)(((input[J] >> 24) 
                        & 255)));
            J = (J + 1);
        }
    }
    
    /// <summary>
    /// Inverse of Md5Encode: builds length / 4 words from little-endian bytes.
    /// </summary>
    internal static unsafe void Md5Decode(Cmd5* md5, uint* output, byte* input, uint length) {
        uint A;
        uint J = 0;
        for (A = 0; (A < length); A = (A + 4)) {
            output[J] = ((((((uint)(input[A])) 
                        | (((uint)(input[(A + 1)])) << 8)) 
                        | (((uint)(input[(A + 2)])) << 16)) 
                        | (((uint)(input[(A + 3)])) << 24)));
            J = (J + 1);
        }
    }
    
    /// <summary>
    /// MD5 round-four mixing function.
    /// </summary>
    internal static unsafe uint Md5I(Cmd5* md5, uint x, uint y, uint z) {
        return (y ^ (x | ~z));
    }
    
    /// <summary>
    /// One round-four step: a becomes b + rotl(a + I(b, c, d) + x + ac, s), and is updated in place
    /// through the pointer.
    /// </summary>
    internal static unsafe void Md5II(Cmd5* md5, uint* a, uint b, uint c, uint d, uint x, uint s, uint ac) {
        uint old;
        uint sum = (Md5I(md5, b, c, d) + (x + ac));
        old = a[0];
        a[0] = (old + sum);
        a[0] = Md5RotateLeft(md5, a[0], s);
        a[0] = (a[0] + b);
    }
    
    /// <summary>
    /// MD5 round-three mixing function: a bitwise parity of the three words.
    /// </summary>
    internal static unsafe uint Md5H(Cmd5* md5, uint x, uint y, uint z) {
        return ((x ^ y) ^ z);
    }
    
    internal static unsafe void Md5HH(Cmd5* md5, uint* a, uint b, uint c, uint d, uint x, uint s, uint ac) {
        uint old;
        uint sum = (Md5H(md5, b, c, d) + (x + ac));
        old = a[0];
        a[0] = (old + sum);
        a[0] = Md5RotateLeft(md5, a[0], s);
        a[0] = (a[0] + b);
    }
    
    /// <summary>
    /// MD5 round-two mixing function: takes x's bit where z is set, y's bit otherwise.
    /// </summary>
    internal static unsafe uint Md5G(Cmd5* md5, uint x, uint y, uint z) {
        return ((x & z) 
                    | (y & ~z));
    }
    
    internal static unsafe void Md5GG(Cmd5* md5, uint* a, uint b, uint c, uint d, uint x, uint s, uint ac) {
        uint old;
        uint sum = (Md5G(md5, b, c, d) + (x + ac));
        old = a[0];
        a[0] = (old + sum);
        a[0] = Md5RotateLeft(md5, a[0], s);
        a[0] = (a[0] + b);
    }
    
    /// <summary>
    /// MD5 round-one mixing function: takes y's bit where x is set, z's bit otherwise.
    /// </summary>
    internal static unsafe uint Md5F(Cmd5* md5, uint x, uint y, uint z) {
        return ((x & y) 
                    | (~x & z));
    }
    
    /// <summary>
    /// Rotates left by n; the MD5 steps pass shift amounts from 1 to 31.
    /// </summary>
    internal static unsafe uint Md5RotateLeft(Cmd5* md5, uint x, uint n) {
        return ((x << ((int)(n))) 
                    | (x >> (32 - ((int)(n)))));
    }
    
    /// <summary>
    /// One round-one step, built the same way as the other three step helpers but with F.
    /// </summary>
    internal static unsafe void Md5FF(Cmd5* md5, uint* a, uint b, uint c, uint d, uint x, uint s, uint ac) {
        uint old;
        uint sum = (Md5F(md5, b, c, d) + (x + ac));
        old = a[0];
        a[0] = (old + sum);
        a[0] = Md5RotateLeft(md5, a[0], s);
        a[0] = (a[0] + b);
    }
    
    /// <summary>
    /// Narrow-string version of the destination check: E_INVALIDARG for 0 or above cchMax.
    /// </summary>
    internal static unsafe int StringValidateDestA(sbyte* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Narrow-string copy with the same truncation rules as StringCopyWorkerW1: when the
    /// destination fills, the last char is replaced by the terminator and the insufficient-buffer
    /// HRESULT is returned.
    /// </summary>
    internal static unsafe int StringCopyWorkerA(sbyte* pszDest, uint cchDest, uint* pcchNewDestLength, sbyte* pszSrc, uint cchToCopy) {
        uint copied;
        int hr = 0;
        for (copied = 0; (((cchDest != 0) 
                    && (cchToCopy != 0)) 
                    && ((*pszSrc) != 0)); copied++) {
            *pszDest = *pszSrc;
            pszSrc = (pszSrc + 1);
            pszDest = (pszDest + 1);
            cchDest--;
            cchToCopy--;
        }
        if ((cchDest == 0)) {
            pszDest = (pszDest - 1);
            copied--;
            hr = -2147024774;
        }
        *pszDest = 0;
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = copied;
        }
        return hr;
    }
    
    /// <summary>
    /// Bounded narrow copy of a whole string; an invalid size leaves an empty string when at least
    /// one char is writable.
    /// </summary>
    internal static unsafe int StringCchCopyA(sbyte* pszDest, uint cchDest, sbyte* pszSrc) {
        int hr = StringValidateDestA(pszDest, cchDest, 2147483647);
        if ((hr >= 0)) {
            hr = StringCopyWorkerA(pszDest, cchDest, null, pszSrc, 2147483646U);
        }
        else {
            if ((cchDest > 0)) {
                *pszDest = 0;
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Finishes the hash of what was given so far into the 16 bytes at offset 88, right after the
    /// input buffer, and returns a pointer to them. The pointer is only usable while md5 is alive.
    /// </summary>
    internal static unsafe byte* Md5GetDigest(Cmd5* md5) {
        Md5Final(md5);
        return ((byte*)md5 + 88);
    }
    
    /// <summary>
    /// Initializes the hash in place and returns the same pointer, so it can be used in an
    /// expression.
    /// </summary>
    internal static unsafe Cmd5* Md5Construct(Cmd5* md5) {
        Md5Init(md5);
        return md5;
    }
    
    /// <summary>
    /// Opens or creates pszSubKey under hKeyParent with full access and stores the handle at offset
    /// 8. It falls back to read access, and returns the last registry error code, 0 on success.
    /// </summary>
    internal static unsafe int RegTool_Open(CRegTool* regTool, HKEY__* hKeyParent, char* pszSubKey) {
        *(HKEY__**)((byte*)regTool + 4) = hKeyParent;
        // The access mask is full access plus any view flags kept at offset 16.
        int rc = RegOpenKeyExW(*(HKEY__**)((byte*)regTool + 4), pszSubKey, 0, ((uint)((*(int*)((byte*)regTool + 16)) | 983103)), ((HKEY__**)((byte*)regTool + 8)));
        if ((rc != 0)) {
            // Runs only when the open failed. It creates the key, or opens it if it already
            // exists, and the disposition goes to offset 12.
            rc = RegCreateKeyExW(*(HKEY__**)((byte*)regTool + 4), pszSubKey, 0, null, 0, ((uint)((*(int*)((byte*)regTool + 16)) | 983103)), null, ((HKEY__**)((byte*)regTool + 8)), ((uint*)((byte*)regTool + 12)));
        }
        if ((rc != 0)) {
            // The last try asks only for read access, so a key that cannot be written is still
            // opened and the result may be read-only.
            rc = RegOpenKeyExW(*(HKEY__**)((byte*)regTool + 4), pszSubKey, 0, ((uint)((*(int*)((byte*)regTool + 16)) | 131097)), ((HKEY__**)((byte*)regTool + 8)));
        }
        return rc;
    }
    
    /// <summary>
    /// Like RegTool_Open, but never creates the key: full access first, then read access.
    /// </summary>
    internal static unsafe int RegTool_OpenExisting(CRegTool* regTool, HKEY__* hKeyParent, char* pszSubKey) {
        *(HKEY__**)((byte*)regTool + 4) = hKeyParent;
        int rc = RegOpenKeyExW(*(HKEY__**)((byte*)regTool + 4), pszSubKey, 0, ((uint)((*(int*)((byte*)regTool + 16)) | 983103)), ((HKEY__**)((byte*)regTool + 8)));
        if ((rc != 0)) {
            rc = RegOpenKeyExW(*(HKEY__**)((byte*)regTool + 4), pszSubKey, 0, ((uint)((*(int*)((byte*)regTool + 16)) | 131097)), ((HKEY__**)((byte*)regTool + 8)));
        }
        return rc;
    }
    
    /// <summary>
    /// Flushes and closes the opened key, then clears the handle, so a second call does nothing.
    /// </summary>
    internal static unsafe void RegTool_Close(CRegTool* regTool) {
        if ((*(HKEY__**)((byte*)regTool + 8) != null)) {
            RegFlushKey(*(HKEY__**)((byte*)regTool + 8));
            RegCloseKey(*(HKEY__**)((byte*)regTool + 8));
            *(HKEY__**)((byte*)regTool + 8) = null;
        }
    }
    
    /// <summary>
    /// Reads a string value into pszBuffer. It returns 1 when LoadRegistryString returns 0, and 0
    /// otherwise; in both cases a given default replaces a missing or empty result.
    /// </summary>
    internal static unsafe int RegTool_ReadString(CRegTool* regTool, char* pszValueName, char* pszBuffer, int cchBuffer, char* _pszDefault) {
        int bRes = 1;
        // Clearing first means a failed load leaves an empty string, not old contents.
        pszBuffer[0] = '\0';
        if ((LoadRegistryString(*(HKEY__**)((byte*)regTool + 8), pszValueName, pszBuffer, ((uint)(cchBuffer))) != 0)) {
            if ((_pszDefault != null)) {
                StringCchCopyW(pszBuffer, ((uint)(cchBuffer)), _pszDefault);
            }
            bRes = 0;
        }
        // A value that loaded but was empty also gets the default, and the return stays 1.
        if (((pszBuffer[0] == '\0') 
                    && (_pszDefault != null))) {
            StringCchCopyW(pszBuffer, ((uint)(cchBuffer)), _pszDefault);
        }
        return bRes;
    }
    
    /// <summary>
    /// Writes pszValue as a string value (type 1) and returns the registry error code.
    /// </summary>
    internal static unsafe int RegTool_WriteString(CRegTool* regTool, char* pszValueName, char* pszValue) {
        // The size is in bytes and includes the terminator: "ab" gives (2 + 1) * 2 = 6.
        uint byteCount = ((wcslen(pszValue) + 1) * 2);
        return RegSetValueExW(*(HKEY__**)((byte*)regTool + 8), pszValueName, 0, 1, ((byte*)(pszValue)), byteCount);
    }
    
    /// <summary>
    /// Writes cbData raw bytes as a binary value (type 3); the result is not returned.
    /// </summary>
    internal static unsafe void RegTool_WriteBinary(CRegTool* regTool, char* pszValueName, void* pData, uint cbData) {
        RegSetValueExW(*(HKEY__**)((byte*)regTool + 8), pszValueName, 0, 3, ((byte*)(pData)), cbData);
    }
    
    internal static unsafe void RegTool_DeleteValue(CRegTool* regTool, char* pszValueName) {
        RegDeleteValueW(*(HKEY__**)((byte*)regTool + 8), pszValueName);
    }
    
    /// <summary>
    /// Deletes the subkey pszKeyToDelete under hKeyParent\pszSubKey. Because RegTool_Open is used,
    /// the parent path is created if it is missing.
    /// </summary>
    internal static unsafe void RegTool_DeleteKey(CRegTool* regTool, HKEY__* hKeyParent, char* pszSubKey, char* pszKeyToDelete) {
        if ((RegTool_Open(regTool, hKeyParent, pszSubKey) == 0)) {
            RegDeleteKeyW(*(HKEY__**)((byte*)regTool + 8), pszKeyToDelete);
            RegTool_Close(regTool);
        }
    }
    
    /// <summary>
    /// Saves the placement of hWnd under pszName and, when asked, of each of its direct children.
    /// </summary>
    internal static unsafe void RegTool_SaveWindows(CRegTool* regTool, HWND__* hWnd, char* pszName, int _bSubWindow) {
        SaveWindowPlace(regTool, hWnd, pszName);
        if ((_bSubWindow != 0)) {
            // The first child, then each next sibling; grandchildren are not visited.
            HWND__* hWndChild = GetWindow(hWnd, 5);
            while ((hWndChild != null)) {
                SaveWindowPlace(regTool, hWndChild, pszName);
                hWndChild = GetWindow(hWndChild, 2);
            }
        }
    }
    
    /// <summary>
    /// Restores the placement of hWnd and, when asked, of each of its direct children, all looked
    /// up under pszName.
    /// </summary>
    internal static unsafe void RegTool_RestoreWindows(CRegTool* regTool, HWND__* hWnd, char* pszName, int _bSubWindow) {
        // Only the top window is centered when RestoreWindowPlace returns 0. Children keep their
        // current place.
        if ((RestoreWindowPlace(regTool, hWnd, pszName) == 0)) {
            GF_CenterWindow(hWnd);
        }
        if ((_bSubWindow != 0)) {
            // Children are walked the same way as in RegTool_SaveWindows, so save and restore
            // visit the same windows.
            HWND__* hWndChild = GetWindow(hWnd, 5);
            while ((hWndChild != null)) {
                RestoreWindowPlace(regTool, hWndChild, pszName);
                hWndChild = GetWindow(hWndChild, 2);
            }
        }
    }
    
    /// <summary>
    /// Saves the opened key and its subkeys to pszFileName; the result of RegSaveKeyW is ignored.
    /// </summary>
    internal static unsafe void RegTool_SaveKey(CRegTool* regTool, char* pszFileName) {
        RegSaveKeyW(*(HKEY__**)((byte*)regTool + 8), pszFileName, null);
        // Sleep(0) gives up the rest of the thread's time slice.
        Sleep(0U);
    }
    
    /// <summary>
    /// Clears both registry view bits (0x300) whatever their state: setting them and then
    /// subtracting them leaves 0, e.g. 0x100 | 0x300 = 0x300, and 0x300 - 0x300 = 0.
    /// </summary>
    internal static unsafe void RegTool_ClearViewFlags(CRegTool* regTool) {
        *(int*)((byte*)regTool + 16) = (*(int*)((byte*)regTool + 16) | 768);
        *(int*)((byte*)regTool + 16) = (*(int*)((byte*)regTool + 16) - 768);
    }
    
    /// <summary>
    /// Same formatting rules as StringVPrintfWorkerW1.
    /// </summary>
    internal static unsafe int StringVPrintfWorkerW2(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList) {
        uint maxChars;
        int written;
        uint newLength;
        int hr = 0;
        newLength = 0;
        maxChars = (cchDest - 1);
        written = _vsnwprintf(pszDest, maxChars, pszFormat, argList);
        if (((written < 0) 
                    || (((uint)(written)) > maxChars))) {
            pszDest = (pszDest + maxChars);
            *pszDest = '\0';
            newLength = maxChars;
            hr = -2147024774;
        }
        else {
            if ((((uint)(written)) == maxChars)) {
                pszDest = (pszDest + maxChars);
                *pszDest = '\0';
                newLength = maxChars;
            }
            else {
                newLength = ((uint)(written));
            }
        }
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = newLength;
        }
        return hr;
    }
    
    /// <summary>
    /// Same check as StringValidateDestW1.
    /// </summary>
    internal static unsafe int StringValidateDestW3(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Same copy and truncation rules as StringCopyWorkerW1.
    /// </summary>
    internal static unsafe int StringCopyWorkerW2(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy) {
        uint copied;
        int hr = 0;
        for (copied = 0; (((cchDest != 0) 
                    && (cchToCopy != 0)) 
                    && ((*pszSrc) != 0)); copied++) {
            *pszDest = *pszSrc;
            pszSrc = (pszSrc + 1);
            pszDest = (pszDest + 1);
            cchDest--;
            cchToCopy--;
        }
        if ((cchDest == 0)) {
            pszDest = (pszDest - 1);
            copied--;
            hr = -2147024774;
        }
        *pszDest = '\0';
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = copied;
        }
        return hr;
    }
    
    /// <summary>
    /// Selects the 32-bit registry view for later opens by clearing both view bits and setting
    /// 0x200.
    /// </summary>
    internal static unsafe void RegTool_Use32BitView(CRegTool* regTool) {
        RegTool_ClearViewFlags(regTool);
        *(int*)((byte*)regTool + 16) = (*(int*)((byte*)regTool + 16) | 512);
    }
    
    internal static unsafe int MessageBox(HWND__* hWnd, char* lpText, char* lpCaption, uint uType) {
        return MessageBoxW(hWnd, lpText, lpCaption, uType);
    }
    
    /// <summary>
    /// Counts chars before the terminator, looking at no more than cchMax chars. If no terminator
    /// is found in that range, it returns E_INVALIDARG and a length of 0.
    /// </summary>
    internal static unsafe int StringLengthWorkerW1(char* psz, uint cchMax, uint* pcchLength) {
        int hr = 0;
        uint maxChars = cchMax;
        while (((cchMax != 0) 
                    && ((*psz) != 0))) {
            psz = (psz + 1);
            cchMax = (cchMax - 1);
        }
        // Reaching zero means cchMax chars were scanned with no terminator. For "abc" with cchMax
        // 10, the loop stops at 7, and the length is 10 - 7 = 3.
        if ((cchMax == 0)) {
            hr = -2147024809;
        }
        if ((pcchLength != null)) {
            if ((hr >= 0)) {
                *pcchLength = ((maxChars - cchMax));
            }
            else {
                *pcchLength = 0;
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Validates the buffer size, then measures the existing string in it. pcchDestLength must not
    /// be null, since the failure path writes to it directly.
    /// </summary>
    internal static unsafe int StringValidateDestAndLengthW1(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax) {
        // Uses the buffer size itself as the scan limit, so the existing text must be terminated
        // inside the buffer.
        int hr = StringValidateDestW4(pszDest, cchDest, cchMax);
        if ((hr >= 0)) {
            hr = StringLengthWorkerW1(pszDest, cchDest, pcchDestLength);
        }
        else {
            *pcchDestLength = 0;
        }
        return hr;
    }
    
    /// <summary>
    /// Call again whenever staticText changes, or staticLength keeps the old length.
    /// </summary>
    internal static unsafe void InitStaticLength() {
        // The length counts chars before the terminator.
        staticLength = wcslen(staticText);
    }
    
    /// <summary>
    /// Same formatting rules as StringVPrintfWorkerW1.
    /// </summary>
    internal static unsafe int StringVPrintfWorkerW3(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList) {
        uint maxChars;
        int written;
        uint newLength;
        int hr = 0;
        newLength = 0;
        maxChars = (cchDest - 1);
        written = _vsnwprintf(pszDest, maxChars, pszFormat, argList);
        if (((written < 0) 
                    || (((uint)(written)) > maxChars))) {
            pszDest = (pszDest + maxChars);
            *pszDest = '\0';
            newLength = maxChars;
            hr = -2147024774;
        }
        else {
            if ((((uint)(written)) == maxChars)) {
                pszDest = (pszDest + maxChars);
                *pszDest = '\0';
                newLength = maxChars;
            }
            else {
                newLength = ((uint)(written));
            }
        }
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = newLength;
        }
        return hr;
    }
    
    /// <summary>
    /// Bounded wide formatting from a prepared argument list; validation rejects cchDest 0, so the
    /// worker's cchDest - 1 cannot wrap.
    /// </summary>
    internal static unsafe int StringCchVPrintfW(char* pszDest, uint cchDest, char* pszFormat, sbyte* argList) {
        int hr = StringValidateDestW4(pszDest, cchDest, 2147483647);
        if ((hr >= 0)) {
            hr = StringVPrintfWorkerW3(pszDest, cchDest, null, pszFormat, argList);
        }
        else {
            if ((cchDest > 0)) {
                *pszDest = '\0';
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Same check as StringValidateDestW1.
    /// </summary>
    internal static unsafe int StringValidateDestW4(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Same copy and truncation rules as StringCopyWorkerW1.
    /// </summary>
    internal static unsafe int StringCopyWorkerW3(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy) {
        uint copied;
        int hr = 0;
        for (copied = 0; (((cchDest != 0) 
                    && (cchToCopy != 0)) 
                    && ((*pszSrc) != 0)); copied++) {
            *pszDest = *pszSrc;
            pszSrc = (pszSrc + 1);
            pszDest = (pszDest + 1);
            cchDest--;
            cchToCopy--;
        }
        if ((cchDest == 0)) {
            pszDest = (pszDest - 1);
            copied--;
            hr = -2147024774;
        }
        *pszDest = '\0';
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = copied;
        }
        return hr;
    }
    
    internal static unsafe uint GetPrivateProfileString(char* lpAppName, char* lpKeyName, char* lpDefault, char* lpReturnedString, uint nSize, char* lpFileName) {
        return GetPrivateProfileStringW(lpAppName, lpKeyName, lpDefault, lpReturnedString, nSize, lpFileName);
    }
    
    internal static unsafe int CreateDirectory(char* lpPathName, _SECURITY_ATTRIBUTES* lpSecurityAttributes) {
        return CreateDirectoryW(lpPathName, lpSecurityAttributes);
    }
    
    /// <summary>
    /// Copies at most cchToCopy chars of pszSrc, stopping earlier at the source terminator; the
    /// result is always terminated and truncation is reported as with StringCchCopyW.
    /// </summary>
    internal static unsafe int StringCchCopyNW(char* pszDest, uint cchDest, char* pszSrc, uint cchToCopy) {
        int hr = StringValidateDestW5(pszDest, cchDest, 2147483647);
        if ((hr >= 0)) {
            // A count above the largest allowed string length is rejected, and the destination is
            // set to an empty string.
            if ((cchToCopy > 2147483646)) {
                hr = -2147024809;
                *pszDest = '\0';
            }
            else {
                hr = StringCopyWorkerW4(pszDest, cchDest, null, pszSrc, cchToCopy);
            }
        }
        else {
            if ((cchDest > 0)) {
                *pszDest = '\0';
            }
        }
        return hr;
    }
    
    internal static unsafe int DeleteFile(char* lpFileName) {
        return DeleteFileW(lpFileName);
    }
    
    internal static unsafe int CopyFile(char* lpExistingFileName, char* lpNewFileName, int bFailIfExists) {
        return CopyFileW(lpExistingFileName, lpNewFileName, bFailIfExists);
    }
    
    /// <summary>
    /// Same length rules as StringLengthWorkerW1.
    /// </summary>
    internal static unsafe int StringLengthWorkerW2(char* psz, uint cchMax, uint* pcchLength) {
        int hr = 0;
        uint maxChars = cchMax;
        while (((cchMax != 0) 
                    && ((*psz) != 0))) {
            psz = (psz + 1);
            cchMax = (cchMax - 1);
        }
        if ((cchMax == 0)) {
            hr = -2147024809;
        }
        if ((pcchLength != null)) {
            if ((hr >= 0)) {
                *pcchLength = ((maxChars - cchMax));
            }
            else {
                *pcchLength = 0;
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Same as StringValidateDestAndLengthW1, including the need for a non-null pcchDestLength.
    /// </summary>
    internal static unsafe int StringValidateDestAndLengthW2(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax) {
        int hr = StringValidateDestW5(pszDest, cchDest, cchMax);
        if ((hr >= 0)) {
            hr = StringLengthWorkerW2(pszDest, cchDest, pcchDestLength);
        }
        else {
            *pcchDestLength = 0;
        }
        return hr;
    }
    
    /// <summary>
    /// Same formatting rules as StringVPrintfWorkerW1.
    /// </summary>
    internal static unsafe int StringVPrintfWorkerW4(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList) {
        uint maxChars;
        int written;
        uint newLength;
        int hr = 0;
        newLength = 0;
        maxChars = (cchDest - 1);
        written = _vsnwprintf(pszDest, maxChars, pszFormat, argList);
        if (((written < 0) 
                    || (((uint)(written)) > maxChars))) {
            pszDest = (pszDest + maxChars);
            *pszDest = '\0';
            newLength = maxChars;
            hr = -2147024774;
        }
        else {
            if ((((uint)(written)) == maxChars)) {
                pszDest = (pszDest + maxChars);
                *pszDest = '\0';
                newLength = maxChars;
            }
            else {
                newLength = ((uint)(written));
            }
        }
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = newLength;
        }
        return hr;
    }
    
    /// <summary>
    /// Same check as StringValidateDestW1.
    /// </summary>
    internal static unsafe int StringValidateDestW5(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
    
    /// <summary>
    /// Same copy and truncation rules as StringCopyWorkerW1. StringCchCopyNW passes a real char
    /// limit, so the loop can also end when that count runs out.
    /// </summary>
    internal static unsafe int StringCopyWorkerW4(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszSrc, uint cchToCopy) {
        uint copied;
        int hr = 0;
        for (copied = 0; (((cchDest != 0) 
                    && (cchToCopy != 0)) 
                    && ((*pszSrc) != 0)); copied++) {
            *pszDest = *pszSrc;
            pszSrc = (pszSrc + 1);
            pszDest = (pszDest + 1);
            cchDest--;
            cchToCopy--;
        }
        if ((cchDest == 0)) {
            pszDest = (pszDest - 1);
            copied--;
            hr = -2147024774;
        }
        *pszDest = '\0';
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = copied;
        }
        return hr;
    }
    
    /// <summary>
    /// Returns the result of FindSubstring for the two strings.
    /// </summary>
    internal static unsafe char* wcsstr(char* _String, char* _SubStr) {
        return FindSubstring(_String, _SubStr);
    }
    
    /// <summary>
    /// Same formatting rules as StringVPrintfWorkerW1.
    /// </summary>
    internal static unsafe int StringVPrintfWorkerW5(char* pszDest, uint cchDest, uint* pcchNewDestLength, char* pszFormat, sbyte* argList) {
        uint maxChars;
        int written;
        uint newLength;
        int hr = 0;
        newLength = 0;
        maxChars = (cchDest - 1);
        written = _vsnwprintf(pszDest, maxChars, pszFormat, argList);
        if (((written < 0) 
                    || (((uint)(written)) > maxChars))) {
            pszDest = (pszDest + maxChars);
            *pszDest = '\0';
            newLength = maxChars;
            hr = -2147024774;
        }
        else {
            if ((((uint)(written)) == maxChars)) {
                pszDest = (pszDest + maxChars);
                *pszDest = '\0';
                newLength = maxChars;
            }
            else {
                newLength = ((uint)(written));
            }
        }
        if ((pcchNewDestLength != null)) {
            *pcchNewDestLength = newLength;
        }
        return hr;
    }
    
    /// <summary>
    /// Same length rules as StringLengthWorkerW1.
    /// </summary>
    internal static unsafe int StringLengthWorkerW3(char* psz, uint cchMax, uint* pcchLength) {
        int hr = 0;
        uint maxChars = cchMax;
        while (((cchMax != 0) 
                    && ((*psz) != 0))) {
            psz = (psz + 1);
            cchMax = (cchMax - 1);
        }
        if ((cchMax == 0)) {
            hr = -2147024809;
        }
        if ((pcchLength != null)) {
            if ((hr >= 0)) {
                *pcchLength = ((maxChars - cchMax));
            }
            else {
                *pcchLength = 0;
            }
        }
        return hr;
    }
    
    /// <summary>
    /// Same as StringValidateDestAndLengthW1, including the need for a non-null pcchDestLength.
    /// </summary>
    internal static unsafe int StringValidateDestAndLengthW3(char* pszDest, uint cchDest, uint* pcchDestLength, uint cchMax) {
        int hr = StringValidateDestW6(pszDest, cchDest, cchMax);
        if ((hr >= 0)) {
            hr = StringLengthWorkerW3(pszDest, cchDest, pcchDestLength);
        }
        else {
            *pcchDestLength = 0;
        }
        return hr;
    }
    
    /// <summary>
    /// Same check as StringValidateDestW1.
    /// </summary>
    internal static unsafe int StringValidateDestW6(char* pszDest, uint cchDest, uint cchMax) {
        int hr = 0;
        if (((cchDest == 0) 
                    || (cchDest > cchMax))) {
            hr = -2147024809;
        }
        return hr;
    }
}
