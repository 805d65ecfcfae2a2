using System;
using System.Runtime.InteropServices;

namespace Mivivel.General.VB6Interface
{
    /// <summary>
    /// Reports the progress of a conversion to a function of the caller, handed over as its
    /// address.
    /// </summary>
    public class Progress
    {
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void ProgressFunction(int percent, int state);

        private ProgressFunction m_function;

        public void prgSetProgressFunction(uint address)
        {
            m_function = address == 0 ? null : (ProgressFunction)Marshal.GetDelegateForFunctionPointer(new IntPtr(address), typeof(ProgressFunction));
        }

        public void prgSetProgress(int percent, int state)
        {
            if (m_function != null)
                m_function(percent, state);
        }
    }
}
