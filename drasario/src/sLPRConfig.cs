using atsva;
using System.Runtime.InteropServices;

namespace drasario
{
    //! Struct containing all the fields necessary to configure LPR Wrapper.
    [StructLayout(LayoutKind.Sequential)]
    public struct sLPRConfig
    {
        /// <summary>
        /// Field order and int widths are the sequential interop layout; reordering or retyping
        /// breaks marshalling.
        /// </summary>
        public int license;
        public int badchars;
        public int selections;
        public int squareplates;
        public int blackbackground;
    }
}
