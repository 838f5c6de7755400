/*
 * Pairs a child application domain with the remote object created inside it.
 */
using System;
using System.Windows;

namespace Zenvitor.ScreenRecorderPro3.Globals
{
    public class AppItem
    {
        public AppDomain AppDomain { get; set; }

        public dynamic Instance { get; set; }
    }
}
