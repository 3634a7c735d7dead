/*
 * Lists error kinds; Invalid is -1, SplitBrain through MissingMirror are 0 to 3.
 */
using Microsoft.Win32;

namespace StatusParser
{
    public enum ErrorType
    {
        Invalid = -1,
        SplitBrain,
        DanglingSource,
        DanglingTarget,
        MissingMirror,
        /// <summary>
        /// MAX is 4, one past the last real kind.
        /// </summary>
        MAX
    }
}
