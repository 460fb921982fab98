/* Stand-in for the Windows DLL shlwapi.dll, which can't be had here: libshlwapi.so with the one
 * function the library calls, StrCmpLogicalW. Mono loads it for Lib "shlwapi.dll" from beside the
 * calling assembly. Visual Basic's Declare passes its String arguments by reference, which Mono
 * marshals as NUL-terminated UTF-8 byte strings, so that is what arrives here.
 *
 * Compares without regard to case, and runs of digits by their numeric value, so "file2" sorts
 * before "file10". Returns a negative number, 0 or a positive number. */
#include <ctype.h>

int StrCmpLogicalW(const char *left, const char *right)
{
    while (*left && *right) {
        if (isdigit((unsigned char)*left) && isdigit((unsigned char)*right)) {
            const char *leftEnd, *rightEnd;
            while (*left == '0') left++;
            while (*right == '0') right++;
            for (leftEnd = left; isdigit((unsigned char)*leftEnd); leftEnd++);
            for (rightEnd = right; isdigit((unsigned char)*rightEnd); rightEnd++);
            if (leftEnd - left != rightEnd - right)
                return (leftEnd - left) < (rightEnd - right) ? -1 : 1;
            for (; left < leftEnd; left++, right++)
                if (*left != *right)
                    return *left < *right ? -1 : 1;
        } else {
            int l = tolower((unsigned char)*left), r = tolower((unsigned char)*right);
            if (l != r)
                return l < r ? -1 : 1;
            left++;
            right++;
        }
    }
    return (*left != 0) - (*right != 0);
}
