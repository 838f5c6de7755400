using System;
using Xunit;
using Zenvitor.Evviria;

namespace Zenvitor.Evviria.Tests
{
    /// <summary>The account SDK (EvviriaUserSystemSDK.dll) is a native device that is not here.</summary>
    public class EvviriaDLLTests
    {
        [Fact]
        public void InitSurvivesAMissingSdkButSignInNeedsIt()
        {
            EvviriaDLL.Init("app", AppDomain.CurrentDomain.BaseDirectory, IntPtr.Zero);
            Assert.Throws<DllNotFoundException>(() => EvviriaDLL.Login(IntPtr.Zero));
        }
    }
}
