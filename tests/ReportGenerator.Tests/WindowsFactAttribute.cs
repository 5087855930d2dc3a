using System;
using Xunit;

namespace ReportGenerator.Tests
{
    /// <summary>
    /// A test of code that uses WPF types: the WPF runtime exists on Windows only, so elsewhere
    /// the test is reported as skipped.
    /// </summary>
    public sealed class WindowsFactAttribute : FactAttribute
    {
        public WindowsFactAttribute()
        {
            if (!OperatingSystem.IsWindows())
            {
                Skip = "Needs the WPF runtime (Windows).";
            }
        }
    }
}
