/*
 * Event data carrying a ControlMode value, which only the constructor assigns.
 */
using System;

namespace MivoTec
{
    public class ControlModeChangedEventArgs : EventArgs
    {
        public ControlMode Mode { get; private set; }

        public ControlModeChangedEventArgs(ControlMode mode)
        {
            Mode = mode;
        }
    }
}
