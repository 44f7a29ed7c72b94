/*
 * Entry point: hands the whole application run to NorlanorCore's shared instance.
 */
using System;

namespace SiteFID_Monitor
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            Norlanor.NorlanorCore.Instance.StartApplication();
        }
    }
}
