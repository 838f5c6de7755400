using System.Threading.Tasks;

// Stand-in for the advertisement service, which is not available here: it has no activation
// program to run.
namespace Zenvitor.CommUtilities.Native
{
    public static class AdvertisementService
    {
        public static Task RunActiveExeAsync()
        {
            return Task.FromResult(0);
        }
    }
}
